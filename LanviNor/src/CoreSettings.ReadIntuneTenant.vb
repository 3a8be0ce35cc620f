' Builds an Intune tenant object from one tenant element of the settings XML. GetIntuneTenant
' reads the tenant's attributes first, then walks its child elements and sends each one, by local
' name, either to a tenant property or to a helper that fills one of the tenant's lists. The list
' helpers clear their target list before filling it. They catch exceptions and log them at error
' severity, so a bad section leaves that list empty or partly filled while the rest of the tenant
' still loads. GetIntuneTenant has no handler of its own, so a failed GUID, Boolean or integer
' conversion there reaches its caller. RemoveDuplicates is a separate in-place filter over a list
' of search patterns.
Imports System.IO
Imports System.Xml
Imports CylaTra
Imports VellaRix.Logger
Imports TordeNia
Imports TordeNia.Intune
Imports EvriTix.Utility
Imports PelbeFen.Enums
Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Publish"

#Region "Intune"

    ''' <summary>
    ''' Starts from a new Tenant, so any attribute or element missing from the XML leaves the value
    ''' the Tenant constructor set. When fastReload is True, the stored application secret is not
    ''' decrypted.
    ''' </summary>
    Private Function GetIntuneTenant(tenantElement As XElement, fastReload As Boolean) As Intune.Tenant

        Dim newTenant As New Intune.Tenant()

        If tenantElement.Attribute("Id") IsNot Nothing Then
            ' New Guid throws a FormatException for text it cannot parse, and nothing here catches
            ' it.
            newTenant.Id = New Guid(tenantElement.Attribute("Id").Value)
        End If

        If tenantElement.Attribute("FriendlyName") IsNot Nothing Then
            newTenant.AuthenticationSettings.FriendlyName = tenantElement.Attribute("FriendlyName").Value
        End If

        If tenantElement.Attribute("EnableApplications") IsNot Nothing Then
            ' CBool accepts "True" or "False" in any letter case and throws an
            ' InvalidCastException for text it cannot convert, which ends the whole tenant read.
            newTenant.EnableApplicationsPublishing = CBool(tenantElement.Attribute("EnableApplications").Value)
        End If

        If tenantElement.Attribute("EnableUpdates") IsNot Nothing Then
            newTenant.EnableUpdatesPublishing = CBool(tenantElement.Attribute("EnableUpdates").Value)
        End If

        If tenantElement.Attribute("AutoEnrollUpdatesBasedOnIntune") IsNot Nothing Then
            ' The XML attribute names end in "BasedOnIntune" while the properties end in
            ' "BasedOnScan", so renaming either side means updating this mapping by hand.
            newTenant.AutoEnrollUpdatesBasedOnScan = CBool(tenantElement.Attribute("AutoEnrollUpdatesBasedOnIntune").Value)
        End If

        If tenantElement.Attribute("UpdateThresholdBasedOnIntune") IsNot Nothing Then
            ' CInt throws on non-numeric text. Like the other attribute conversions, that
            ' exception reaches the caller.
            newTenant.UpdateThresholdBasedOnScan = CInt(tenantElement.Attribute("UpdateThresholdBasedOnIntune").Value)
        End If

        If tenantElement.Attribute("AutoEnrollApplicationsBasedOnIntune") IsNot Nothing Then
            newTenant.AutoEnrollApplicationsBasedOnScan = CBool(tenantElement.Attribute("AutoEnrollApplicationsBasedOnIntune").Value)
        End If

        If tenantElement.Attribute("ApplicationThresholdBasedOnIntune") IsNot Nothing Then
            newTenant.ApplicationThresholdBasedOnScan = CInt(tenantElement.Attribute("ApplicationThresholdBasedOnIntune").Value)
        End If

        ' Children are handled in document order and unknown names are ignored. A repeated scalar
        ' element overwrites the earlier value. A repeated list section replaces the earlier one,
        ' because each list helper clears its list first.
        For Each element As XElement In tenantElement.Elements()
            Select Case element.Name.LocalName

                Case "ApplicationId"
                    newTenant.AuthenticationSettings.ApplicationId = element.Value

                Case "ApplicationSecret"
                    ' On a fast reload ApplicationSecret keeps whatever value a new Tenant has, so
                    ' the decrypt step is skipped.
                    If Not fastReload Then
                        newTenant.AuthenticationSettings.ApplicationSecret = DecryptPassword(element.Value)
                    End If

                Case "ApplicationCertificateThumbprint"
                    newTenant.AuthenticationSettings.ApplicationCertificateThumbprint = element.Value

                    ' The thumbprint above is stored even when StoreName is absent. Only the store
                    ' name and the auth toggle depend on the attribute.
                    If element.Attribute("StoreName") IsNot Nothing Then
                        ' Enabled is read only when StoreName is present.
                        If element.Attribute("Enabled") IsNot Nothing Then newTenant.AuthenticationSettings.UseCertificateAuth = CBool(element.Attribute("Enabled").Value)
                        newTenant.AuthenticationSettings.ApplicationCertificateStoreName = element.Attribute("StoreName").Value
                    End If

                Case "AuthenticationUrl"
                    newTenant.AuthenticationSettings.AuthenticationUrl = element.Value

                Case "Authority"
                    newTenant.AuthenticationSettings.Authority = element.Value

                Case "BaseUrl"
                    newTenant.AuthenticationSettings.GraphBaseUrl = element.Value

                Case "CompanyLogoPath"
                    newTenant.CompanyLogoPath = element.Value

                Case "SignDetectionScripts"
                    newTenant.PublishingSettings.SignDetectionScripts = CBool(element.Value)

                Case "AllowAvailableUninstall"
                    newTenant.PublishingSettings.AllowAvailableUninstall = CBool(element.Value)

                Case "CopyAssignments"
                    newTenant.PublishingSettings.CopyAssignments = CBool(element.Value)

                Case "CopyRequirements"
                    newTenant.PublishingSettings.CopyRequirements = CBool(element.Value)

                Case "DeleteAssignments"
                    newTenant.PublishingSettings.DeleteAssignments = CBool(element.Value)

                ' This element and UpdateAppDependencies below set the same property, so whichever
                ' appears later in the XML wins.
                Case "UpdateDependencies"
                    newTenant.PublishingSettings.UpdateAppDependencies = CBool(element.Value)

                Case "UpdateAppDependencies"
                    newTenant.PublishingSettings.UpdateAppDependencies = CBool(element.Value)

                Case "DeleteApp"
                    newTenant.PublishingSettings.DeleteApplications = CBool(element.Value)

                Case "RetainApp"
                    ' The retention value goes through CInt, so non-numeric text throws here
                    ' instead of falling back to a default.
                    newTenant.PublishingSettings.ApplicationRetentionRange = CInt(element.Value)

                Case "DeleteUpdates"
                    newTenant.PublishingSettings.DeleteUpdates = CBool(element.Value)

                Case "RetainUpdates"
                    newTenant.PublishingSettings.UpdateRetentionRange = CInt(element.Value)

                Case "Win32MaxRuntime"
                    newTenant.PublishingSettings.MaxRunTime = CInt(element.Value)

                Case "CodeSigningCertificateThumbprint"
                    newTenant.PublishingSettings.CodeSigningCertificateThumbprint = element.Value

                    If element.Attribute("StoreName") IsNot Nothing Then
                        newTenant.PublishingSettings.CodeSigningCertificateStoreName = element.Attribute("StoreName").Value
                    End If

                ' The applications section is matched through the constant
                ' CONFIGMGR_APP_FOLDER_NAME rather than a literal, so its XML element name follows
                ' that constant.
                Case CONFIGMGR_APP_FOLDER_NAME
                    SetIntuneApplications(element, newTenant)

                Case "CustomApplications"
                    SetIntuneCustomApplications(element, newTenant)

                Case "Updates"
                    SetIntuneUpdates(element, newTenant)

                Case "CustomUpdates"
                    SetIntuneCustomUpdates(element, newTenant)

                Case "AutomaticDeploymentRules"
                    SetIntuneADRs(element, newTenant)

                Case "UpdateEspAssociation"
                    newTenant.PublishingSettings.UpdateEspAssociation = CBool(element.Value)

                Case "DefaultOptions"
                    SetIntuneDefaultOptions(element, newTenant)

                Case "OrganizationName"
                    newTenant.OrganizationName = element.Value

                ' Only the presence of the element matters. Its content is never read, and no
                ' element can set this flag back to False.
                Case "OverrideCompanyLogoPath"
                    newTenant.OverrideCompanyLogoPath = True

                Case "OverrideEnduserNotificationLocalization"
                    ' Like the logo flag above, this is set by presence alone.
                    newTenant.OverrideEnduserNotificationLocalization = True
            End Select
        Next

        Return newTenant
    End Function

    ''' <summary>
    ''' Removes search patterns that have the same vendor and product as an earlier one.
    ''' </summary>
    Private Sub RemoveDuplicates(ByVal patterns As List(Of SearchPattern))
        ' Lists of zero or one pattern cannot hold duplicates and are left untouched.
        If (patterns.Count > 1) Then
            ' The dictionary serves as a set of indices to drop. Its values are never used.
            Dim duplicates As New Dictionary(Of Integer, Object)
            For i As Integer = 0 To (patterns.Count - 2)
                ' Indices already marked as duplicates are skipped as comparison sources, because
                ' their matches were already marked by the earlier equal pattern.
                If Not duplicates.ContainsKey(i) Then
                    For ii As Integer = (i + 1) To (patterns.Count - 1)
                        If Not duplicates.ContainsKey(ii) Then
                            ' String.Compare here is case-sensitive and culture-aware. For
                            ' example, with Vendor/Product pairs A/X, B/Y, A/X and A/X, pass i=0
                            ' marks indices 2 and 3, i=2 is then skipped, and the result is A/X,
                            ' B/Y.
                            If ((String.Compare(patterns.Item(i).Vendor, patterns.Item(ii).Vendor) = 0) AndAlso (String.Compare(patterns.Item(i).Product, patterns.Item(ii).Product) = 0)) Then
                                duplicates.Add(ii, Nothing)
                            End If
                        End If
                    Next
                End If
            Next

            If (duplicates.Count > 0) Then
                Dim removedDuplicates As New List(Of SearchPattern)
                For i As Integer = 0 To (patterns.Count - 1)
                    If Not duplicates.ContainsKey(i) Then
                        removedDuplicates.Add(patterns.Item(i))
                    End If
                Next

                ' The list is rebuilt in place, so the caller's reference sees the filtered
                ' contents in their original order, with the first occurrence of each pair kept.
                patterns.Clear()
                patterns.AddRange(removedDuplicates)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set the user selection after reading the config XML file.
    ''' </summary>
    Private Sub SetIntuneApplications(currentElement As XElement, intuneTenant As Intune.Tenant)
        Try
            ' Clearing first means the XML fully defines the list. An exception partway through
            ' leaves only the patterns read before it.
            intuneTenant.EnabledApplications.Clear()
            For Each appElement As XElement In currentElement.Elements
                ' Comparing an XName with a string matches only elements without a namespace, and
                ' non-SearchPattern children are skipped.
                If appElement.Name = "SearchPattern" Then
                    Dim applicationPattern As New SearchPattern(appElement)
                    ' The pattern is not added here directly. It reaches EnabledApplications only
                    ' through SplitDualBinaryProduct, which receives the target list. Custom
                    ' applications, by contrast, are added as read.
                    SplitDualBinaryProduct(applicationPattern, intuneTenant.EnabledApplications)
                End If
            Next

        Catch ex As Exception
            ' The error is logged and not rethrown, so GetIntuneTenant keeps reading the remaining
            ' sections.
            Write($"An error occurred while setting IntuneApplications: {ex.Message}", Severity.Errors)

        End Try
    End Sub

    Private Sub SetIntuneCustomApplications(currentElement As XElement, intuneTenant As Intune.Tenant)
        Try
            intuneTenant.EnabledCustomApplications.Clear()
            For Each appElement As XElement In currentElement.Elements
                If (appElement.Name = "SearchPattern") Then
                    Dim searchPattern As New SearchPattern(appElement)
                    ' Custom patterns are stored exactly as constructed, with no split step,
                    ' unlike SetIntuneApplications.
                    intuneTenant.EnabledCustomApplications.Add(searchPattern)
                End If
            Next

        Catch ex As Exception
            Write($"An error occurred while setting CustomIntuneApplications: {ex.Message}", Severity.Errors)

        End Try
    End Sub

    Private Sub SetIntuneUpdates(currentElement As XElement, intuneTenant As Intune.Tenant)
        Try
            intuneTenant.EnabledUpdates.Clear()
            For Each appElement As XElement In currentElement.Elements
                If appElement.Name = "SearchPattern" Then
                    Dim applicationPattern As New SearchPattern(appElement)
                    ' Updates take the same SplitDualBinaryProduct route as applications,
                    ' targeting EnabledUpdates.
                    SplitDualBinaryProduct(applicationPattern, intuneTenant.EnabledUpdates)
                End If
            Next

        Catch ex As Exception
            Write($"An error occurred while setting IntuneUpdates: {ex.Message}", Severity.Errors)

        End Try
    End Sub

    Private Sub SetIntuneCustomUpdates(currentElement As XElement, intuneTenant As Intune.Tenant)
        Try
            intuneTenant.EnabledCustomUpdates.Clear()
            For Each prodElement As XElement In currentElement.Elements
                If (prodElement.Name = "SearchPattern") Then
                    Dim patches As New SearchPattern(prodElement)
                    ' Each custom update pattern is appended as read, in document order.
                    intuneTenant.EnabledCustomUpdates.Add(patches)
                End If
            Next
        Catch ex As Exception
            Write($"An error occurred while setting CustomIntuneUpdates: {ex.Message}", Severity.Errors)

        End Try
    End Sub

    Private Sub SetIntuneADRs(currentElement As XElement, tenant As Intune.Tenant)
        Try
            ' Clear runs before the rules are built. If building any rule throws, AddRange never
            ' runs and the tenant ends up with no rules at all, not the rules read so far.
            tenant.AutomaticDeploymentRules.Clear()
            tenant.AutomaticDeploymentRules.AddRange(GetIntuneAutomaticDeploymentRules(currentElement))
        Catch ex As Exception
            Write($"An error occurred while setting IntuneADRs: {ex.Message}", Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' There is no handler here, so a DeploymentRule missing its Id, Name or Description attribute
    ''' causes a NullReferenceException that surfaces in SetIntuneADRs' catch.
    ''' </summary>
    Private Function GetIntuneAutomaticDeploymentRules(currentElement As XElement) As List(Of IntuneDynamicAssignmentRule)
        Dim newAutomaticDeploymentRules As New List(Of IntuneDynamicAssignmentRule)
        For Each prodElement As XElement In currentElement.Elements
            If prodElement.Name = "DeploymentRule" Then
                Dim newAutomaticDeploymentRule As New IntuneDynamicAssignmentRule(prodElement.Attribute("Id").Value) With {
                    .Name = prodElement.Attribute("Name").Value,
                    .Description = prodElement.Attribute("Description").Value
                }

                ' The rule is still added when it has no children. Its Rules and Assignments then
                ' keep whatever the IntuneDynamicAssignmentRule constructor set.
                If prodElement.HasElements AndAlso prodElement.IsEmpty = False Then
                    For Each curElement As XElement In prodElement.Elements
                        Select Case curElement.Name.LocalName
                            Case "Rules"
                                If curElement.HasElements AndAlso curElement.IsEmpty = False Then
                                    ' The filters are applied to the Rules list the new rule
                                    ' already holds, rather than replacing that list.
                                    SetIntuneADRFilters(newAutomaticDeploymentRule.Rules, curElement)
                                End If

                            Case "IntuneAssignments"
                                If curElement.HasElements AndAlso curElement.IsEmpty = False Then
                                    ' Assignments are appended after any the rule already holds.
                                    newAutomaticDeploymentRule.Assignments.Items.AddRange(SearchPattern.GetIntuneAssignments(curElement))
                                End If

                        End Select
                    Next
                End If

                newAutomaticDeploymentRules.Add(newAutomaticDeploymentRule)
            End If
        Next

        Return newAutomaticDeploymentRules
    End Function

    ''' <summary>
    ''' Only Options children are read. Each goes to SetIntuneOptions, which catches its own errors,
    ''' so one bad Options element does not stop the next.
    ''' </summary>
    Private Sub SetIntuneDefaultOptions(currentElement As XElement, newTenant As Intune.Tenant)
        Try
            For Each element As XElement In currentElement.Elements
                Select Case element.Name.LocalName

                    Case "Options"
                        SetIntuneOptions(element, newTenant)

                End Select
            Next
        Catch ex As Exception
            ' Failures are logged with WriteException at error severity, and the default option
            ' lists keep their prior contents.
            WriteException("while setting Intune default options", ex, Severity.Errors, "")
        End Try
    End Sub

    Private Sub SetIntuneOptions(currentElement As XElement, newTenant As Intune.Tenant)
        Try
            ' A missing target attribute throws a NullReferenceException that is caught below. An
            ' unrecognised target value matches no case and is silently ignored.
            Select Case currentElement.Attribute("target").Value
                Case "Intune Applications"
                    ReadDefaultOptions(currentElement, newTenant.DefaultRightClickOptionsForIntuneApps)

                Case "Custom Intune Applications"
                    ReadDefaultOptions(currentElement, newTenant.DefaultRightClickOptionsForCustomIntuneApps)

                Case "Intune Updates"
                    ReadDefaultOptions(currentElement, newTenant.DefaultRightClickOptionsForIntuneUpdates)

                Case "Custom Intune Updates"
                    ReadDefaultOptions(currentElement, newTenant.DefaultRightClickOptionsForCustomIntuneUpdates)

            End Select
        Catch ex As Exception
            WriteException("while setting Intune options", ex, Severity.Errors, "")
        End Try
    End Sub

    ''' <summary>
    ''' For each filter element, finds the first existing rule whose FilterType equals the parsed
    ''' Type attribute and passes it the comma-split values. A filter whose type matches no rule
    ''' changes nothing.
    ''' </summary>
    Private Sub SetIntuneADRFilters(ByRef rules As List(Of IntuneDynamicAssignmentFilter), filterList As XElement)
        For Each filter As XElement In filterList.Elements()
            For Each rule As IntuneDynamicAssignmentFilter In rules
                ' Enum.Parse is case-sensitive by default and throws for an unknown type name.
                ' That exception reaches SetIntuneADRs' catch and leaves the tenant with no rules.
                If System.Enum.Parse(GetType(IntuneADRFilterType), filter.Attribute("Type").Value) = rule.FilterType Then
                    ' Split does not trim, so "a, b" yields "a" and " b" with a leading space. An
                    ' empty value yields one empty string.
                    SetIntuneADRFilterRule(rule, filter.Value.Split(","c).ToList)
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region

#End Region

End Class
