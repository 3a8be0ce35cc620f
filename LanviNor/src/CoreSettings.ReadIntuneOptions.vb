' Reads Intune tenant configuration from XML into CoreSettings. SetIntuneTenants reads list-wide
' attributes and empties IntuneTenants. It then builds one tenant per child element through
' GetIntuneTenant and keeps only tenants whose ShouldProcess returns true. SetIntuneOptions builds
' a single tenant from one element, copying attributes and the child elements that pass the
' filter, and hands nested application, update and rule sections to helper methods before
' appending the tenant. Both methods log exceptions instead of rethrowing, so a bad value loses
' only the tenant being built.
Imports TallaLin
Imports System.xml
Imports System.Xml.Serialization
Imports CylaTra.FileSystem
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune
Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports System.Xml.XPath

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

    ''' <summary>
    ''' A null or empty filter lets every child element through; otherwise only children whose local
    ''' name is in the list are read. When fastReload is true the application secret is not
    ''' decrypted.
    ''' </summary>
    Private Sub SetIntuneOptions(currentElement As XElement, filter As List(Of String), fastReload As Boolean)
        Try
            Dim intuneTenant As New Tenant

            ' Both "Enable" and "EnableApplications" set EnableApplicationsPublishing. When both
            ' are present, "EnableApplications" wins because it is read second. Attribute strings
            ' go to these properties through implicit conversion, so a value that cannot convert
            ' throws and is logged at the catch below.
            If AttributeShouldProcess(currentElement, "Enable", filter) Then intuneTenant.EnableApplicationsPublishing = currentElement.Attribute("Enable").Value
            If AttributeShouldProcess(currentElement, "EnableApplications", filter) Then intuneTenant.EnableApplicationsPublishing = currentElement.Attribute("EnableApplications").Value
            If AttributeShouldProcess(currentElement, "EnableUpdates", filter) Then intuneTenant.EnableUpdatesPublishing = currentElement.Attribute("EnableUpdates").Value
            ' The attributes ending in "BasedOnIntune" map onto the tenant's "BasedOnScan"
            ' properties.
            If AttributeShouldProcess(currentElement, "AutoEnrollUpdatesBasedOnIntune", filter) Then intuneTenant.AutoEnrollUpdatesBasedOnScan = currentElement.Attribute("AutoEnrollUpdatesBasedOnIntune").Value
            If AttributeShouldProcess(currentElement, "UpdateThresholdBasedOnIntune", filter) Then intuneTenant.UpdateThresholdBasedOnScan = currentElement.Attribute("UpdateThresholdBasedOnIntune").Value
            If AttributeShouldProcess(currentElement, "AutoEnrollApplicationsBasedOnIntune", filter) Then intuneTenant.AutoEnrollApplicationsBasedOnScan = currentElement.Attribute("AutoEnrollApplicationsBasedOnIntune").Value
            If AttributeShouldProcess(currentElement, "ApplicationThresholdBasedOnIntune", filter) Then intuneTenant.ApplicationThresholdBasedOnScan = currentElement.Attribute("ApplicationThresholdBasedOnIntune").Value
            If AttributeShouldProcess(currentElement, "FriendlyName", filter) Then intuneTenant.AuthenticationSettings.FriendlyName = currentElement.Attribute("FriendlyName").Value


            If currentElement.HasElements Then
                For Each element As XElement In currentElement.Elements
                    ' Only self-closing elements such as <ApplicationId/> count as empty here.
                    ' Skipping them keeps the tenant's defaults instead of assigning empty
                    ' strings.
                    If element.IsEmpty Then Continue For
                    If filter Is Nothing OrElse filter.Count = 0 OrElse filter.Contains(element.Name.LocalName) Then

                        ' Each case assigns one setting. When the same name appears more than
                        ' once, the later element in document order overwrites the earlier one,
                        ' except for SearchPattern, which adds to a list.
                        Select Case element.name.LocalName

                            Case "ApplicationId"
                                intuneTenant.AuthenticationSettings.ApplicationId = element.Value

                            Case "ApplicationSecret"
                                ' Decryption is skipped during a fast reload, so the secret keeps
                                ' whatever value the new Tenant starts with.
                                If Not fastReload Then intuneTenant.AuthenticationSettings.ApplicationSecret = DecryptPassword(element.Value)

                            Case "ApplicationCertificateThumbprint"
                                intuneTenant.AuthenticationSettings.ApplicationCertificateThumbprint = element.Value
                                ' "Enabled" is only read when "StoreName" is also present. A
                                ' thumbprint without a store name leaves UseCertificateAuth at its
                                ' default.
                                If element.Attribute("StoreName") IsNot Nothing Then
                                    If element.Attribute("Enabled") IsNot Nothing Then intuneTenant.AuthenticationSettings.UseCertificateAuth = element.Attribute("Enabled").Value
                                    intuneTenant.AuthenticationSettings.ApplicationCertificateStoreName = element.Attribute("StoreName").Value
                                End If

                            Case "AuthenticationUrl"
                                intuneTenant.AuthenticationSettings.AuthenticationUrl = element.Value

                            Case "Authority"
                                intuneTenant.AuthenticationSettings.Authority = element.Value

                            Case "BaseUrl"
                                intuneTenant.AuthenticationSettings.GraphBaseUrl = element.Value

                            Case "SearchPattern"
                                intuneTenant.EnabledApplications.Add(New SearchPattern(element))

                            Case "SignDetectionScripts"
                                intuneTenant.PublishingSettings.SignDetectionScripts = element.Value

                            Case "UpdateEspAssociation"
                                intuneTenant.PublishingSettings.UpdateEspAssociation = element.Value

                            Case "AllowAvailableUninstall"
                                intuneTenant.PublishingSettings.AllowAvailableUninstall = element.Value

                            Case "CopyAssignments"
                                intuneTenant.PublishingSettings.CopyAssignments = element.Value

                            Case "CopyRequirements"
                                intuneTenant.PublishingSettings.CopyRequirements = element.Value

                            Case "DeleteAssignments"
                                intuneTenant.PublishingSettings.DeleteAssignments = element.Value

                            Case "UpdateDependencies"
                                intuneTenant.PublishingSettings.UpdateAppDependencies = element.Value

                            ' "UpdateDependencies" and "UpdateAppDependencies" fill the same
                            ' property, so whichever comes last in the element wins.
                            Case "UpdateAppDependencies"
                                intuneTenant.PublishingSettings.UpdateAppDependencies = element.Value

                            Case "DeleteApp"
                                intuneTenant.PublishingSettings.DeleteApplications = element.Value

                            Case "RetainApp"
                                intuneTenant.PublishingSettings.ApplicationRetentionRange = element.Value

                            Case "DeleteUpdates"
                                intuneTenant.PublishingSettings.DeleteUpdates = element.Value

                            Case "RetainUpdates"
                                intuneTenant.PublishingSettings.UpdateRetentionRange = element.Value

                            Case "Win32MaxRuntime"
                                ' CInt throws on non-numeric text. That aborts the whole tenant
                                ' through the outer catch, so it is never added.
                                intuneTenant.PublishingSettings.MaxRunTime = CInt(element.Value)

                            ' These two flags belong to CoreSettings, not the tenant. With several
                            ' tenants, the last one that sets them decides the value.
                            Case "DisableSccmPublishing"
                                DisableSccmFeature = element.Value

                            Case "DisableWsusPublishing"
                                DisableWsusFeature = element.Value

                            Case "CodeSigningCertificateThumbprint"
                                intuneTenant.PublishingSettings.CodeSigningCertificateThumbprint = element.Value
                                If element.Attribute("StoreName") IsNot Nothing Then
                                    intuneTenant.PublishingSettings.CodeSigningCertificateStoreName = element.Attribute("StoreName").Value
                                End If

                            ' Duplicates are removed right after the application section is read.
                            ' SearchPattern entries that appear later in the element are added
                            ' after this cleanup and are not deduplicated here.
                            Case CONFIGMGR_APP_FOLDER_NAME
                                SetIntuneApplications(element, intuneTenant)
                                'remove duplicates from the enabled application list
                                If intuneTenant.AutoEnrollApplicationsBasedOnScan Then RemoveDuplicates(intuneTenant.EnabledApplications)

                            Case "CustomApplications"
                                SetIntuneCustomApplications(element, intuneTenant)

                            Case "Updates"
                                SetIntuneUpdates(element, intuneTenant)
                                'remove duplicates from the enabled update list
                                If intuneTenant.AutoEnrollUpdatesBasedOnScan Then RemoveDuplicates(intuneTenant.EnabledUpdates)

                            Case "CustomUpdates"
                                SetIntuneCustomUpdates(element, intuneTenant)

                            Case "AutomaticDeploymentRules"
                                SetIntuneADRs(element, intuneTenant)

                        End Select

                    End If

                Next

            End If
            ' Runs after every child element is processed, so it sees the final authentication
            ' settings.
            intuneTenant.AuthenticationSettings.InferFriendlyName()
            ' The tenant is appended without a ShouldProcess check and without clearing the list
            ' first, unlike SetIntuneTenants.
            IntuneTenants.Add(intuneTenant)
        Catch ex As Exception
            ' Any failure above skips the Add, so a partially read tenant is never kept.
            Logger.Write($"An error occurred while setting IntuneOptions: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tenant list from a container element whose children each describe one
    ''' tenant.
    ''' </summary>
    Private Sub SetIntuneTenants(currentElement As XElement, fastReload As Boolean)
        Try
            Dim i As Integer
            If currentElement.Attribute("RetainCryptoInfo") IsNot Nothing Then RetainIntuneEncryptionInfo = currentElement.Attribute("RetainCryptoInfo").Value
            ' Only an integer value is used, clamped to the range 1 to 999. For example, 0 becomes
            ' 1, 5000 becomes 999 and 250 stays 250. Non-numeric text leaves the previous
            ' GraphItemsPerPage unchanged.
            If currentElement.Attribute("GraphItemsPerPage") IsNot Nothing AndAlso Integer.TryParse(currentElement.Attribute("GraphItemsPerPage").Value, i) Then GraphItemsPerPage = Math.Min(999, Math.Max(1, i))
            ' Clearing happens after the attributes are read. An exception from the attribute at
            ' 150 therefore leaves the old tenants in place.
            IntuneTenants.Clear()
            For Each subElement As XElement In currentElement.Elements
                ' Each tenant node has its own try block, so one bad node is logged and the
                ' remaining nodes are still read.
                Try
                    Dim intuneTenant = GetIntuneTenant(subElement, fastReload)
                    ' Tenants for which ShouldProcess returns false are built but dropped.
                    If intuneTenant.ShouldProcess() Then IntuneTenants.Add(intuneTenant)
                Catch ex As Exception
                    Logger.Write($"An error occurred while reading a tenant node: {ex.Message}", Logger.Severity.Errors)
                End Try
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while setting IntuneTenants: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub
End Class
