' Private helpers that read single XML elements of an application-options document into
' CoreSettings properties. Most of them parse an element's text as a Boolean or Integer inside
' their own Try, so a bad element is logged, leaves only that property unchanged, and does not
' stop other settings from loading. SetDefaultOptions routes each child element by its "target"
' attribute to ReadDefaultOptions. ReadDefaultOptions builds a dictionary keyed by vendor name,
' taking the "AllVendors" entry first and then each vendor not marked inherited.
Imports System.Linq
Imports PelbeFen
Imports PelbeFen.Enums
Imports TordeNia
Imports TordeNia.Intune
Imports VellaRix
Imports TallaLin
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "Constants"
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The rule is enabled before any value is matched. For CatalogTypes, Products and Locales,
    ''' First throws when a listed value has no matching entry, and this method does not catch that
    ''' exception. Other filter types only get Enabled set.
    ''' </summary>
    Private Sub SetIntuneADRFilterRule(ByRef rule As IntuneDynamicAssignmentFilter, ruleList As List(Of String))
        rule.Enabled = True

        Select Case rule.FilterType
            Case IntuneADRFilterType.CatalogTypes
                For Each value As String In ruleList
                    rule.Values.First(Function(v) v.Value = value).Enabled = True
                    ' This runs inside the loop, so "Global" is switched off only when the list
                    ' has at least one value. With an empty list, "Global" keeps its current
                    ' state.
                    rule.Values.First(Function(v) v.Value = "Global").Enabled = False
                Next
            Case IntuneADRFilterType.Products
                For Each value As String In ruleList
                    rule.Values.First(Function(v) v.Value = value).Enabled = True
                Next
            Case IntuneADRFilterType.ExcludedProducts
                For Each value As String In ruleList
                    Dim excludedProduct = New IntuneADRFilterValue With {
                        .Enabled = True,
                        .Value = value
                    }
                    ' Excluded products are appended as new entries, not matched against existing
                    ' ones, so a value listed twice produces two entries.
                    Call rule.Values.Add(excludedProduct)
                Next
            Case IntuneADRFilterType.Locales
                For Each value As String In ruleList
                    rule.Values.First(Function(v) v.Value = value).Enabled = True
                Next
        End Select
    End Sub

    Private Sub SetAllowAppTaskSequence(ByRef currentElement As XElement)
        Try
            ' Boolean.Parse accepts "true" or "false" in any case, with surrounding whitespace.
            ' Any other text throws FormatException, which is logged, and the property keeps its
            ' earlier value.
            AllowAppTaskSequence = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting AllowAppTaskSequence: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetMoveApplications(ByRef currentElement As XElement)
        Try
            ' If the attribute is absent, reading .Value throws. The catch logs it, and both
            ' MoveApplications and ConsoleFolderPath stay unchanged.
            Dim consoleFolderPathString As String = currentElement.Attribute("ConsoleFolderPath").Value
            MoveApplications = Not String.IsNullOrWhiteSpace(consoleFolderPathString)
            ' For example, ConsoleFolderPath=" " gives MoveApplications False, and the path falls
            ' back to CONFIGMGR_APP_FOLDER_NAME.
            ConsoleFolderPath = If(MoveApplications, consoleFolderPathString, CONFIGMGR_APP_FOLDER_NAME)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting MoveApplications: {ex.Message}", Logger.Severity.Errors)
        End Try

    End Sub

    Private Sub SetAllowDPFromSiteDefaultBoundary(ByRef currentElement As XElement)
        Try
            AllowDPFromSiteDefaultBoundary = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting AllowDPFromSiteDefaultBoundary: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetRemoveAdminCategoriesFromRetainedApps(ByRef currentElement As XElement)
        Try
            RemoveAdminCategoriesFromRetainedApps = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting RemoveAdminCategoriesFromRetainedApps: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetRemoveAppVersion(ByRef currentElement As XElement)
        Try
            RemoveAppVersion = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting RemoveAppVersion: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetDefaultOptions(ByRef currentElement As XElement)
        Try
            For Each element As XElement In currentElement.Elements()
                ' A child without a "target" attribute throws into the outer catch, which abandons
                ' all remaining children. Targets not listed below are skipped silently.
                Dim target As String = element.Attribute("target").Value

                Select Case target
                    Case "WSUS"
                        ReadDefaultOptions(element, DefaultRightClickOptionsForWsus)
                    Case "SCCM"
                        ReadDefaultOptions(element, DefaultRightClickOptionsForSccm)
                    Case "CustomSCCM"
                        ReadDefaultOptions(element, DefaultRightClickOptionsForCustomSccm)
                    Case "Intune"
                        ' Intune defaults go only to the first tenant. If IntuneTenants is empty,
                        ' the exception ends the whole loop.
                        Dim tenant = IntuneTenants(0)

                        ReadDefaultOptions(element, tenant.DefaultRightClickOptionsForIntuneApps)

                End Select
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while setting DefaultOptions: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetRepublishedUpdatesAppendDatetime(currentElement As XElement)
        Try
            RepublishedUpdatesAppendDatetime = Boolean.Parse(currentElement.Value)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting RepublishedUpdatesAppendDatetime: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub SetAutomaticCleanup(currentElement As XElement)
        Try
            EnableAutomaticCleanup = Boolean.Parse(currentElement.Value)

            If Not EnableAutomaticCleanup Then
                DeleteOnlyVELVERENUpdates = False
            Else
                ' If VelverenOnly is missing or invalid, EnableAutomaticCleanup is already set,
                ' but deleteUnneededUpdateFiles below is not read.
                DeleteOnlyVELVERENUpdates = Boolean.Parse(currentElement.Attribute("VelverenOnly").Value)
            End If

            ' This attribute is optional. When it is absent, DeleteUnneededUpdateFiles keeps its
            ' earlier value, even if cleanup was just disabled.
            If Not (currentElement.Attribute("deleteUnneededUpdateFiles") Is Nothing) Then
                DeleteUnneededUpdateFiles = Boolean.Parse(currentElement.Attribute("deleteUnneededUpdateFiles").Value)
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while setting EnableAutomaticCleanup: {ex.Message}", Logger.Severity.Errors)
        End Try

    End Sub

    Private Sub SetScriptrunnerLogRetentionDays(currentElement As XElement)
        Try
            ' CType uses Visual Basic string conversion, so "30" gives 30. Non-numeric text throws
            ' and is logged.
            ScriptrunnerLogRetentionDays = CType(currentElement.Value, Integer)
        Catch ex As Exception
            Logger.Write($"An error occurred while setting ScriptrunnerLogRetentionDays: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub


    ''' <summary>
    ''' The dictionary is cleared first, so it loses its old entries even when reading then fails,
    ''' for example when no AllVendors node exists. A first pass finds AllVendors, and a second pass
    ''' adds the other vendors.
    ''' </summary>
    Private Sub ReadDefaultOptions(ByRef currentElement As XElement, ByRef defaultOptions As Dictionary(Of String, RightClickOptions))
        Try
            defaultOptions.Clear()

            Dim options As RightClickOptions = Nothing

            ' first added all vendor options for target
            For Each element As XElement In currentElement.Elements()
                Try
                    Dim vendorName As String = element.Attribute("name").Value

                    ' The comparison ignores case, so "allvendors" also matches, and the entry is
                    ' still stored under the key "AllVendors".
                    If String.Compare(vendorName, "AllVendors", True) = 0 Then
                        options = ReadVendorOptions(element)
                        defaultOptions.Add("AllVendors", options)
                        ' Only the first AllVendors element is used. Any later one is skipped in
                        ' the second pass.
                        Exit For
                    End If

                Catch ex As Exception
                    ' Because this Try sits inside the loop, an element without a "name" attribute
                    ' is logged and the search moves on to the next element.
                    Logger.Write($"An error occurred while setting Default Options for the AllVendors node: {ex.Message}", Logger.Severity.Errors)
                End Try
            Next

            If options Is Nothing Then
                Logger.Write("Can't find default options for AllVendors node.", Logger.Severity.Errors)
                Return
            End If

            For Each element As XElement In currentElement.Elements()
                Try
                    Dim vendorName As String = element.Attribute("name").Value
                    ' we handled this above
                    If String.Compare(vendorName, "AllVendors", True) = 0 Then Continue For

                    ' If the "inherited" attribute is missing, or its text is not a Boolean, this
                    ' throws, and only this vendor is skipped. Vendors marked inherited get no
                    ' entry of their own.
                    Dim inherited As Boolean = Convert.ToBoolean(element.Attribute("inherited").Value)

                    If inherited Then Continue For

                    ' Dictionary.Add throws on a duplicate vendor name. The inner catch logs it,
                    ' so the first element with that name wins.
                    defaultOptions.Add(vendorName, ReadVendorOptions(element))
                Catch ex As Exception
                    Logger.Write($"An error occurred while setting Default Options for a vendor: {ex.Message}", Logger.Severity.Errors)
                End Try
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while setting Default Options for a target: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

#End Region


End Class
