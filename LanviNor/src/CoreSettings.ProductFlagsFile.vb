Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports TordeNia.Interfaces

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region " Fields & Properties "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Builds a file-name wildcard that matches settings backup CABs stamped with the current
    ''' culture's date and time. For en-US, "M/d/yyyy h:mm:ss tt" becomes "Settings*?_*?_????
    ''' *?_??_?? **.cab".
    ''' </summary>
    Public Shared Function GetBadBackupCabPattern() As String
        Try
            Dim formatString = GetCultureDateTimeFormat(CultureInfo.CurrentCulture)
            For Each invalidChar In Path.GetInvalidFileNameChars()
                ' Characters such as "/" and ":" can't appear in file names, so they become "_"
                ' before the letters are mapped. The fallback pattern assumes the same separators.
                formatString = formatString.Replace(invalidChar, "_")
            Next

            ' Remove the quotes around literal text in the format
            formatString = formatString.Replace("'", String.Empty)

            ' For the date/time format parsing, we turn time formats into * wildcards since we might have seconds/miliseconds/AM/PM
            ' We then turn all other format specifiers into plain ? because there's a bit of interpretation required there, 
            ' since not every culture outputs the same amount of "digits" for each segment

            ' Time Formats to match anything
            formatString = formatString.Replace("t", "*")
            ' Each replacement only brings in "*", "?" or "_", and no later step looks for those.
            ' That way no step rewrites what an earlier one produced.
            formatString = formatString.Replace("g", "*")

            ' Other Formats to "?"
            formatString = formatString.Replace("y", "?")
            ' Doubled specifiers have to be replaced before single ones. Replacing "dd" first
            ' gives "??", while replacing "d" first would turn "dd" into "*?*?". A lone "d"
            ' becomes "*?", which is one or more characters, so both "5" and "15" match.
            formatString = formatString.Replace("dd", "??")
            formatString = formatString.Replace("d", "*?")

            ' String.Replace is ordinal and case-sensitive, so "h"/"H" for hours and "m"/"M" for
            ' minutes and months are handled as separate pairs.
            formatString = formatString.Replace("hh", "??")
            formatString = formatString.Replace("h", "*?")
            formatString = formatString.Replace("HH", "??")
            formatString = formatString.Replace("H", "*?")
            formatString = formatString.Replace("mm", "??")
            formatString = formatString.Replace("m", "*?")
            formatString = formatString.Replace("MM", "??")
            formatString = formatString.Replace("M", "*?")
            formatString = formatString.Replace("ss", "??")
            formatString = formatString.Replace("s", "*?")

            Return "Settings" & formatString & ".cab"
        Catch ex As Exception
            Logger.WriteException("while parsing datetime format for backup CAB migration - falling back to default format", ex, Logger.Severity.Warning, "")
            ' Any exception falls back to this fixed pattern, which is close to the en-US result
            ' with the trailing AM/PM part folded into one "*".
            Return "Settings*?_*?_???? *?_??_??*.cab"
        End Try
    End Function

    ''' <summary>
    ''' Occitan and Low German get a fixed pattern. Every other culture joins its short date and
    ''' long time patterns with one space, e.g. "M/d/yyyy" and "h:mm:ss tt". Quoted parts are
    ''' literals, and the caller strips their quotes.
    ''' </summary>
    Private Shared Function GetCultureDateTimeFormat(culture As CultureInfo) As String
        Select Case culture.Name
            ' Occitan uses the French style date format
            Case "oc", "oc-FR"
                Return "d/MM/yyyy H'h'mm'h'ss"

            ' Low German (nds) for Northern Germany and the Netherlands
            Case "nds", "nds-DE", "nds-NL"
                Return "d.MM.yyyy 'Klock' H.mm.ss"

            ' For everything else we'll just use the one from .NET
            Case Else
                Return String.Format("{0} {1}", culture.DateTimeFormat.ShortDatePattern, culture.DateTimeFormat.LongTimePattern)
        End Select
    End Function

    ''' <summary>
    ''' This method advances the XmlReader to the next matching element with the requested name and attributes query.
    ''' </summary>
    ''' <param name="reader">The XmlReader doing the heavy lifting with reading the XML document.</param>
    ''' <param name="elementName">Name of the element we want to move to.</param>
    ''' <param name="attributeName">Name of the element's attribute.</param>
    ''' <param name="attributeValue">Requested value of the element's attribute.</param>
    ''' <returns>True if a matching element is found and the XmlReader could move to it, false if not.</returns>
    Private Shared Function MoveToElement(ByVal reader As XmlReader, ByVal elementName As String, ByVal attributeName As String, ByVal attributeValue As String) As Boolean
        ' Reads before testing, so the node the reader already stands on is never matched, unlike
        ' the name-only overload. On no match the reader has consumed the rest of the document.
        While reader.Read()
            If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = elementName AndAlso reader.GetAttribute(attributeName) = attributeValue Then
                Return True
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' This method advances the XmlReader to the next matching element with the requested element name.
    ''' </summary>
    ''' <param name="reader">The XmlReader doing the heavy lifting with reading the XML document.</param>
    ''' <param name="elementName">Name of the element we want to move to.</param>
    ''' <returns>True if a matching element is found and the XmlReader could move to it, false if not.</returns>
    Private Shared Function MoveToElement(ByVal reader As XmlReader, ByVal elementName As String) As Boolean
        ' Check if we're standing on an element with the requested name
        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = elementName Then
            ' Checking the current node first lets a caller already standing on the container use
            ' it without skipping it.
            Return True
        End If

        ' Try to move to the next element with the requested name
        While reader.Read()
            ' The search runs forward through the rest of the document and is not limited to
            ' descendants of the current element.
            If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = elementName Then
                Return True
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Find the SearchPattern node containing the ProductFlags for a given productId.
    ''' </summary>
    ''' <typeparam name="ProductFlag">Type of the ProductFlag</typeparam>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="flag">Object implementing the IProductFlag interface, holding the productId.</param>
    ''' <returns>SearchPattern XmlNode containing the ProductFlags for the matching productId.</returns>
    Private Shared Function FindSearchPatternNodeByProductId(Of ProductFlag As IProductFlag)(ByVal doc As XmlDocument, ByVal flag As ProductFlag) As XmlNode
        Dim parent As String = GetSearchPatternParentPath(flag)

        If String.IsNullOrEmpty(parent) Then
            Return Nothing
        Else
            ' Only the first SearchPattern with this productId is returned. A missing ObjectId
            ' interpolates as an empty string, so the predicate becomes productId=''.
            Dim xPath As String = $"{parent}/SearchPattern[@productId='{flag.ObjectId}']"
            Return doc.SelectSingleNode(xPath)
        End If
    End Function

    ''' <summary>
    ''' Find all SearchPattern nodes matching a provided vendorId.
    ''' </summary>
    ''' <typeparam name="ProductFlag">Type of the ProductFlag</typeparam>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="flag">Object implementing the IProductFlag interface.</param>
    ''' <returns>XmlNodeList containing ProductFlags for any associated products.</returns>
    Private Shared Function FindSearchPatternNodesByVendorId(Of ProductFlag As IProductFlag)(ByVal doc As XmlDocument, ByVal flag As ProductFlag) As XmlNodeList
        Dim parent As String = GetSearchPatternParentPath(flag)

        If String.IsNullOrEmpty(parent) Then
            Return Nothing
        Else
            ' A missing or empty vendor Id selects every SearchPattern under the parent. A reset
            ' or update without an ObjectId therefore touches every product in that container, or
            ' in that tenant's container.
            If Not flag.ObjectId.HasValue OrElse flag.ObjectId.Value = Guid.Empty Then
                ' If no vendorId is provided, select all SearchPattern nodes under our parent node
                Return doc.SelectNodes($"{parent}/SearchPattern")
            Else
                ' Select all SearchPattern nodes matching our vendorId under our parent node
                Return doc.SelectNodes($"{parent}/SearchPattern[@vendorId='{flag.ObjectId}']")
            End If
        End If
    End Function

    ''' <summary>
    ''' These container names must match the ones used by the Get*ProductFlags readers and
    ''' GetProductsElementInfo. Otherwise writes land where reads never look.
    ''' </summary>
    Private Shared Function GetSearchPatternParentPath(Of ProductFlag As IProductFlag)(flag As ProductFlag) As String
        Dim xPath As String
        Select Case flag.ProductType
            Case Enums.ProductType.WsusUpdate
                ' The leading // searches the whole document, so every container with this name
                ' anywhere is a candidate. For the Intune paths the tenant predicate narrows the
                ' search to one tenant.
                xPath = $"//{If(flag.PackageSource = Enums.PackageSource.VELVEREN, "SearchPatterns", "CustomSearchPatterns")}"
            Case Enums.ProductType.ConfigMgrApp
                xPath = $"//{If(flag.PackageSource = Enums.PackageSource.VELVEREN, "Packages", "CustomPackages")}"
            Case Enums.ProductType.IntuneApp
                ' The tenant Id is compared as exact text. The Id attribute must be stored in the
                ' lowercase hyphenated form Guid.ToString() produces.
                xPath = $"//Tenant[@Id='{flag.TenantId}']/{If(flag.PackageSource = Enums.PackageSource.VELVEREN, CONFIGMGR_APP_FOLDER_NAME, "CustomApplications")}"
            Case Enums.ProductType.IntuneUpdate
                xPath = $"//Tenant[@Id='{flag.TenantId}']/{If(flag.PackageSource = Enums.PackageSource.VELVEREN, "Updates", "CustomUpdates")}"
            Case Else
                ' An unknown product type yields an empty path. Both finders then return Nothing,
                ' and no update or reset is written.
                xPath = String.Empty
        End Select
        Return xPath
    End Function

    ''' <summary>
    ''' Safely creates or updates a flag element in the given node.
    ''' </summary>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="parentNode">XmlNode object where we want to append our element node.</param>
    ''' <param name="elementName">Name of the element to create/update.</param>
    ''' <param name="value">Value to assign to the element.</param>
    Private Shared Sub UpdateFlagElement(ByVal doc As XmlDocument, ByVal parentNode As XmlNode, ByVal elementName As String, ByVal value As String)
        ' The name is used as a relative XPath, so only the first child with that name is updated.
        ' A new element is appended after any existing children.
        Dim element As XmlElement = parentNode.SelectSingleNode(elementName)
        If element IsNot Nothing Then
            ' Update existing element
            element.InnerText = value
        Else
            ' Create new element if it doesn't exist
            element = doc.CreateElement(elementName)
            element.InnerText = value
            parentNode.AppendChild(element)
        End If
    End Sub

    ''' <summary>
    ''' Update the flag elements for the given ProductFlag instance.
    ''' </summary>
    ''' <typeparam name="ProductFlag">Type of the ProductFlag</typeparam>
    ''' <param name="flag">ProductFlag instance holding the flag values to write.</param>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="searchPatternNode">XmlNode object representing the parent we're going to update.</param>
    Private Shared Sub UpdateFlagElements(Of ProductFlag As IProductFlag)(ByVal flag As ProductFlag, ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode)
        ' Select Case True takes the first TypeOf that matches, so one flag instance updates
        ' exactly one kind of element.
        Select Case True
            Case TypeOf flag Is PauseFlag
                Dim pauseInfo As PauseFlag = TryCast(flag, PauseFlag)
                If pauseInfo IsNot Nothing Then
                    ' A cleared flag removes its element instead of writing "false". An absent
                    ' element is how "not set" is stored.
                    If Not pauseInfo.IsPaused Then
                        RemovePauseFlag(doc, searchPatternNode)
                        Exit Sub
                    End If

                    ' Pause is stored as the pause time converted by SearchPattern.DateToUnix, not
                    ' as a boolean.
                    UpdateFlagElement(doc, searchPatternNode, "IsPaused", SearchPattern.DateToUnix(pauseInfo.PauseTimestamp))
                End If

            Case TypeOf flag Is RepublishFlag
                Dim republishInfo As RepublishFlag = TryCast(flag, RepublishFlag)
                If republishInfo IsNot Nothing Then
                    If Not republishInfo.RepublishProduct Then
                        RemoveRepublishFlag(doc, searchPatternNode)
                        Exit Sub
                    End If

                    ' Boolean.ToString gives "True", and lowering it yields "true", the XML Schema
                    ' boolean form.
                    UpdateFlagElement(doc, searchPatternNode, "RepublishRequested", republishInfo.RepublishProduct.ToString().ToLower())

                    ' Special handling for specific product types
                    Dim requestNode As XmlNode = searchPatternNode.SelectSingleNode("RepublishRequested")
                    ' The element was written just above, so this lookup finds it, and the extra
                    ' attribute goes on that same element.
                    If requestNode IsNot Nothing Then
                        ' Supersedes is written only for Wsus and RecreateAssignments only for the
                        ' Intune types. ConfigMgr gets neither attribute.
                        Select Case flag.ProductType
                            Case Enums.ProductType.WsusUpdate
                                UpdateFlagAttribute(doc, requestNode, "Supersedes", republishInfo.SupersedesOriginalUpdate.ToString().ToLower())
                            Case Enums.ProductType.IntuneApp, Enums.ProductType.IntuneUpdate
                                UpdateFlagAttribute(doc, requestNode, "RecreateAssignments", republishInfo.RecreateAssignments.ToString().ToLower())
                        End Select
                    End If
                End If

            Case TypeOf flag Is PublishNowFlag
                Dim publishNowInfo As PublishNowFlag = TryCast(flag, PublishNowFlag)
                If publishNowInfo IsNot Nothing Then
                    If Not publishNowInfo.PublishNow Then
                        RemovePublishNowFlag(doc, searchPatternNode)
                        Exit Sub
                    End If

                    UpdateFlagElement(doc, searchPatternNode, "PublishNow", publishNowInfo.PublishNow.ToString().ToLower())
                End If

            Case TypeOf flag Is RecreateDetectionFlag
                ' For Wsus this flag is ignored: nothing is written or removed, and no error is
                ' raised.
                Dim recreateDetectionInfo As RecreateDetectionFlag = TryCast(flag, RecreateDetectionFlag)
                ' Recreate detection is not supported for WSUS products
                If flag.ProductType <> Enums.ProductType.WsusUpdate AndAlso recreateDetectionInfo IsNot Nothing Then
                    If Not recreateDetectionInfo.RecreateDetection Then
                        RemoveRecreateDetectionFlag(doc, searchPatternNode)
                        Exit Sub
                    End If

                    UpdateFlagElement(doc, searchPatternNode, "RecreateDetectionScriptRequested", recreateDetectionInfo.RecreateDetection.ToString().ToLower())
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Safely creates or updates an attribute of the given node.
    ''' </summary>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="node">XmlNode object for which we want to update the attribute.</param>
    ''' <param name="attributeName">Name of the attribute to create/update.</param>
    ''' <param name="value">Value to assign to the attribute.</param>
    Private Shared Sub UpdateFlagAttribute(ByVal doc As XmlDocument, ByVal node As XmlNode, ByVal attributeName As String, ByVal value As String)
        Dim attr As XmlAttribute = node.Attributes(attributeName)
        If attr IsNot Nothing Then
            ' Modify existing attribute
            attr.Value = value
        Else
            ' Create a new attribute
            attr = doc.CreateAttribute(attributeName)
            attr.Value = value
            node.Attributes.Append(attr)
        End If
    End Sub

    ''' <summary>
    ''' Parse the ProductFlags for a given WSUS productId from our Settings XML.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="productId">ProductId for which we want to retrieve the ProductFlags.</param>
    ''' <returns>ProductFlags instance containing the relevant information for our product.</returns>
    Private Shared Function GetWsusProductFlags(ByVal settingsPath As String, ByVal packageSource As Enums.PackageSource, ByVal productId As Guid?) As ProductFlags
        ' A missing productId returns Nothing before the file is opened. A default instance comes
        ' back only when the Id is present but its container or entry isn't found.
        If Not productId.HasValue Then
            Return Nothing
        End If

        ' The reader only moves forward, so the container is located first and ParseProductFlags
        ' continues from that position.
        Using reader As XmlReader = XmlReader.Create(settingsPath)
            ' Navigate to the SearchPatterns or CustomSearchPatterns node depending on the PackageSource provided
            If MoveToElement(reader, If(packageSource = Enums.PackageSource.VELVEREN, "SearchPatterns", "CustomSearchPatterns")) Then
                ' Now we can start looking for the productId in our SearchPattern nodes
                Return ParseProductFlags(reader, productId.Value, Enums.ProductType.WsusUpdate, packageSource, Nothing)
            End If
        End Using

        ' Return a default instance if we've come this far to 
        ' avoid Null reference exceptions at higher layers
        Return New ProductFlags(productId.Value)
    End Function

    ''' <summary>
    ''' Parse the ProductFlags for a given ConfigMgr productId from our Settings XML.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="productId">ProductId for which we want to retrieve the ProductFlags.</param>
    ''' <returns>ProductFlags instance containing the relevant information for our product.</returns>
    Private Shared Function GetConfigMgrProductFlags(ByVal settingsPath As String, ByVal packageSource As Enums.PackageSource, ByVal productId As Guid?) As ProductFlags
        If Not productId.HasValue Then
            Return Nothing
        End If

        Using reader As XmlReader = XmlReader.Create(settingsPath)
            ' Navigate to the Packages or CustomPackages node depending on the PackageSource provided
            If MoveToElement(reader, If(packageSource = Enums.PackageSource.VELVEREN, "Packages", "CustomPackages")) Then
                ' Now we can start looking for the productId in our package nodes
                Return ParseProductFlags(reader, productId.Value, Enums.ProductType.ConfigMgrApp, packageSource, Nothing)
            End If
        End Using

        ' Return a default instance if we've come this far to 
        ' avoid Null reference exceptions at higher layers
        Return New ProductFlags(productId.Value)
    End Function

    ''' <summary>
    ''' Parse the ProductFlags for a given Intune App productId from our Settings XML.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="productId">ProductId for which we want to retrieve the ProductFlags.</param>
    ''' <returns>ProductFlags instance containing the relevant information for our product.</returns>
    Private Shared Function GetIntuneAppProductFlags(ByVal settingsPath As String, ByVal packageSource As Enums.PackageSource, ByVal productId As Guid?, ByVal tenantId As Guid) As ProductFlags
        If Not productId.HasValue Then
            Return Nothing
        End If

        Using reader As XmlReader = XmlReader.Create(settingsPath)
            ' Navigate to the Tenant node, just in case we have multiple tenants
            If MoveToElement(reader, "Tenant", "Id", tenantId.ToString()) Then
                ' Navigate to the Applications or CustomApplications node depending on the PackageSource provided
                If MoveToElement(reader, If(packageSource = Enums.PackageSource.VELVEREN, CONFIGMGR_APP_FOLDER_NAME, "CustomApplications")) Then
                    ' Now we can start looking for the productId in our SearchPattern nodes
                    Return ParseProductFlags(reader, productId.Value, Enums.ProductType.IntuneApp, packageSource, tenantId)
                End If
            End If
        End Using

        ' Return a default instance if we've come this far to 
        ' avoid Null reference exceptions at higher layers
        Return New ProductFlags(productId.Value)
    End Function

    ''' <summary>
    ''' Parse the ProductFlags for a given Intune Update productId from our Settings XML.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="productId">ProductId for which we want to retrieve the ProductFlags.</param>
    ''' <returns>ProductFlags instance containing the relevant information for our product.</returns>
    Private Shared Function GetIntuneUpdateProductFlags(ByVal settingsPath As String, ByVal packageSource As Enums.PackageSource, ByVal productId As Guid?, ByVal tenantId As Guid) As ProductFlags
        If Not productId.HasValue Then
            Return Nothing
        End If

        Using reader As XmlReader = XmlReader.Create(settingsPath)
            ' Navigate to the Tenant node, just in case we have multiple tenants
            If MoveToElement(reader, "Tenant", "Id", tenantId.ToString()) Then
                ' Navigate to the Updates or CustomUpdates node depending on the PackageSource provided
                If MoveToElement(reader, If(packageSource = Enums.PackageSource.VELVEREN, "Updates", "CustomUpdates")) Then
                    ' Now we can start looking for the productId in our SearchPattern nodes
                    Return ParseProductFlags(reader, productId.Value, Enums.ProductType.IntuneUpdate, packageSource, tenantId)
                End If
            End If
        End Using

        ' Return a default instance if we've come this far to 
        ' avoid Null reference exceptions at higher layers
        Return New ProductFlags(productId.Value)
    End Function

    ''' <summary>
    ''' Resets the ProductFlags of all products belonging to a given vendorId - SUPER dangerous!
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="resetFlag">ResetFlag object containing the vendorId for which the flags will be reset.</param>
    Public Shared Sub ResetAllProductFlags(ByVal settingsPath As String, ByVal resetFlag As ResetFlag)
        ' Create a new file for our updated ProductFlags
        Dim settingsFile As New IO.FileInfo(settingsPath)
        ' The temp file sits in the settings file's own directory, so the final File.Move stays
        ' within it. The random name keeps it from clashing with existing files.
        Dim tempFile As New IO.FileInfo(Path.Combine(settingsFile.DirectoryName, Path.GetRandomFileName()))

        ' Create an XmlDocument object and load Settings XML file from disk.
        Dim xmlDoc As New XmlDocument()
        ' Load throws on a missing or malformed file, and nothing is written in that case.
        xmlDoc.Load(settingsPath)

        ' Get all SearchPattern nodes belonging to our vendorId
        Dim searchPatternNodes As XmlNodeList = FindSearchPatternNodesByVendorId(xmlDoc, resetFlag)

        ' If we found any matching SearchPattern nodes we can update them and save the file
        If searchPatternNodes IsNot Nothing AndAlso searchPatternNodes.Count > 0 Then
            Dim isChanged As Boolean = False
            For Each patternNode As XmlNode In searchPatternNodes
                ' Or rather than OrElse, so RemoveFlags still runs on every node after the first
                ' change. With OrElse, nodes after the first cleared one would keep their flags.
                isChanged = isChanged Or RemoveFlags(xmlDoc, patternNode)
            Next

            ' Save changes
            If isChanged Then
                ' Changes go to the temp file first. The original is deleted only once the temp
                ' file exists and is non-empty, so a failed save leaves the original as it was.
                xmlDoc.Save(tempFile.FullName)

                ' Check if the temporary file was saved successfully before replacing the original file
                tempFile.Refresh()
                If tempFile.Exists AndAlso tempFile.Length > 0 Then
                    If settingsFile.Exists Then
                        settingsFile.Delete()
                    End If
                    File.Move(tempFile.FullName, settingsFile.FullName)
                Else
                    ' Failed to save the temporary file, do not proceed with modifying the original file
                    Logger.Write($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}", Logger.Severity.Warning)
                    Throw New IO.IOException($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}. {tempFile.FullName}")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the ProductFlags of a given productId, used after having triggered an action.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="resetFlag">ResetFlag object containing the productId for which the flags will be reset.</param>
    Public Shared Sub ResetProductFlags(ByVal settingsPath As String, ByVal resetFlag As ResetFlag)
        ' Create a new file for our updated ProductFlags
        Dim settingsFile As New IO.FileInfo(settingsPath)
        Dim tempFile As New IO.FileInfo(Path.Combine(settingsFile.DirectoryName, Path.GetRandomFileName()))

        ' Create an XmlDocument object and load Settings XML file from disk.
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(settingsPath)

        ' Get the SearchPattern node containing the ProductFlags for the provided productId
        Dim patternNode As XmlNode = FindSearchPatternNodeByProductId(xmlDoc, resetFlag)

        ' If we found a matching SearchPattern node we can update it and save the file
        If patternNode IsNot Nothing Then
            ' Only the first SearchPattern with this productId is cleared, and the file is
            ' rewritten only if a flag was actually removed.
            If RemoveFlags(xmlDoc, patternNode) Then
                xmlDoc.Save(tempFile.FullName)

                ' Check if the temporary file was saved successfully before replacing the original file
                tempFile.Refresh()
                If tempFile.Exists AndAlso tempFile.Length > 0 Then
                    If settingsFile.Exists Then
                        settingsFile.Delete()
                    End If
                    File.Move(tempFile.FullName, settingsFile.FullName)
                Else
                    ' Failed to save the temporary file, do not proceed with modifying the original file
                    Logger.Write($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}", Logger.Severity.Warning)
                    Throw New IO.IOException($"Unable to save the current Settings to a temporary file while resetting productFlags for {resetFlag.ObjectId}. {tempFile.FullName}")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loops through the different types of flags and removes their associated elements from the XML file.
    ''' </summary>
    ''' <param name="doc">XmlDocument object loaded from the Settings XML file.</param>
    ''' <param name="searchPatternNode">XmlNode object representing the parent we're going to update.</param>
    ''' <returns>True if any flag element was removed.</returns>
    Private Shared Function RemoveFlags(ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode) As Boolean
        ' IsPaused is not among the flags removed here, so both reset paths leave a paused product
        ' paused. Only writing a PauseFlag with IsPaused False removes it.
        Dim retVal As Boolean = False

        ' Or evaluates all three removals. With OrElse, removing RepublishRequested would stop the
        ' call before PublishNow and RecreateDetectionScriptRequested are cleared.
        retVal = retVal Or RemoveRepublishFlag(doc, searchPatternNode)
        retVal = retVal Or RemovePublishNowFlag(doc, searchPatternNode)
        retVal = retVal Or RemoveRecreateDetectionFlag(doc, searchPatternNode)

        Return retVal
    End Function

    Private Shared Function RemovePauseFlag(ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode) As Boolean
        Dim pauseNode As XmlNode = searchPatternNode.SelectSingleNode("IsPaused")
        If pauseNode IsNot Nothing Then
            searchPatternNode.RemoveChild(pauseNode)
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function RemoveRepublishFlag(ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode) As Boolean
        Dim republishNode As XmlNode = searchPatternNode.SelectSingleNode("RepublishRequested")
        If republishNode IsNot Nothing Then
            searchPatternNode.RemoveChild(republishNode)
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function RemovePublishNowFlag(ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode) As Boolean
        Dim publishNowNode As XmlNode = searchPatternNode.SelectSingleNode("PublishNow")
        If publishNowNode IsNot Nothing Then
            searchPatternNode.RemoveChild(publishNowNode)
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function RemoveRecreateDetectionFlag(ByVal doc As XmlDocument, ByVal searchPatternNode As XmlNode) As Boolean
        Dim recreateDetectionNode As XmlNode = searchPatternNode.SelectSingleNode("RecreateDetectionScriptRequested")
        If recreateDetectionNode IsNot Nothing Then
            searchPatternNode.RemoveChild(recreateDetectionNode)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Updates the ProductFlag associated with a given productId.
    ''' </summary>
    ''' <typeparam name="ProductFlag">Type of the ProductFlag</typeparam>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="flag">ProductFlag instance containing the relevant information for our product.</param>
    Public Shared Sub UpdateProductFlag(Of ProductFlag As IProductFlag)(ByVal settingsPath As String, ByVal flag As ProductFlag)
        ' Create a new file for our updated ProductFlags
        Dim settingsFile As New IO.FileInfo(settingsPath)
        Dim tempFile As New IO.FileInfo(Path.Combine(settingsFile.DirectoryName, Path.GetRandomFileName()))

        ' Create an XmlDocument object and load Settings XML file from disk.
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(settingsPath)

        ' Get the SearchPattern node containing the ProductFlags for the provided productId
        Dim patternNode As XmlNode = FindSearchPatternNodeByProductId(xmlDoc, flag)

        ' If we found a matching SearchPattern node we can update it and save the file
        If patternNode IsNot Nothing Then
            ' The file is rewritten whenever the node exists, even if the flag caused no change.
            UpdateFlagElements(flag, xmlDoc, patternNode)
            xmlDoc.Save(tempFile.FullName)

            ' Check if the temporary file was saved successfully before replacing the original file
            tempFile.Refresh()
            If tempFile.Exists AndAlso tempFile.Length > 0 Then
                If settingsFile.Exists Then
                    settingsFile.Delete()
                End If
                File.Move(tempFile.FullName, settingsFile.FullName)
            Else
                ' Failed to save the temporary file, do not proceed with modifying the original file
                Logger.Write($"Unable to save the current Settings to a temporary file while updating productFlags for {flag.ObjectId}", Logger.Severity.Warning)
                Throw New IO.IOException($"Unable to save the current Settings to a temporary file while updating productFlags for {flag.ObjectId}. {tempFile.FullName}")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the ProductFlags of all products associated with a given vendorId.
    ''' </summary>
    ''' <typeparam name="ProductFlag">Type of the ProductFlag</typeparam>
    ''' <param name="settingsPath">Full path to the XML Settings file.</param>
    ''' <param name="flag">ProductFlag instance containing the relevant information.</param>
    Public Shared Sub UpdateProductFlags(Of ProductFlag As IProductFlag)(ByVal settingsPath As String, ByVal flag As ProductFlag)
        ' Create a new file for our updated ProductFlags
        Dim settingsFile As New IO.FileInfo(settingsPath)
        Dim tempFile As New IO.FileInfo(Path.Combine(settingsFile.DirectoryName, Path.GetRandomFileName()))

        ' Create an XmlDocument object and load Settings XML file from disk.
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(settingsPath)

        ' Get all SearchPattern nodes associated with a given vendorId
        Dim searchPatternNodes As XmlNodeList = FindSearchPatternNodesByVendorId(xmlDoc, flag)

        ' If we found any matching SearchPattern node we can update it and save the file
        If searchPatternNodes IsNot Nothing Then
            For Each patternNode As XmlNode In searchPatternNodes
                UpdateFlagElements(flag, xmlDoc, patternNode)
            Next
            ' SelectNodes gives an empty list, not Nothing, when no product matches. In that case
            ' the file is still rewritten unchanged.
            xmlDoc.Save(tempFile.FullName)

            ' Check if the temporary file was saved successfully before replacing the original file
            tempFile.Refresh()
            If tempFile.Exists AndAlso tempFile.Length > 0 Then
                If settingsFile.Exists Then
                    settingsFile.Delete()
                End If
                File.Move(tempFile.FullName, settingsFile.FullName)
            Else
                ' Failed to save the temporary file, do not proceed with modifying the original file
                Logger.Write($"Unable to save the current Settings to a temporary file while updating productFlags of type {NameOf(ProductFlag)} for {flag.ObjectId}", Logger.Severity.Warning)
                Throw New IO.IOException($"Unable to save the current Settings to a temporary file while updating productFlags of type {NameOf(ProductFlag)} for {flag.ObjectId}. {tempFile.FullName}")
            End If
        Else
            ' Reached only when the product type has no container path, because that is the only
            ' way the finder returns Nothing.
            Logger.Write($"Product node not found for the given objectId: {flag.ObjectId}", Logger.Severity.Warning)
        End If
    End Sub

#End Region

#Region " ProductFlags "

    ''' <summary>
    ''' Get an instance of the ProductFlags object for the provided ProductId or TenantId.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the Settings file.</param>
    ''' <param name="target">ProductType for which to retrieve Product Flags.</param>
    ''' <param name="packageSource">Source of target package to retrieve ProductFlags for.</param>
    ''' <param name="productId">ProductId or TenantId corresponding to the target ProductType.</param>
    Public Shared Function GetProductFlags(ByVal settingsPath As String, ByVal target As Enums.ProductType, ByVal packageSource As Enums.PackageSource, ByVal productId As Guid?, Optional ByVal tenantId As Guid? = Nothing) As ProductFlags
        Select Case target
            Case Enums.ProductType.WsusUpdate
                Return GetWsusProductFlags(settingsPath, packageSource, productId)
            Case Enums.ProductType.ConfigMgrApp
                Return GetConfigMgrProductFlags(settingsPath, packageSource, productId)
            Case Enums.ProductType.IntuneApp
                ' Guid.Empty counts as missing, because the tenant decides which Tenant element is
                ' searched.
                If Not tenantId.HasValue OrElse tenantId.Value = Guid.Empty Then
                    Throw New ArgumentNullException("tenantId", "Tenant ID is required for IntuneApp product flags.")
                End If
                Return GetIntuneAppProductFlags(settingsPath, packageSource, productId, tenantId.Value)
            Case Enums.ProductType.IntuneUpdate
                If Not tenantId.HasValue OrElse tenantId.Value = Guid.Empty Then
                    Throw New ArgumentNullException("tenantId", "Tenant ID is required for IntuneUpdate product flags.")
                End If
                Return GetIntuneUpdateProductFlags(settingsPath, packageSource, productId, tenantId.Value)
            Case Else
                Throw New ArgumentOutOfRangeException("target", target, "Unsupported product type.")
        End Select
    End Function

    ''' <summary>
    ''' Collects the non-empty container elements of the Settings file that hold products, in document order.
    ''' </summary>
    ''' <param name="settingsReader">XmlReader positioned at the start of the Settings file.</param>
    ''' <returns>List(Of ElementInfo)</returns>
    Private Shared Function GetProductsElementInfo(ByVal settingsReader As XmlReader) As List(Of ElementInfo)
        Dim elements As New List(Of ElementInfo)
        While settingsReader.Read()
            ' Empty containers such as <Packages/> hold no products and are not listed.
            If settingsReader.NodeType = XmlNodeType.Element AndAlso Not settingsReader.IsEmptyElement Then
                Select Case settingsReader.Name
                    Case "SearchPatterns"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.VELVEREN, Enums.ProductType.WsusUpdate))
                    Case "CustomSearchPatterns"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.Customer, Enums.ProductType.WsusUpdate))
                    Case "Packages"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.VELVEREN, Enums.ProductType.ConfigMgrApp))
                    Case "CustomPackages"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.Customer, Enums.ProductType.ConfigMgrApp))
                    Case "Tenant"
                        ' Tenants carry their Id, which applies to the elements that follow
                        If settingsReader.HasAttributes Then
                            ' If a Tenant has attributes but no Id, or an Id that isn't a GUID,
                            ' Guid.Parse throws and the whole scan ends. A Tenant with no
                            ' attributes isn't listed at all.
                            elements.Add(New ElementInfo(settingsReader.Name, Guid.Parse(settingsReader.GetAttribute("Id"))))
                        End If
                    ' Patch Intune apps sit under the "Applications" name held in
                    ' CONFIGMGR_APP_FOLDER_NAME.
                    Case CONFIGMGR_APP_FOLDER_NAME
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.VELVEREN, Enums.ProductType.IntuneApp))
                    Case "CustomApplications"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.Customer, Enums.ProductType.IntuneApp))
                    Case "Updates"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.VELVEREN, Enums.ProductType.IntuneUpdate))
                    Case "CustomUpdates"
                        elements.Add(New ElementInfo(settingsReader.Name, Enums.PackageSource.Customer, Enums.ProductType.IntuneUpdate))
                End Select
            End If
        End While
        Return elements
    End Function

    ''' <summary>
    ''' Get a list of all products and their associated ProductFlags.
    ''' </summary>
    ''' <param name="settingsPath">Full path to the Settings file.</param>
    ''' <returns>List(Of ProductFlags)</returns>
    Private Shared Function GetAllProductsFlags(ByVal settingsPath As String) As List(Of ProductFlags)
        Dim allProductFlags As New List(Of ProductFlags)
        Dim discoveredVendorElements As New List(Of ElementInfo)
        ' XmlReader is forward-only, so containers are collected in one pass and a second reader
        ' then visits them in order.
        Using reader As XmlReader = XmlReader.Create(settingsPath)
            discoveredVendorElements.AddRange(GetProductsElementInfo(reader))
        End Using
        Using reader As XmlReader = XmlReader.Create(settingsPath)
            Dim currentTenantId As Guid? = Nothing
            For Each element As ElementInfo In discoveredVendorElements
                ' MoveToContent skips the declaration and whitespace before the first element. On
                ' later rounds it leaves a reader already on an element where it is.
                reader.MoveToContent()

                ' ReadToFollowing only moves forward in document order. Each entry lands on its
                ' own element only because the list was collected in that same order.
                If reader.ReadToFollowing(element.ElementName) Then
                    If element.ElementName = "Tenant" Then
                        ' This Id stays current for every following container until the next
                        ' Tenant, including Wsus and ConfigMgr ones. Containers must therefore
                        ' follow their own Tenant in document order.
                        currentTenantId = element.TenantId
                    Else
                        ' Only non-Tenant entries carry ProductType and PackageSource, so .Value
                        ' is read here and never for a Tenant entry.
                        allProductFlags.AddRange(ParseAllProductFlags(reader, element.ProductType.Value, element.PackageSource.Value, currentTenantId))
                    End If
                End If
            Next
        End Using
        Return allProductFlags
    End Function

#End Region

End Class
