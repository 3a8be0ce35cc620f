''' <summary>
''' Groups a vendor's products under a name and answers aggregate questions about them. It counts
''' products that have a kill-process list, a skip-process list, a shortcut file name or
''' self-updater actions, lists enabled products that need a manual download, and reports whether
''' any product supports logging. Each query walks the Products list afresh, so its result follows
''' the list's current contents. The setters write one Boolean into each product's
''' RightClickOptions, mostly only for products that have the matching data, and leave other
''' products' flags as they were.
''' </summary>
Public Class Vendor
    Private _DefaultRightClickOptions As RightClickOptions = New RightClickOptions

    Public Property DefaultRightClickOptions() As RightClickOptions
        Get
            Return Me._DefaultRightClickOptions
        End Get
        Set(ByVal value As RightClickOptions)
            Me._DefaultRightClickOptions = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    ''' <summary>
    ''' The read-only property hands out this same list instance, so callers add and remove products
    ''' directly on it; only the reference itself cannot be replaced.
    ''' </summary>
    Private _products As List(Of Product) = New List(Of Product)
    Public ReadOnly Property Products() As List(Of Product)
        Get
            Return Me._products
        End Get
    End Property
    ''' <summary>
    ''' The name is stored as given, so it may be null or blank; ToString handles that case.
    ''' </summary>
    Public Sub New(ByRef name As String)
        Me.Name = name
    End Sub
    Public Function GetProductCountWithKillSwitchSupport() As Integer
        Dim Count As Integer = 0
        For Each Product In Me.Products
            ' A null list and an empty string both count as no kill-switch support.
            If String.IsNullOrEmpty(Product.KillProcessList) = False Then
                Count += 1
            End If
        Next
        Return Count
    End Function
    Public Function GetProductCountWithSkipSwitchSupport() As Integer
        Dim Count As Integer = 0
        For Each Product In Me.Products
            If String.IsNullOrEmpty(Product.SkipProcessList) = False Then
                Count += 1
            End If
        Next
        Return Count
    End Function
    Public Function GetProductCountWithDeleteShortcutSupport() As Integer
        Dim Count As Integer = 0
        For Each Product In Me.Products
            If String.IsNullOrEmpty(Product.ShortcutFileName) = False Then
                Count += 1
            End If
        Next
        Return Count
    End Function
    Public Function GetProductCountWithSelfUpdaterSupport() As Integer
        Dim Count As Integer = 0
        For Each Product In Me.Products
            ' Any non-zero action count counts as support, so SelfUpdaterActions must not be null
            ' here.
            If Product.SelfUpdaterActions.Count <> 0 Then
                Count += 1
            End If
        Next
        Return Count
    End Function
    Public Function GetProductListWithManualDownload() As List(Of String)
        Dim list As List(Of String) = New List(Of String)
        For Each Product In Me.Products
            ' Both flags are required: a product that needs a manual download but is disabled is
            ' left out of the returned names.
            If Product.RequiresManualDownload = True AndAlso Product.Enabled = True Then
                list.Add(Product.Name)
            End If
        Next
        Return list
    End Function
    Public Function GetExcludeProducCount() As Integer
        Dim Count As Integer = 0
        For Each Product In Me.Products
            If Product.RightClickOptions.ExcludedFromAutoEnroll Then
                Count += 1
            End If
        Next
        Return Count
    End Function
    Public Function IsUnselected() As Boolean
        Dim Count As Integer = 0
        For Each Product In Me.Products
            If Product.Enabled Then
                Count += 1
            End If
        Next
        ' True when the vendor has no products or none is enabled; for example, three products
        ' that are all disabled leave Count at 0 and return True.
        Return CBool(IIf(Me.Products.Count = 0 OrElse Count = 0, True, False))
    End Function

    ''' <summary>
    ''' Only products with a non-empty kill list are changed, matching the count from
    ''' GetProductCountWithKillSwitchSupport.
    ''' </summary>
    Private Sub SetKillSwitchForProducts(ByRef value As Boolean)
        For Each Product In Me._products
            If String.IsNullOrEmpty(Product.KillProcessList) = False Then
                Product.RightClickOptions.IsKillSwitchEnabled = value
            End If
        Next
    End Sub
    Private Sub SetSkipSwitchForProducts(ByRef value As Boolean)
        For Each Product In Me._products
            If String.IsNullOrEmpty(Product.SkipProcessList) = False Then
                Product.RightClickOptions.IsSkipSwitchEnabled = value
            End If
        Next
    End Sub
    Private Sub SetDeleteShortcut(ByRef value As Boolean)
        For Each Product In Me._products
            If String.IsNullOrEmpty(Product.ShortcutFileName) = False Then
                Product.RightClickOptions.IsDeleteShortCutEnabled = value
            End If
        Next
    End Sub
    Private Sub SetRepublishUpdate(ByRef value As Boolean)
        For Each Product In Me._products
            ' Turning republish on skips products whose MetaData flag is set, so they keep their
            ' current value. Turning it off clears the flag on every product, whatever its
            ' MetaData value.
            If value = True Then
                If Product.RightClickOptions.MetaData = False Then
                    Product.RightClickOptions.RepublishUpdate = value
                End If
            Else
                Product.RightClickOptions.RepublishUpdate = value
            End If

        Next
    End Sub
    Private Sub SetDisableSelfUpdater(ByRef value As Boolean)
        For Each Product In Me._products
            If Product.SelfUpdaterActions.Count <> 0 Then
                Product.RightClickOptions.IsDisableSelfUpdaterEnabled = value
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike the private setters, this writes the flag to every product without any support check.
    ''' </summary>
    Public Sub SetSupersedesUpdate(ByRef value As Boolean)
        For Each Product In Me._products
            Product.RightClickOptions.SupersedesOriginalUpdate = value
        Next
    End Sub
    Public Function SupportLogging() As Boolean
        For Each Product In Me.Products
            ' Stops at the first product that supports logging; an empty list returns False.
            If Product.SupportsLogging = True Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Overrides Function ToString() As String
        ' A whitespace-only name counts as missing, so displays fall back to the base ToString
        ' text.
        If String.IsNullOrWhiteSpace(Me.Name) Then
            Return MyBase.ToString()
        End If
        Return Me.Name
    End Function
End Class
