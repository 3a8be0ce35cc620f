Imports System.Reflection
Imports System.Runtime.Serialization
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine

''' <summary>
''' ElleVan's SccmHelper against the ConfigMgr stand-in of stubs/. Its own connection goes through the COM scripting
''' locator, which Mono can't create, so the helper is handed a services object that answers its WQL from the stand-in.
''' </summary>
Public Class ElleVanSccmHelperTests

    ''' <summary>The scripting services' ExecQuery, answered by the stand-in's site.</summary>
    Public Class SiteServices
        Private ReadOnly _site As WqlConnectionManager

        Public Sub New(site As WqlConnectionManager)
            _site = site
        End Sub

        Public Function ExecQuery(query As String) As Object
            Return _site.QueryProcessor.ExecuteQuery(query).Cast(Of IResultObject)().Select(Function(r) New SiteInstance(r)).ToList()
        End Function
    End Class

    ''' <summary>The members of a scripting instance that the helper calls.</summary>
    Public Class SiteInstance
        Private ReadOnly _instance As IResultObject

        Public Sub New(instance As IResultObject)
            _instance = instance
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _instance("Name").StringValue
            End Get
        End Property

        Public Sub Delete_()
            _instance.Delete()
        End Sub
    End Class

    <Fact>
    Public Sub DeletingAFoldersPackagesKeepsASiblingFolderThatItsNamePrefixesOrItsWildcardsMatch()
        Dim site As New WqlConnectionManager()
        site.Connect("cm-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        For Each package In {("App", "\\srv\Pkgs\App_1"), ("App 1.0", "\\srv\Pkgs\App_1\1.0"), ("App2 1.0", "\\srv\Pkgs\App_12\1.0"), ("AppX 1.0", "\\srv\Pkgs\AppX1\1.0")}
            Dim instance = site.CreateInstance("SMS_Package")
            instance("Name").StringValue = package.Item1
            instance("PkgSourcePath").StringValue = package.Item2
            instance.Put()
        Next
        Dim helper = CType(FormatterServices.GetUninitializedObject(GetType(ElleVan.SccmHelper)), ElleVan.SccmHelper)
        GetType(ElleVan.SccmHelper).GetProperty("SwbemServices", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(helper, New SiteServices(site))

        helper.DeleteAllPackages("\\srv\Pkgs\App_1")

        Assert.Equal({"App2 1.0", "AppX 1.0"}, site.QueryProcessor.ExecuteQuery("SELECT * FROM SMS_Package").Cast(Of IResultObject)().Select(Function(r) r("Name").StringValue))
    End Sub

End Class
