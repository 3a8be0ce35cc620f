' Loads configuration-manager related settings from XML elements into CoreSettings properties,
' with one private setter for each setting element. Each setter reads the element's text and
' attributes, converts them, and assigns properties. Each setter catches its own exceptions and
' logs them, so one malformed element does not stop the others from loading. Properties assigned
' before a failure keep their new values, and later ones keep their old values. Encrypted
' attributes go through DecryptPassword before they are stored. The list-valued settings are
' cleared first, so each call replaces their earlier contents.
#Region " Imports "

Imports PelbeFen
Imports TordeNia
Imports VellaRix
Imports System.Xml.Linq
Imports TordeNia.Supporting
Imports EvriTix.Encryption

#End Region

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Methods"

#Region "Setters"

    ''' <summary>
    ''' Boolean.Parse accepts only "True" or "False", ignoring case. Text such as "1" or "yes"
    ''' throws a FormatException, which is logged, and the property keeps its previous value.
    ''' </summary>
    Private Sub SetUseLocalContentRepositoryFirst(currentElement As XElement)
        Try
            UseLocalContentRepositoryAsPrimarySource = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting SetUseLocalContentRepositoryFirst: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetLocalSdp(currentElement As XElement)
        Try
            ' The text is copied as is, without trimming. PackageSourceFolder, by contrast, is
            ' trimmed.
            LocalSdp = currentElement.Value
        Catch ex As Exception
            Logger.Write($"An error occurred while setting the local SDP: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetDeleteLocalContentFile(currentElement As XElement)
        Try
            DeleteLocalContentFile = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Delete Local Content File: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' The element is never reassigned here, so passing it ByRef has no visible effect on the
    ''' caller.
    ''' </summary>
    Private Sub SetDisableSelfUpdate(ByRef currentElement As XElement)
        Try
            DisableSelfUpdate = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Disable SelfUpdate: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' EnableSccmApplications comes from the element text and is assigned first. If a later
    ''' attribute fails to parse, the flag and any provider or site values already read stay set.
    ''' </summary>
    Private Sub SetAllowPackageCreation(ByRef currentElement As XElement)
        Try
            ' Read state
            EnableSccmApplications = Boolean.Parse(currentElement.Value)

            ' Read the ConfigMgr provider name
            If currentElement.Attribute("SccmServer") IsNot Nothing Then
                SmsProviderName = currentElement.Attribute("SccmServer").Value.Trim()
            End If

            ' Read site ID
            If currentElement.Attribute("SiteId") IsNot Nothing Then
                Dim _encSiteId As String = currentElement.Attribute("SiteId").Value.Trim()
                ' The SiteId attribute is stored encrypted in the XML and is decrypted before it
                ' is assigned.
                SmsSiteId = DecryptPassword(_encSiteId)
            End If

            If currentElement.Attribute("SmsBillingCollectionId") IsNot Nothing Then
                ' This attribute is read whether or not package creation is enabled.
                SmsBillingCollectionId = currentElement.Attribute("SmsBillingCollectionId").Value.Trim()
            End If

            ' The distribution and retention attributes are read only when the feature is enabled;
            ' when disabled, those properties keep their previous values. DistributeToAllDPs is
            ' required here. If it is missing, a NullReferenceException jumps to the catch, and
            ' the delay and retention attributes are skipped.
            If EnableSccmApplications Then
                ' Read distribute to all/DP group
                DistributeToAllDPs = Boolean.Parse(currentElement.Attribute("DistributeToAllDPs").Value)

                ' Read App upgrade PKG delay
                If currentElement.Attribute("DelayAppUpgrade") IsNot Nothing Then
                    ' The value is clamped to 0..32. For example, "40" becomes 32 and "-3" becomes
                    ' 0. Non-numeric text throws and is logged.
                    DelayAppUpgrade = Math.Min(Math.Max(Integer.Parse(currentElement.Attribute("DelayAppUpgrade").Value), 0), 32)
                End If

                ' Read retention settings
                If currentElement.Attribute("EnableAppRetention") IsNot Nothing Then
                    EnableAppRetention = Boolean.Parse(currentElement.Attribute("EnableAppRetention").Value)
                End If

                If currentElement.Attribute("AppRetentionRange") IsNot Nothing Then
                    ' CInt also accepts decimal text and rounds it, unlike Integer.Parse above.
                    ' The result is then clamped to 0..10, so "15" becomes 10.
                    AppRetentionRange = Math.Min(Math.Max(CInt(currentElement.Attribute("AppRetentionRange").Value), 0), 10)
                End If

                If currentElement.Attribute("DeleteDeployments") IsNot Nothing Then
                    ' The XML attribute name DeleteDeployments differs from the property name it
                    ' sets.
                    AppRetentionDeleteDeployments = Boolean.Parse(currentElement.Attribute("DeleteDeployments").Value)
                End If
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Allow Package Creation: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetPackageSourceFolder(ByRef currentElement As XElement)
        Try
            PackageSourceFolder = currentElement.Value.Trim()
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Package Source Folder: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetSignDetectionScripts(ByRef currentElement As XElement)
        Try
            SignDetectionScripts = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting SignDetectionScripts: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' The Login and Password attributes are required. If either is missing, SmsImpersonation has
    ''' already been updated but the credentials keep their old values.
    ''' </summary>
    Private Sub SetSmsCredential(ByRef currentElement As XElement)
        Try
            ' Read Impersonation state
            SmsImpersonation = Boolean.Parse(currentElement.Value)

            ' Read Credentials
            SmsLogin = currentElement.Attribute("Login").Value
            Dim _encSmsPassword As String = currentElement.Attribute("Password").Value
            ' The password is stored encrypted and is decrypted here.
            SmsPassword = DecryptPassword(_encSmsPassword)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Sms Credential: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetPackageUpdateOption(currentElement As XElement)
        Try
            Dim valueElement As String = currentElement.Value
            ' The text is compared against the enum member names produced by ToString. Any other
            ' value is logged as a warning and leaves PackageUpdateOption unchanged.
            Select Case valueElement
                Case PackageUpdateOptions.CreateNewOne.ToString()
                    PackageUpdateOption = PackageUpdateOptions.CreateNewOne
                Case PackageUpdateOptions.UpdateAndDistribute.ToString()
                    PackageUpdateOption = PackageUpdateOptions.UpdateAndDistribute
                Case PackageUpdateOptions.UpdateOnly.ToString()
                    PackageUpdateOption = PackageUpdateOptions.UpdateAndDistribute
                Case Else
                    Logger.Write($"Unsupported PackageUpdateOption: {valueElement}", Logger.Severity.Warning)
            End Select
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Package Update Option: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetDpGroupList(ByRef currentElement As XElement)
        Try
            ' Clearing first means the list reflects only this element. An element with no
            ' children leaves the list empty.
            DpGroupList.Clear()
            If currentElement.HasElements Then
                For Each _groupEntry In currentElement.Elements()
                    ' A child with content passes its text as the group. A self-closing child must
                    ' carry both GroupName and GroupId, or it is silently skipped. IsEmpty is
                    ' false for an open/close pair with no text, so such a child is added with an
                    ' empty value.
                    If Not _groupEntry.IsEmpty Then
                        DpGroupList.Add(New ConfigMgr.SmsDistributionPointGroup(_groupEntry.Value))
                    Else
                        If Not IsNothing(_groupEntry.Attribute("GroupName")) AndAlso
                           Not IsNothing(_groupEntry.Attribute("GroupId")) Then
                            DpGroupList.Add(New ConfigMgr.SmsDistributionPointGroup(_groupEntry.Attribute("GroupName").Value, _groupEntry.Attribute("GroupId").Value))
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Distribution Point Group: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetAllowPreviewBuilds(ByRef currentElement As XElement)
        Try
            AllowPreviewBuilds = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Allow Preview Builds: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetScanSccm(ByRef currentElement As XElement)
        Try
            ' The server name is the element text. The Database and AuthMethod attributes are
            ' required; a missing one aborts the rest of this setter.
            ScanSccmServerName = currentElement.Value
            ScanSccmDatabaseName = currentElement.Attribute("Database").Value
            ' Enum.Parse accepts a member name or numeric text and is stored as an Integer. An
            ' unknown name throws an ArgumentException, so the optional attributes below are not
            ' read.
            ScanSccmConnectionMethod = CInt(System.Enum.Parse(GetType(Enums.ScanSccmAuthMethod), currentElement.Attribute("AuthMethod").Value))

            ' Username and Password are read only for SQL-user authentication. For other methods,
            ' the earlier credential values remain.
            If ScanSccmConnectionMethod = Enums.ScanSccmAuthMethod.SqlUser Then
                ScanSccmUsername = currentElement.Attribute("Username").Value
                ScanSccmPassword = DecryptPassword(currentElement.Attribute("Password").Value)
            End If

            If currentElement.Attribute("AutoEnrollUpdates") IsNot Nothing Then
                ' CBool accepts "True"/"False" and also numeric text such as "0" or "1", so this
                ' is more lenient than the Boolean.Parse calls elsewhere.
                AutoEnrollUpdatesBasedOnSCCM = CBool(currentElement.Attribute("AutoEnrollUpdates").Value)
            End If

            If currentElement.Attribute("UpdateThreshold") IsNot Nothing Then
                ' No range clamp is applied here, unlike the package settings.
                AutoEnrollUpdatesThreshold = CInt(currentElement.Attribute("UpdateThreshold").Value)
            End If


            If currentElement.Attribute("AutoEnrollApplications") IsNot Nothing Then
                AutoEnrollApplicationsBasedOnSCCM = CBool(currentElement.Attribute("AutoEnrollApplications").Value)
            End If

            If currentElement.Attribute("ApplicationThreshold") IsNot Nothing Then
                AutoEnrollApplicationsThreshold = CInt(currentElement.Attribute("ApplicationThreshold").Value)
            End If

            If currentElement.Attribute("AutoEnrollUnderThresholdAsMetadataOnly") IsNot Nothing Then
                AutoEnrollUnderThresholdAsMetadataOnly = CBool(currentElement.Attribute("AutoEnrollUnderThresholdAsMetadataOnly").Value)
            End If

            If currentElement.Attribute("DeviceCollection") IsNot Nothing Then
                ' The value is copied only when the attribute exists, so an absent attribute keeps
                ' the previous DeviceCollection.
                DeviceCollection = currentElement.Attribute("DeviceCollection")?.Value
            End If

        Catch ex As Exception
            Logger.Write($"An error occurred while setting ScanSccm: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetSettingsBackupLocation(ByRef currentElement As XElement)
        Try
            ' The path is taken verbatim, and no existence check is made here.
            SettingsBackupFolder = currentElement.Value
        Catch ex As Exception
            Logger.Write($"An error occurred while setting SettingsBackupFolder: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetTemporaryFolderLocation(ByRef currentElement As XElement)
        Try
            TemporaryFolderLocation = currentElement.Value
        Catch ex As Exception
            Logger.Write($"An error occurred while setting TemporaryFolderLocation: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetCveFilePath(currentElement As XElement)
        Try
            CveFilePath = currentElement.Value
        Catch ex As Exception
            ' Unlike most setters, this one logs through WriteException, passing the exception
            ' object itself.
            Logger.WriteException("whide setting CveFilePath", ex, Logger.Severity.Errors, "")
        End Try
    End Sub

    Private Sub SetCsvFileLocation(ByRef currentElement As XElement)
        Try
            PublishingHistoryCsvFileLocation = currentElement.Value
        Catch ex As Exception
            Logger.Write($"An error occurred while setting CsvFileLocation: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetCveToImport(currentElement As XElement)
        Try
            ' The dictionary is rebuilt from scratch, keyed by the PackageId Guid. Children not
            ' named "Cve" are ignored.
            CveToImport.Clear()

            For Each _cve In currentElement.Elements()
                If _cve.Name = "Cve" Then
                    ' The inner Try isolates each entry, so a malformed Cve is logged with its XML
                    ' and the loop continues with the next one.
                    Try
                        Dim _guid = New Guid(_cve.Attribute("PackageId").Value)
                        ' When two entries share a PackageId, the first one wins and later ones
                        ' are dropped without logging.
                        If Not CveToImport.ContainsKey(_guid) Then
                            ' VendorId and ProductId are read with CStr. A missing attribute gives
                            ' Guid.Parse no text, so it throws and that entry is skipped.
                            CveToImport.Add(_guid, New CvePatchInfo(_cve.Attribute("VendorName").Value,
                                                                    Guid.Parse(CStr(_cve.Attribute("VendorId"))),
                                                                    _cve.Attribute("ProductName").Value,
                                                                    Guid.Parse(CStr(_cve.Attribute("ProductId"))),
                                                                    New Guid(_cve.Attribute("PackageId").Value)))
                        End If
                    Catch ex As Exception
                        Logger.WriteException($"while creating a CVEPatchInfo from {_cve.ToString()}", ex, Logger.Severity.Errors, "")
                    End Try
                End If
            Next

            If currentElement.Attribute("TotalCve") IsNot Nothing Then
                ' The counts are parsed after the list. Non-numeric text throws to the outer
                ' catch, so the counts that follow are not updated.
                TotalCVECount = Integer.Parse(currentElement.Attribute("TotalCve").Value)
            End If

            If currentElement.Attribute("CatalogCve") IsNot Nothing Then
                TotalCatalogCVECount = Integer.Parse(currentElement.Attribute("CatalogCve").Value)
            End If

            If currentElement.Attribute("WsusCve") IsNot Nothing Then
                TotalWsusCVECount = Integer.Parse(currentElement.Attribute("WsusCve").Value)
            End If
        Catch ex As Exception
            Logger.WriteException("while setting CveToImport.", ex, Logger.Severity.Errors, "")
        End Try
    End Sub

    Private Sub SetUnknownCVEs(currentElement As XElement)
        Try
            ' The collection is cleared and refilled from the "Cve" children only.
            UnknownCVEs.Clear()

            For Each _cve In currentElement.Elements()
                If _cve.Name = "Cve" Then
                    Try
                        ' A failed Add is swallowed, so the remaining entries still load.
                        UnknownCVEs.Add(_cve.Value)
                    Catch ex As Exception
                        'no need to log, duplicate warning already being handled when the settings are saved
                    End Try
                End If
            Next
        Catch ex As Exception
            Logger.WriteException("while setting UnknownCVEs.", ex, Logger.Severity.Errors, "")
        End Try
    End Sub
    'this isn't a setter, but similar, so put it here!
    Private Function AttributeShouldProcess(currentElement As XElement, attributeName As String, filter As List(Of String)) As Boolean
        'if the filter is not being used
        If filter Is Nothing OrElse filter.Count = 0 Then
            'then base on the existence of the xml attribute
            Return currentElement.Attribute(attributeName) IsNot Nothing
        Else
            'check existence in the filter
            Return filter.Contains(attributeName) AndAlso currentElement.Attribute(attributeName) IsNot Nothing
        End If
    End Function
#End Region

#End Region

End Class
