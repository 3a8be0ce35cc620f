' Contract for obtaining forms, either generically by type or as a category selector built with
' preselected lists.
Namespace ObmeRen
Public Interface ISubFormFactory
    Function Create(Of T As Form)() As T
    Function CreateSccmAppCategorySelector(target As String, selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String)) As FrmSccmAppCategorySelector
End Interface
End Namespace
