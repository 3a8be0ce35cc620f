' Implements the form factory: generic forms come from a parameterless constructor, and the two
' specialised forms are built from the arguments passed in.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms

Imports TordeNia


Namespace ObmeRen
Public Class SubWinFormFactory
    Implements ISubWinFormFactory

#Region "Public Methods"
    Public Function Create(Of T As Form)() As T Implements ISubWinFormFactory.Create
        ' Activator.CreateInstance needs a public parameterless constructor on T; the signature
        ' has no New constraint, so a form lacking one fails at run time, not compile time.
        Return Activator.CreateInstance(Of T)()
    End Function

    Public Function CreateSccmAppCategorySelector(target As String, selectedAdminCategories As List(Of String), selectedUserCategories As List(Of String)) As FrmSccmAppCategorySelector Implements ISubWinFormFactory.CreateSccmAppCategorySelector
        ' The target and both lists go straight to the form's constructor; no copy is made here.
        Return New FrmSccmAppCategorySelector(target, selectedAdminCategories, selectedUserCategories)
    End Function

    Public Function CreateWsusOptionsForm(enabledProducts As List(Of Product), enableResign As Boolean, timestampUrl As String) As FrmWsusOptions Implements ISubWinFormFactory.CreateWsusOptionsForm
        Return New FrmWsusOptions(enabledProducts, enableResign, timestampUrl)
    End Function
#End Region

End Class
End Namespace
