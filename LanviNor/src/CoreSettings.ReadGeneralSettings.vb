' Copies general application settings out of XML elements into the properties of CoreSettings, one
' Set method per element. Each Set method parses the element's text or attributes and catches its
' own exceptions, logging them. A bad element therefore leaves its properties at their earlier
' values and does not stop the others from loading. Some readers depend on state set by others:
' the catalog migration reads UseTrialCatalog, and notification tenant filters match against
' IntuneTenants, so those must already be loaded. SetMSTeams and SetNotifications both clear and
' rebuild the shared NotificationWebhooks list. Stored passwords and webhooks pass through
' DecryptPassword.
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports PelbeFen.Enums
Imports CylaTra
Imports VellaRix
Imports TordeNia
Imports TordeNia.Intune
Imports EvriTix

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Constants"

#End Region

#Region "SettingElements"

    ''' <summary>
    ''' Boolean.Parse accepts only "True" or "False" (any case, surrounding spaces allowed); "1" or
    ''' "yes" throws, is logged, and leaves UseTrialCatalog unchanged.
    ''' </summary>
    Private Sub SetTrialCatalogFromXml(ByRef xElement As XElement)
        Try
            UseTrialCatalog = Boolean.Parse(xElement.Value)
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetTrialCatalogFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' The result depends on UseTrialCatalog, so the trial-catalog element has to be applied before
    ''' this one; otherwise the previous trial value decides the migration.
    ''' </summary>
    Private Sub SetCatalogUrlFromXml(ByRef xElement As XElement)
        Try
            LicenseKey = MigrateCatalogUrlToLicenseKey(xElement.Value.Trim(), UseTrialCatalog)
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetCatalogFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a stored catalog value into a license key. The trial flag wins over any URL. A
    ''' 20-character value is taken as an existing key. A URL with an "?id=" query yields the id,
    ''' and one fixed trial-download URL yields the trial marker. Every other case, including blank
    ''' input, a URL without an id, or a string Uri cannot parse, returns String.Empty.
    ''' </summary>
    Public Shared Function MigrateCatalogUrlToLicenseKey(catalogUrl As String, useTrialCatalog As Boolean) As String
        Try
            If useTrialCatalog Then
                Return "Limited Trial Mode Activated"
            ElseIf Not String.IsNullOrWhiteSpace(catalogUrl) Then
                ' Only the length is checked, so any 20-character string, URL or not, is returned
                ' unchanged.
                If catalogUrl.Length = 20 Then
                    Return catalogUrl
                Else
                    Logger.Write(String.Format("Migrating {0} to a license key.", catalogUrl), Logger.Severity.Information)

                    ' A relative or malformed string makes the Uri constructor throw; the catch
                    ' logs it and the method falls through to String.Empty.
                    Dim _tempUri As New Uri(catalogUrl)

                    If _tempUri.Query.StartsWith("?id=", StringComparison.InvariantCultureIgnoreCase) Then
                        Return _tempUri.Query.Substring(4)
                    ElseIf (String.Compare(catalogUrl, "https://rallatix.com/trial-catalog-download", True) = 0) Then
                        Return "Limited Trial Mode Activated"
                    End If
                End If
            End If
        Catch ex As Exception
            Logger.WriteException("while migrating a catalog URL to a LicenseKey.", ex, Logger.Severity.Errors, "")
        End Try

        ' Reached on every path that did not return a key, including after a caught exception.
        Return String.Empty
    End Function
    ''' <summary>
    ''' Only supports an edge case where the usedefault option is false and there's no value in timestampserverurl
    ''' If the above conditions occur then the default timestamp server value has been placed in the timestampserverurl
    ''' element instead of the usedefault option.
    ''' </summary>
    Private Sub SetTimestampServer(ByRef xElement As XElement)
        Try
            ' A missing attribute leaves the matching property at whatever value it already had;
            ' only attributes that are present are parsed.
            If xElement.HasAttributes Then
                If xElement.Attribute("usedefault") IsNot Nothing Then
                    UseDefaultTimestampServer = Boolean.Parse(xElement.Attribute("usedefault").Value)
                End If
                If xElement.Attribute("EnforceTimestamping") IsNot Nothing Then
                    EnforceTimestamping = Boolean.Parse(xElement.Attribute("EnforceTimestamping").Value)
                End If
            End If

            ' When the default server is used, the element's text is ignored entirely and
            ' TimestampServerUrl is overwritten with DEFAULT_TIMESTAMP_URL.
            If UseDefaultTimestampServer Then
                TimestampServerUrl = DEFAULT_TIMESTAMP_URL
            Else
                TimestampServerUrl = xElement.Value.Trim()
            End If

            ' Runs only when a custom server was chosen but the element text is empty. The flag is
            ' raised around the SetBackTimestampServerUrl call, so if this method is reached again
            ' during that call, the branch is skipped instead of recursing.
            If Not UseDefaultTimestampServer AndAlso
               String.IsNullOrEmpty(TimestampServerUrl) AndAlso
               Not _loadingBackupSettings Then
                _loadingBackupSettings = True
                SetBackTimestampServerUrl()
                _loadingBackupSettings = False
            End If

        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetCatalogFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetMinimumSeverityFromXml(ByRef xElement As XElement)
        Try
            ' Enum.Parse is case-sensitive here and also accepts numeric strings, so "2" maps to
            ' whichever Severity member has value 2; an unknown name throws and the old
            ' MinimumSeverity stays.
            MinimumSeverity = DirectCast([Enum].Parse(GetType(Logger.Severity), xElement.Value), Logger.Severity)
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetMinimumSeverityFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetLogMaxSize(ByRef xElement As XElement)
        Try
            ' CInt on a string goes through a numeric conversion, so "10.5" becomes 10 by banker's
            ' rounding. Text that is not numeric, or too large for Integer, throws and leaves
            ' LogMaxSize unchanged.
            LogMaxSize = CInt(xElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while settings LogMaxSize: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetLogMaxCount(ByRef xElement As XElement)
        Try
            LogMaxCount = CInt(xElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while settings LogMaxCount: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the proxy mode from the "method" attribute and, for explicit proxies, the server and
    ''' credentials from child elements. The host is then stored without an http or https scheme
    ''' prefix.
    ''' </summary>
    Private Sub SetProxy(ByRef xElement As XElement)
        Try

            ' If the "method" attribute is absent this dereference throws, and the whole proxy
            ' element is skipped with only a log entry.
            Dim selectedMethod As String = xElement.Attribute("method").Value

            ' Set type
            If selectedMethod = ProxyMethods.NoProxy.ToString Then
                ProxyMethod = ProxyMethods.NoProxy
            ElseIf selectedMethod = ProxyMethods.ExpliciteProxyWithAuth.ToString Then
                ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth
                ' Set values
                For Each xNode As XElement In xElement.Elements
                    ' XElement.Name is an XName compared with a plain string, so only child
                    ' elements without a namespace match. If several Server elements exist, the
                    ' last one wins in this branch.
                    Select Case xNode.Name
                        Case "Server"
                            ' Assigning an XAttribute to a String uses its explicit conversion,
                            ' which yields Nothing when the attribute is missing rather than
                            ' throwing.
                            ProxyUrl = xNode.Attribute("name")
                            ProxyPort = xNode.Attribute("port")
                        Case "Authentication"
                            ProxyLogin = xNode.Attribute("login")
                            ' Unlike the login, the password uses .Value, so a missing password
                            ' attribute throws and stops the loop.
                            ProxyPassword = DecryptPassword(xNode.Attribute("password").Value)
                    End Select
                Next
            ElseIf selectedMethod = ProxyMethods.ExpliciteProxyWithoutAuth.ToString Then
                ProxyMethod = ProxyMethods.ExpliciteProxyWithoutAuth
                ' We might have saved a value for the system proxy port or name
                For Each xNode As XElement In xElement.Elements
                    If xNode.Name = "Server" Then
                        ProxyUrl = xNode.Attribute("name")
                        ProxyPort = xNode.Attribute("port")
                        ' Exit For keeps the first Server element here, whereas the authenticated
                        ' branch keeps the last.
                        Exit For
                    End If
                Next
            End If

            If ProxyUrl.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) Then
                ProxyUrl = ProxyUrl.Substring("http://".Length)
            ElseIf ProxyUrl.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase) Then
                ProxyUrl = ProxyUrl.Substring("https://".Length)
            End If

        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetProxyFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetSmtp(ByRef xElement As XElement)
        Try
            ' The "active" attribute is required; without it nothing else in the SMTP element is
            ' read.
            SendEmailReport = Boolean.Parse(xElement.Attribute("active").Value)
            For Each xNode As XElement In xElement.Elements
                Select Case xNode.Name
                    Case "Sender"
                        SmtpSender = xNode.Value
                    Case "Recipients"
                        SmtpRecipients = xNode.Value
                    Case "CCRecipients"
                        SmtpCCRecipients = xNode.Value
                    Case "Server"
                        If xNode.Attribute("authMethod") IsNot Nothing Then
                            ' The explicit authMethod attribute is read first, and the older
                            ' "auth" attribute below overrides it when both are present. "True"
                            ' maps to UserCredentials and any other text maps to System.
                            SmtpAuthMethod = [Enum].Parse(GetType(SmtpAuthenticationMethod), xNode.Attribute("authMethod").Value)
                        End If

                        If xNode.Attribute("auth") IsNot Nothing Then
                            If xNode.Attribute("auth").Value = "True" Then
                                SmtpAuthMethod = SmtpAuthenticationMethod.UserCredentials
                            Else
                                SmtpAuthMethod = SmtpAuthenticationMethod.System
                            End If
                        End If

                        ' These attributes are required. A missing one throws, so properties
                        ' assigned earlier in the loop keep their new values, and elements after
                        ' Server are not read.
                        SmtpLogin = xNode.Attribute("login").Value
                        SmtpPassword = DecryptPassword(xNode.Attribute("password").Value)
                        SmtpPort = Integer.Parse(xNode.Attribute("port").Value)
                        SmtpUseTLS = Boolean.Parse(xNode.Attribute("tls").Value)
                        SmtpServer = xNode.Value
                    Case "NoEmailForManualSync"
                        NoEmailForManualSync = Boolean.Parse(xNode.Value)
                    Case "AdditionalEmailBodyText"
                        AdditionalEmailBodyText = xNode.Value
                    Case "EmailSubject"
                        EmailSubject = xNode.Value
                End Select
            Next

            ' Falls back to System authentication only when both login and password are blank; a
            ' login without a password keeps UserCredentials.
            If SmtpAuthMethod = SmtpAuthenticationMethod.UserCredentials AndAlso
               String.IsNullOrWhiteSpace(SmtpLogin) AndAlso
               String.IsNullOrWhiteSpace(SmtpPassword) Then
                SmtpAuthMethod = SmtpAuthenticationMethod.System
            End If

        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetSmtpFromXml & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetCompanyLogoImagePath(xElement As XElement)
        Try
            CompanyLogoImagePath = xElement.Value
        Catch ex As Exception
            Logger.Write($"An error occurred while settings CompanyLogoImagePath: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetOrganizationName(xElement As XElement)
        Try
            ' The organization name is trimmed, while the logo path above is stored exactly as
            ' written.
            OrganizationName = xElement.Value.Trim()
        Catch ex As Exception
            Logger.Write($"An error occurred while settings OrganizationName: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds NotificationWebhooks as Microsoft Teams hooks. Both "enable" and "detailed"
    ''' attributes are required before the list is touched. With child elements, each child with
    ''' text and a label becomes a hook with category All. Without children, the element's own text
    ''' becomes one "Default Notifications" hook, used as written without decryption.
    ''' </summary>
    Private Sub SetMSTeams(ByRef xElement As XElement)
        Try
            WebhookNotifications = Boolean.Parse(xElement.Attribute("enable").Value)
            Dim useDetailedNotifications = Boolean.Parse(xElement.Attribute("detailed").Value)
            ' The list is emptied before parsing, so if an exception occurs partway through, only
            ' the hooks added before it remain.
            NotificationWebhooks.Clear()
            If xElement.HasElements Then
                For Each nodeElement As XElement In xElement.Elements()
                    Dim hook = GetDecryptedWebHook(nodeElement.Value)
                    If Not String.IsNullOrWhiteSpace(nodeElement.Value) Then
                        If nodeElement.Attribute("label") IsNot Nothing Then
                            Dim webhook As New NotificationWebhook(nodeElement.Attribute("label").Value, hook, NotificationCategory.All, MessagingSystem.MSTeams) With {
                            .PerProductNotifications = useDetailedNotifications
                        }
                            NotificationWebhooks.Add(webhook)
                        End If
                    End If
                Next
            Else
                Dim hook As New NotificationWebhook("Default Notifications",
                                                    xElement.Value,
                                                    NotificationCategory.All,
                                                    MessagingSystem.MSTeams) With {
                    .PerProductNotifications = useDetailedNotifications
                }
                NotificationWebhooks.Add(hook)
            End If
        Catch ex As Exception
            Logger.Write("An error occurred while reading MSTeams node: " + ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds NotificationWebhooks from the notifications element. A root "target" attribute sets
    ''' the messaging system for every hook. Without it, each hook may name its own target along
    ''' with a notify level, per-category flags, tenant filters and product filters. Hooks with no
    ''' notifyLevel get category All.
    ''' </summary>
    Private Sub SetNotifications(xElement As XElement)
        Try
            Dim messageTarget As MessagingSystem
            Dim useDetailedNotifications As Boolean
            WebhookNotifications = Boolean.Parse(xElement.Attribute("enable").Value)
            Dim targetAttr As XAttribute = xElement.Attribute("target")
            ' When there is no root target, messageTarget keeps the default value of
            ' MessagingSystem, which is what the notifyLevel branch below passes for hooks that
            ' have no target of their own.
            If Not IsNothing(targetAttr) Then messageTarget = [Enum].Parse(GetType(MessagingSystem), CStr(xElement.Attribute("target")))

            Dim detailedAttr As XAttribute = xElement.Attribute("detailed")
            If Not IsNothing(detailedAttr) Then
                useDetailedNotifications = Boolean.Parse(xElement.Attribute("detailed").Value)
            End If
            NotificationWebhooks.Clear()
            If xElement.HasElements Then
                For Each nodeElement As XElement In xElement.Elements()
                    Dim hook As String = String.Empty
                    ' For an element with children, Value is the concatenated text of all
                    ' descendants, so this check passes whenever any nested node has text.
                    If Not String.IsNullOrWhiteSpace(nodeElement.Value) Then
                        If nodeElement.Attribute("label") IsNot Nothing Then
                            ' Two layouts are accepted: the webhook as the element's own text, or
                            ' in a URI child element when the element has children. With children
                            ' but no URI child, hook stays empty.
                            If Not nodeElement.HasElements Then
                                hook = GetDecryptedWebHook(nodeElement.Value)
                            Else
                                Dim xURI As XElement = nodeElement.Element("URI")
                                If Not IsNothing(xURI) Then
                                    hook = GetDecryptedWebHook(xURI.Value)
                                End If
                            End If

                            If nodeElement.Attribute("notifyLevel") IsNot Nothing Then
                                ' Full per-hook settings are read only when the root has no target
                                ' and the hook names one. Otherwise the simpler constructor below
                                ' is used with the root-level target.
                                If IsNothing(targetAttr) AndAlso nodeElement.Attribute("target") IsNot Nothing Then
                                    Dim webhook As New NotificationWebhook(label:=nodeElement.Attribute("label").Value,
                                                                           webHook:=hook,
                                                                           notifyLevel:=[Enum].Parse(GetType(NotificationCategory), nodeElement.Attribute("notifyLevel").Value),
                                                                           messagingSystem:=[Enum].Parse(GetType(MessagingSystem), nodeElement.Attribute("target").Value))

                                    ' PerProductNotifications is set from the root "detailed"
                                    ' attribute first, so a per-hook PerProductNotifications
                                    ' attribute read below overrides it.
                                    If Not IsNothing(detailedAttr) Then
                                        webhook.PerProductNotifications = useDetailedNotifications
                                    End If

                                    ' READ NOTIFICATION SETTINGS
                                    If nodeElement.Attribute("IncludeAlertNotifications") IsNot Nothing Then
                                        webhook.IncludeAlertNotifications = Boolean.Parse(nodeElement.Attribute("IncludeAlertNotifications").Value)
                                    End If
                                    If nodeElement.Attribute("IncludeUpdateNotifications") IsNot Nothing Then
                                        webhook.IncludeUpdateNotifications = Boolean.Parse(nodeElement.Attribute("IncludeUpdateNotifications").Value)
                                    End If
                                    If nodeElement.Attribute("IncludeConfigMgrNotifications") IsNot Nothing Then
                                        webhook.IncludeConfigMgrNotifications = Boolean.Parse(nodeElement.Attribute("IncludeConfigMgrNotifications").Value)
                                    End If
                                    If nodeElement.Attribute("IncludeIntuneAppNotifications") IsNot Nothing Then
                                        webhook.IncludeIntuneAppNotifications = Boolean.Parse(nodeElement.Attribute("IncludeIntuneAppNotifications").Value)
                                    End If
                                    If nodeElement.Attribute("IncludeIntuneUpdateNotifications") IsNot Nothing Then
                                        webhook.IncludeIntuneUpdateNotifications = Boolean.Parse(nodeElement.Attribute("IncludeIntuneUpdateNotifications").Value)
                                    End If
                                    If nodeElement.Attribute("PerProductNotifications") IsNot Nothing Then
                                        webhook.PerProductNotifications = Boolean.Parse(nodeElement.Attribute("PerProductNotifications").Value)
                                    End If

                                    ' READ TENANTS AND PRODUCT UPDATES FOR NOTIFICATIONS
                                    If nodeElement.HasElements Then
                                        For Each subNode As XElement In nodeElement.Elements
                                            If subNode.HasElements Then
                                                ' LocalName is used here, so these child names match
                                                ' regardless of namespace. Children with no elements
                                                ' of their own are skipped.
                                                Select Case subNode.Name.LocalName
                                                    Case "Tenants"
                                                        ' Tenant ids are kept only when they match a loaded
                                                        ' tenant, compared case-insensitively as strings. If
                                                        ' IntuneTenants is still empty, every tenant filter
                                                        ' from the XML is dropped.
                                                        If IntuneTenants.Any Then
                                                            For Each tenantId In subNode.Elements
                                                                Dim t = IntuneTenants.FirstOrDefault(Function(tenant) String.Equals(tenant.Id.ToString(), tenantId.Value, StringComparison.OrdinalIgnoreCase))
                                                                If t IsNot Nothing Then webhook.Tenants.Add(t)
                                                            Next
                                                        End If
                                                    Case "WsusProducts"
                                                        For Each product In subNode.Elements
                                                            ' Blank product entries are skipped; duplicates are
                                                            ' added as they appear.
                                                            If Not String.IsNullOrWhiteSpace(product.Value) Then
                                                                webhook.WsusProducts.Add(product.Value)
                                                            End If
                                                        Next
                                                    Case "ConfigMgrProducts"
                                                        For Each product In subNode.Elements
                                                            If Not String.IsNullOrWhiteSpace(product.Value) Then
                                                                webhook.ConfigMgrProducts.Add(product.Value)
                                                            End If
                                                        Next
                                                    Case "IntuneAppProducts"
                                                        For Each product In subNode.Elements
                                                            If Not String.IsNullOrWhiteSpace(product.Value) Then
                                                                webhook.IntuneAppProducts.Add(product.Value)
                                                            End If
                                                        Next
                                                    Case "IntuneUpdateProducts"
                                                        For Each product In subNode.Elements
                                                            If Not String.IsNullOrWhiteSpace(product.Value) Then
                                                                webhook.IntuneUpdateProducts.Add(product.Value)
                                                            End If
                                                        Next
                                                End Select
                                            End If
                                        Next
                                    End If

                                    NotificationWebhooks.Add(webhook)
                                Else
                                    Dim webhook As New NotificationWebhook(nodeElement.Attribute("label").Value,
                                                                           hook,
                                                                           [Enum].Parse(GetType(NotificationCategory), nodeElement.Attribute("notifyLevel").Value),
                                                                           messageTarget
                                                                          ) With {
                                                                              .PerProductNotifications = useDetailedNotifications
                                                                          }
                                    NotificationWebhooks.Add(webhook)
                                End If
                            Else
                                ' Hooks without a notifyLevel default to Microsoft Teams unless a
                                ' root target was given.
                                Dim finalTarget = If(IsNothing(targetAttr), MessagingSystem.MSTeams, messageTarget)
                                Dim webhook As New NotificationWebhook(nodeElement.Attribute("label").Value,
                                                                                              hook,
                                                                                              NotificationCategory.All,
                                                                                              finalTarget
                                                                                             )
                                If Not IsNothing(detailedAttr) Then webhook.PerProductNotifications = useDetailedNotifications
                                NotificationWebhooks.Add(webhook)
                            End If

                        End If
                    End If
                Next
            ElseIf Not xElement.IsEmpty Then
                NotificationWebhooks.Add(New NotificationWebhook("Default Notifications",
                                                            xElement.Value,
                                                            NotificationCategory.All
                                                           ))
            End If
            Dim parseString = CStr(messageTarget)
            If Not String.IsNullOrWhiteSpace(parseString) Then
                If messageTarget = MessagingSystem.MSTeams AndAlso NotificationWebhooks.Count > 0 AndAlso NotificationWebhooks(0).WebHook.ToLower.Contains("slack.com") Then
                    messageTarget = MessagingSystem.Slack
                End If
            End If
        Catch ex As Exception
            Logger.WriteException("while reading Notifications node: ", ex, Logger.Severity.Errors, "")
        End Try
    End Sub
    Private Function GetDecryptedWebHook(value As String) As String
        If Not String.IsNullOrWhiteSpace(value) AndAlso (value.Contains(":") OrElse value.Contains(".")) Then
            Return value
        End If
        Dim hook = DecryptPassword(value)
        If String.IsNullOrEmpty(hook) Then hook = value
        Return hook
    End Function
    Private Sub SetWsusStandaloneOptions(currentElement As XElement)
        Try
            ' The element text is the on/off switch, and the attributes are read only when it is
            ' True. When it is False, any previously loaded SQL login settings stay as they were.
            ShowUpdates = Boolean.Parse(currentElement.Value)
            If ShowUpdates AndAlso currentElement.HasAttributes Then
                If currentElement.Attribute("usesystemaccount") IsNot Nothing Then
                    ' CBool on a string accepts "True"/"False" and numeric text, so "1" gives True
                    ' and "0" gives False; other text throws.
                    UseSystemAccount = CBool(currentElement.Attribute("usesystemaccount").Value)
                End If

                If currentElement.Attribute("login") IsNot Nothing Then
                    SqlLogin = currentElement.Attribute("login").Value
                End If

                If currentElement.Attribute("password") IsNot Nothing Then
                    ' The password attribute is stored encrypted and decrypted on load. A missing
                    ' login or password attribute leaves the old value in place.
                    SqlPassword = DecryptPassword(currentElement.Attribute("password").Value)
                End If
            End If
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetShowUpdates & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetConfigMgrSUPSyncOption(currentElement As XElement)
        Try
            LaunchConfigManagerSupSync = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetCfgMngSync & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
    Private Sub SetLocalContentRepository(currentElement As XElement)
        Try
            ' Stored exactly as written, with no trimming or path validation.
            LocalContentRepository = currentElement.Value
        Catch ex As Exception
            Logger.Write(My.Resources.Err_SetLocalContentRepository & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub

#End Region

End Class
