' Vendor groups a named list of Product objects and offers aggregate queries and bulk updates over
' them. Each count function tallies products by the same test that the matching setter uses to
' pick which products' RightClickOptions to change, so a count equals the number of products that
' setter affects. Products hands out the backing list itself, so callers fill and edit it
' directly.
Imports PelbeFen
Imports PelbeFen.Enums

Public Class Vendor

    ''' <summary>
    ''' The name is stored as given; ToString falls back to the type name when it is blank.
    ''' </summary>
    Sub New(ByRef name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' These are the vendor right click actions.
    ''' </summary>
    Public Property DefaultRightClickOptions As RightClickOptions = New RightClickOptions()

    Public Property Name As String

    ''' <summary>
    ''' Starts as an empty list, so on a new vendor every count returns 0 and every loop runs zero
    ''' times.
    ''' </summary>
    Private _products As List(Of Product) = New List(Of Product)

    Public ReadOnly Property Products As List(Of Product)
        Get
            ' Returns the live list, not a copy, so products added through this property are seen
            ' by every count and setter.
            Return _products
        End Get
    End Property

    ''' <summary>
    ''' List the number of products that support the kill switch
    ''' </summary>
    Public Function GetProductCountWithKillSwitchSupport() As Integer
        Dim items As Integer = 0
        For Each product As Product In Products
            ' A null or empty process list means no support; text made only of whitespace still
            ' counts.
            If Not String.IsNullOrEmpty(product.KillProcessList) Then
                items += 1
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' List the total number of products that can be skipped
    ''' </summary>
    Public Function GetProductCountWithSkipSwitchSupport() As Integer
        Dim items As Integer = 0
        For Each p As Product In Products
            If Not String.IsNullOrEmpty(p.SkipProcessList) Then
                items += 1
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Total the number of products that support deleting the shortcut
    ''' </summary>
    Public Function GetProductCountWithDeleteShortcutSupport() As Integer
        Dim items As Integer = 0
        For Each product As Product In Products
            If Not String.IsNullOrEmpty(product.ShortcutFileName) Then
                items += 1
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Total number of products that support disabling the self updater.
    ''' </summary>
    Public Function GetProductCountWithSelfUpdaterSupport() As Integer
        Dim items As Integer = 0
        For Each product As Product In Products
            ' Tests the list's length, so a product with one or more self-updater actions
            ' qualifies.
            If product.SelfUpdaterActions.Count <> 0 Then
                items += 1
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Returns the names of products that need a manual download and are enabled; disabled products
    ''' are left out, unlike the counts above, which ignore Enabled.
    ''' </summary>
    Public Function GetProductListWithManualDownload() As List(Of String)
        Dim items As List(Of String) = New List(Of String)
        For Each prod As Product In Products
            If prod.RequiresManualDownload AndAlso prod.Enabled Then
                items.Add(prod.Name)
            End If
        Next
        Return items
    End Function

    Public Function GetExcludeProducCount() As Integer
        Dim items As Integer = 0
        For Each p As Product In Products
            ' Counts products whose right-click options exclude them from auto enrollment.
            If p.RightClickOptions.ExcludedFromAutoEnroll Then
                items += 1
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Returns if there are any products selected.
    ''' </summary>
    Public Function Selected() As Boolean
        ' Stops at the first enabled product, so count only ends as 0 or 1. For example, three
        ' products with only the third enabled give 1, and the result is True.
        Dim count As Integer = 0
        For Each product In Products
            If product.Enabled Then
                count += 1
                Exit For
            End If
        Next
        ' IIf yields an Object that is converted to Boolean on return. The Products.Count test
        ' adds nothing, because an empty list already leaves count at 0.
        Return IIf(Products.Count = 0 OrElse count = 0, False, True)
    End Function

    ''' <summary>
    ''' Changes only products that have a kill process list, the same test
    ''' GetProductCountWithKillSwitchSupport counts.
    ''' </summary>
    Private Sub SetKillSwitchForProducts(ByRef value As Boolean)
        For Each p As Product In _products
            If Not String.IsNullOrEmpty(p.KillProcessList) Then
                p.RightClickOptions.IsKillSwitchEnabled = value
            End If
        Next
    End Sub

    Private Sub SetSkipSwitchForProducts(ByRef value As Boolean)
        For Each p As Product In _products
            If Not String.IsNullOrEmpty(p.SkipProcessList) Then
                p.RightClickOptions.IsSkipSwitchEnabled = value
            End If
        Next
    End Sub

    Private Sub SetDeleteShortcut(ByRef value As Boolean)
        For Each p As Product In _products
            If Not String.IsNullOrEmpty(p.ShortcutFileName) Then
                p.RightClickOptions.IsDeleteShortCutEnabled = value
            End If
        Next
    End Sub

    Private Sub SetRepublishUpdate(ByRef value As Boolean)
        For Each p As Product In _products
            ' Turning republish on skips products flagged MetaData, while turning it off clears
            ' the flag on every product.
            If value AndAlso p.RightClickOptions.MetaData Then
                Continue For
            End If
            p.RightClickOptions.RepublishUpdate = value
        Next
    End Sub

    Private Sub SetDisableSelfUpdater(ByRef value As Boolean)
        For Each p As Product In _products
            If p.SelfUpdaterActions.Count <> 0 Then
                p.RightClickOptions.IsDisableSelfUpdaterEnabled = value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the setters above, this one is public and sets the flag on every product without any
    ''' support check.
    ''' </summary>
    Sub SetSupersedesUpdate(ByRef value As Boolean)
        For Each p As Product In _products
            p.RightClickOptions.SupersedesOriginalUpdate = value
        Next
    End Sub

    ''' <summary>
    ''' Returns true if any product supports logging.
    ''' </summary>
    Public Function SupportLogging() As Boolean
        ' Returns at the first product that supports logging; an empty list gives False.
        For Each p As Product In Products
            If p.SupportsLogging Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function SupportUserInstall() As InstallationBehavior
        For Each p As Product In Products
            ' A User or Any product makes the whole vendor report Any. Only when no
            ' product qualifies, including an empty list, is System returned.
            If p.InstallationBehavior = InstallationBehavior.User OrElse
            p.InstallationBehavior = InstallationBehavior.Any Then
                Return InstallationBehavior.Any
            End If
        Next
        Return InstallationBehavior.System
    End Function

    Public Overrides Function ToString() As String
        ' Names made only of whitespace count as blank too, so the base type name is returned for
        ' them.
        If String.IsNullOrWhiteSpace(Name) Then
            Return MyBase.ToString()
        End If
        Return Name
    End Function
End Class
