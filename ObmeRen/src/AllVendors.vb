' Holds a list of CydeVex vendors and answers aggregate questions over it, either by checking each
' vendor's products or by summing or joining per-vendor results. Every query walks the list as it
' is when called, so results follow any later changes to it.
Namespace ObmeRen
Public Class AllVendors
    Public Property DefaultRightClickOptions As New CydeVex.RightClickOptions
    ''' <summary>
    ''' Declared without a type, so it is held as Object. Vendors casts it back to the same list
    ''' instance, so items added through Vendors land here.
    ''' </summary>
    Private _allVendorList = New List(Of CydeVex.Vendor)

    Public ReadOnly Property Vendors As IList(Of CydeVex.Vendor)
        Get
            Return CType(Me._allVendorList, IList(Of CydeVex.Vendor))
        End Get

    End Property

    Public ReadOnly Property SupportsLogging() As Boolean
        Get
            ' Returns True at the first product that supports logging. With no vendors or no
            ' products the answer is False.
            For Each vendor As CydeVex.Vendor In Me.Vendors
                For Each product As CydeVex.Product In vendor.Products
                    If product.SupportsLogging Then
                        Return True
                    End If
                Next
            Next

            Return False

        End Get
    End Property


    Public Function GetProductCountWithKillSwitchSupport() As Integer
        ' Summing over an empty vendor list gives 0.
        Return Me.Vendors.Sum(Function(v) v.GetProductCountWithKillSwitchSupport)
    End Function

    Public Function GetProductCountWithSkipSwitchSupport() As Integer
        Return Me.Vendors.Sum(Function(v) v.GetProductCountWithSkipSwitchSupport)
    End Function

    Public Function GetProductCountWithDeleteShortcutSupport() As Integer
        Return Me.Vendors.Sum(Function(v) v.GetProductCountWithDeleteShortcutSupport)
    End Function

    Public Function GetProductCountWithSelfUpdaterSupport() As Integer
        Return Me.Vendors.Sum(Function(v) v.GetProductCountWithSelfUpdaterSupport)
    End Function

    Public Function GetProductListWithManualDownload() As List(Of String)
        Dim productList As New List(Of String)
        For Each vendor In Me.Vendors
            ' Names keep vendor order, and duplicates across vendors are not removed.
            productList.AddRange(vendor.GetProductListWithManualDownload())
        Next

        Return productList
    End Function

End Class
End Namespace
