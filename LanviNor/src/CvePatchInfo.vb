''' <summary>
''' Holds a vendor name, product name and package Guid as one mutable record; the constructor fills
''' all three and each property reads or replaces its field independently.
''' </summary>
Public Class CvePatchInfo
    Public Sub New(ByVal vendorName As String, ByVal productName As String, ByVal packageId As Guid)
        ' Field initializers run before this body, so these assignments always replace the empty
        ' defaults, and a Nothing argument is stored as Nothing.
        _VendorName = vendorName
        _ProductName = productName
        _PackageId = packageId
    End Sub

    Private _VendorName As String = String.Empty
    Public Property VendorName() As String
        Get
            Return _VendorName
        End Get
        Set(ByVal value As String)
            _VendorName = value
        End Set
    End Property

    Private _PackageId As Guid = Guid.Empty
    Public Property PackageId() As Guid
        Get
            Return _PackageId
        End Get
        Set(ByVal value As Guid)
            ' Any Guid is accepted, including Guid.Empty.
            _PackageId = value
        End Set
    End Property

    Private _ProductName As String = String.Empty
    Public Property ProductName() As String
        Get
            Return _ProductName
        End Get
        Set(ByVal value As String)
            _ProductName = value
        End Set
    End Property
End Class
