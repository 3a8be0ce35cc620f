Partial Public Class CoreSettings

    ''' <summary>
    ''' Identifies a settings element either by package source and product type or by tenant;
    ''' the properties of the unused form stay Nothing.
    ''' </summary>
    Private Class ElementInfo
        Public Sub New(elementName As String, packageSource As Enums.PackageSource, productType As Enums.ProductType)
            Me.ElementName = elementName
            Me.PackageSource = packageSource
            Me.ProductType = productType
        End Sub

        Public Sub New(elementName As String, tenantId As Guid)
            Me.ElementName = elementName
            Me.TenantId = tenantId
        End Sub

        Public Property ElementName As String
        Public Property PackageSource As Enums.PackageSource?
        Public Property ProductType As Enums.ProductType?
        Public Property TenantId As Guid?
    End Class

End Class
