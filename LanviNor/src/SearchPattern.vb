' Holds the settings of one deployment pattern and converts them to and from an XML settings node.
' These settings are title-matching rules, pre and post scripts, logging, process handling,
' self-updater actions, and ConfigMgr and Intune options. A pattern is built empty, from an XML
' file or element, or from a product's defaults; the XML constructors first seed
' DisplayInfoCollection with an "en" entry that the reader later overwrites in place. The Get*
' helpers turn child elements into lists and assignment objects, and WriteXmlFormattedPattern with
' its Write* helpers emits the same element names, so a saved pattern can be read back. IsMatch
' turns wildcard-style Include and Exclude rules into anchored, case-insensitive regular
' expressions to decide whether an update title belongs to this pattern.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports VellaRix
Imports CyraTia
Imports PelbeFen
Imports PelbeFen.Enums
Imports CydeVex
Imports CydeVex.Product


''' <summary>
''' A mutable settings object. Most string settings default to String.Empty rather than Nothing, so
''' callers test them with String.IsNullOrEmpty. List-valued settings are created once and filled
''' with AddRange rather than replaced.
''' </summary>
Public Class SearchPattern

#Region "Constructors"
    ''' <summary>
    ''' Only for compatibility reasons for version upgrades. Otherwise put the additional rules creating here
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Seeds index 0 so that a later DisplayInfo element read from XML has a slot to replace;
        ' every other property keeps its declared default.
        DisplayInfoCollection.Add(New DisplayInfo("en"))
    End Sub

    ''' <summary>
    ''' Load a corresponding a xml file stored in /Patterns and match the default application language
    ''' </summary>
    ''' <param name="filename">The name of the patch file</param>
    Public Sub New(filename As String)
        ' The "en" entry must exist before parsing, because InitializePatternFromXml assigns
        ' DisplayInfoCollection(0) instead of adding.
        DisplayInfoCollection.Add(New DisplayInfo("en"))
        ' Takes the document's first top-level node as the pattern element. If that node is not an
        ' element, such as a leading comment, TryCast yields Nothing and the attribute reads in
        ' InitializePatternFromXml throw. XDocument.Load throws for a missing file or malformed
        ' XML, and nothing here catches it.
        Dim patternNode As XElement = TryCast(XDocument.Load(filename).Nodes()(0), XElement)
        InitializePatternFromXml(patternNode)
    End Sub

    ''' <summary>
    ''' Load the pattern from the passed xml node
    ''' </summary>
    ''' <param name="patternNode">The xml node of the pattern</param>
    Public Sub New(patternNode As XElement)
        DisplayInfoCollection.Add(New DisplayInfo("en"))
        ' Same parsing path as the file constructor, for a pattern element already taken from a
        ' larger settings document.
        InitializePatternFromXml(patternNode)
    End Sub

    ''' <summary>
    ''' Creates a new SearchPattern from the settings stored in the passed product - this allows the app to load a fully configured setups using the .xml file representation of the SearchPattern
    ''' </summary>
    ''' <param name="supportedProduct">a reference to the product provided by the respective supported application provider in ApplicationProvider.vb.  you can overwrite mandatory templated properties from here</param>
    Public Sub New(ByRef supportedProduct As CydeVex.Product)
        '?Set any properties that aren't already pulled in from xml so we have a fully initialized setting pattern.
        KillProcessList = supportedProduct.KillProcessList
        SkipProcessList = supportedProduct.SkipProcessList
        ' Exclude and Include go through their setters, so an empty rule from the product leaves
        ' the existing String.Empty value instead of storing Nothing.
        Exclude = supportedProduct.ExcludeRule
        Include = supportedProduct.IncludeRule
        SqlSearchInclude = supportedProduct.SqlSearchInclude
        SqlSearchExclude = supportedProduct.SqlSearchExclude
        SqlSearchVersionInclude = supportedProduct.SqlSearchVersionInclude
        Vendor = supportedProduct.VendorName
        Product = supportedProduct.Name
        ' Logging state comes from the product's RightClickOptions rather than from its top-level
        ' settings.
        EnableLogging = supportedProduct.RightClickOptions.IsLoggingEnabled
        LoggingFolder = supportedProduct.RightClickOptions.LoggingFolder
        LoggingSwitch = supportedProduct.LoggingSwitch
        ' MetaData has no declared initializer, so it is set explicitly here.
        MetaData = False
        RecommendedPreScriptPath = supportedProduct.RecommendedPreScriptPath
        RecommendedPreScriptArgument = supportedProduct.RecommendedPreScriptArgument
        RecommendedPostScriptPath = supportedProduct.RecommendedPostScriptPath
        RecommendedPostScriptArgument = supportedProduct.RecommendedPostScriptArgument
        RequiredPostScriptPath = supportedProduct.RequiredPostScriptPath
        RequiredPostScriptArgument = supportedProduct.RequiredPostScriptArgument
        RequiredPreScriptPath = supportedProduct.RequiredPreScriptPath
        RequiredPreScriptArgument = supportedProduct.RequiredPreScriptArgument
        RequirementOSArchitecture = supportedProduct.RequirementOSArchitecture
        ' The product's actions are appended to this pattern's list, which is still empty at this
        ' point in this constructor.
        SelfUpdaterActions.AddRange(supportedProduct.SelfUpdaterActions)
        ShortcutFileName = supportedProduct.ShortcutFileName
        SkipRegistryKeyValidation = supportedProduct.SkipRegistryKeyValidation
        UseUninstallString = supportedProduct.UseUninstallString
        ' Unlike the XML constructors, this one seeds no "en" entry first, so the collection holds
        ' only the product's entries, in the product's order.
        DisplayInfoCollection.AddRange(supportedProduct.DisplayInfoCollection)
        SqlSearchTarget = supportedProduct.SqlSearchTarget
    End Sub
#End Region


#Region "Public Properties"
    ''' <summary>
    ''' Do not run deployment if pre-script fails
    ''' </summary>

    Public Property AbortOnPreScriptFail As Boolean = False
    ''' <summary>
    ''' Creates a requirement rule so that the update is only deployed on x86 machines (for apps like Google Chrome 32-Bit)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Add32BitRequirement As Boolean = False

    ''' <summary>
    ''' This property will be used to store any additional arguments required by some custom updates
    ''' </summary>
    Public Property AdditionalArg As String = String.Empty

    ''' <summary>
    ''' Filled only from the AdditionalFiles XML element and written back as File children. The list
    ''' object is never replaced, only appended to, so repeated AdditionalFiles elements accumulate.
    ''' </summary>
    Public ReadOnly Property AdditionalFiles() As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Same handling as AdditionalFiles, written back as Folder children.
    ''' </summary>
    Public ReadOnly Property AdditionalFolders() As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Additional transform file, not directly included in MSI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Used to look up transform file by cab file name</remarks>
    Public Property CabTransformFile As String = String.Empty

    ''' <summary>
    ''' This and the ConfigMgr* enum settings below are always serialized, even at their defaults,
    ''' and are parsed back with Enum.Parse by member name.
    ''' </summary>
    Public Property AppInstallBehavior As InstallationBehavior = InstallationBehavior.InstallForSystem

    Public Property ConfigMgrAppLogonRequirement As LogonRequirement = LogonRequirement.WhetherOrNotUserLoggedOn

    Public Property ConfigMgrAppProgramVisibility As ProgramVisibility = ProgramVisibility.Normal

    Public Property ConfigMgrAppRestartBehavior As RestartBehavior = RestartBehavior.DetermineBehaviorBasedOnReturnCodes

    Public Property ConfigMgrAllowUserInteraction As Boolean = False

    ''' <summary>
    ''' Written before the ExcludedFromAutoEnroll check, so it is the only child element kept for an
    ''' excluded pattern.
    ''' </summary>
    Public Property CustomName As String = String.Empty

    ''' <summary>
    ''' The XML constructors start it with an "en" entry. The XML reader overwrites only index 0,
    ''' and the writer skips entries whose IsEmpty is true.
    ''' </summary>
    Public Property DisplayInfoCollection As List(Of DisplayInfo) = New List(Of DisplayInfo)

    ''' <summary>
    ''' This value estimates the actual runtime of a deployment script
    ''' </summary>
    Public Property EstimatedRuntime As Integer = 5

    ''' <summary>
    ''' When true, WriteXmlFormattedPattern writes the excluded attribute and CustomName only, so
    ''' every other setting is lost on a save and reload.
    ''' </summary>
    Public Property ExcludedFromAutoEnroll As Boolean = False

    ''' <summary>
    ''' Storage for our regex pattern by which this SearchPattern will filter title of updates it wishes to associate with.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Include As String
        Get
            ' Returns the Object backing field as a String. The field starts as String.Empty and
            ' the setter never stores null or empty, so this never returns Nothing.
            Return _include
        End Get

        Set(value As String)
            ' Null or empty values are ignored, so once a rule is set it cannot be cleared through
            ' this setter. An empty Include element in XML leaves the previous value.
            If Not String.IsNullOrEmpty(value) Then _include = value
        End Set
    End Property
    Private _include As Object = String.Empty

    ''' <summary>
    ''' Only its Items list is filled, from the IntuneAssignments XML element. It is written back
    ''' only when it holds at least one item.
    ''' </summary>
    Public ReadOnly Property IntuneAssignments As MobileAppAssignmentCollection = New MobileAppAssignmentCollection

    ''' <summary>
    ''' List of Intune categories
    ''' </summary>
    Public ReadOnly Property IntuneCategoryIDs As List(Of String) = New List(Of String)

    ''' <summary>
    ''' List of esp app to exclude versions
    ''' </summary>
    Public Property IntuneAppEspIDs As List(Of String) = New List(Of String)

    ''' <summary>
    ''' If specified, the content applied here will be used in the displayName for all software applications based on this template.  
    ''' </summary>
    Public Property IntuneNamingConvention As String = String.Empty

    ''' <summary>
    ''' Written only when true and read back with CBool, so an absent element means False.
    ''' </summary>
    Public Property IsFeatured As Boolean = False

    ''' <summary>
    ''' Gates logging output in the writer: VerboseLogging, LoggingFolder, LoggingSwitch and
    ''' FailedInstallLogFolder are serialized only while this is true. In IsCustomUpdate, it counts
    ''' as customization only for MSI files or when LoggingSwitch is set.
    ''' </summary>
    Public Property EnableLogging As Boolean = False

    ''' <summary>
    ''' Storage for our regex pattern by which this SearchPattern will exclude updates from association.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Exclude As String
        Get
            ' Same storage rule as Include. The String.Empty starting value is what IsMatch treats
            ' as no exclusion.
            Return _exclude
        End Get

        Set(value As String)
            ' Empty or null input is dropped, keeping the prior exclusion rule.
            If Not String.IsNullOrEmpty(value) Then _exclude = value
        End Set
    End Property
    Private _exclude As Object = String.Empty

    '!!!Do not call this from UI, just use FailedInstallLogFolder in RightClickOptions
    Public Property FailedInstallLogFolder As String = String.Empty

    ''' <summary>
    ''' Any non-empty text makes IsCustomUpdate return true.
    ''' </summary>
    Public Property KillProcessList As String = String.Empty

    ''' <summary>
    ''' Used in combination with EnableLogging = True also act as a default location for log file generation pre deployment
    ''' </summary>
    Public Property LoggingFolder As String = "C:\windows\ccm\logs\RallaTixInstallLogs"

    ''' <summary>
    ''' Used in combination with EnableLogging = True and IsMsiFile = True in UpdateApplyer - should contain full path to log file
    ''' </summary>
    Public Property LoggingSwitch As String = String.Empty

    ''' <summary>
    ''' Always serialized. It is read back with CInt, so non-numeric text in XML throws out of the
    ''' constructor.
    ''' </summary>
    Public Property MaxRuntime As Integer = 120

    ''' <summary>
    ''' Declared without an initializer, so it is False until set. It is always written, and the
    ''' reader parses it with CBool.
    ''' </summary>
    Public Property MetaData As Boolean

    ''' <summary>
    ''' Written only when non-empty. PreCommandArgument and AbortOnPreScriptFail are written only
    ''' inside that branch, so they are not saved when no pre-command is set.
    ''' </summary>
    Public Property PreCommand As String = String.Empty

    Public Property PreCommandArgument As String = String.Empty

    ''' <summary>
    ''' Serialized as the prefixInstallLog attribute of EnableLogging, so it is saved only when
    ''' logging is enabled.
    ''' </summary>
    Public Property PrefixInstallLog As Boolean = False

    ''' <summary>
    ''' PostCommandArgument is written only together with a non-empty PostCommand.
    ''' </summary>
    Public Property PostCommand As String = String.Empty

    Public Property PostCommandArgument As String = String.Empty

    ''' <summary>
    ''' Required on read: a pattern element without a product attribute throws in
    ''' InitializePatternFromXml.
    ''' </summary>
    Public Property Product As String

    ''' <summary>
    ''' Serialized as RecreateDetectionScriptRequested, and only when true.
    ''' </summary>
    Public Property RecreateDetectionScript As Boolean = False

    ''' <summary>
    ''' Serialized as RepublishRequested with SupersedesOriginalUpdate as its Supersedes attribute.
    ''' False values are not written.
    ''' </summary>
    Public Property RepublishUpdate As Boolean = False

    '!!!Do not call this from UI, just use DefaultRequirementArchitecture in Product
    Public Property RequirementOSArchitecture As RequirementArchitecture = RequirementArchitecture.Any

    ''' <summary>
    ''' Stored as the RunBeforeSkipOrKill attribute of PreCommand. A missing or unparsable attribute
    ''' is ignored on read and leaves False.
    ''' </summary>
    Public Property RunPreScriptBeforeSkipOrKill As Boolean = False

    ''' <summary>
    ''' Admin categories to add
    ''' </summary>
    Public ReadOnly Property SccmAdminCategories As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Update mode for create as new app how should existing one updated
    ''' </summary>
    Public Property SccmAppUpdateMode As UpdateMode = UpdateMode.UpdateAndRevisions

    ''' <summary>
    ''' Folder in which to create sccm package
    ''' </summary>
    Public Property SccmFolder As String = String.Empty

    ''' <summary>
    ''' User categories to add
    ''' </summary>
    Public ReadOnly Property SccmUserCategories As List(Of String) = New List(Of String)

    ''' <summary>
    ''' A read-only list that each source appends to, so two Self-Updater elements in one pattern
    ''' merge both sets. Any entry makes IsCustomUpdate return true.
    ''' </summary>
    Public ReadOnly Property SelfUpdaterActions As List(Of SelfUpdaterAction) = New List(Of SelfUpdaterAction)

    ''' <summary>
    ''' Always serialized, unlike most boolean flags here, which are written only when true.
    ''' </summary>
    Public Property SetInstallBehavior As Boolean = False

    Public Property SilentUninstallArg As String = String.Empty

    ''' <summary>
    ''' A presence-only flag: the writer emits an empty element when true, and the reader sets True
    ''' on the element's presence, ignoring its content.
    ''' </summary>
    Public Property SkipRegistryKeyValidation As Boolean = False

    ''' <summary>
    ''' A non-empty value counts as customization in IsCustomUpdate.
    ''' </summary>
    Public Property ShortcutFileName As String = String.Empty

    ''' <summary>
    ''' Not rly regex can only * combined with exclude rule... crap
    ''' </summary>
    Public Property SkipProcessList As String = String.Empty

    ''' <summary>
    ''' The SqlSearch* values are stored and round-tripped as-is; IsMatch does not use them.
    ''' </summary>
    Public Property SqlSearchInclude As String = String.Empty

    Public Property SqlSearchExclude As String = String.Empty

    ''' <summary>
    ''' Parsed by enum member name, and an unknown name throws out of the XML constructor.
    ''' </summary>
    Public Property SqlSearchTarget As SQLSearchTargets = SQLSearchTargets.Title

    ''' <summary>
    ''' Defaults to the % wildcard and is always written, even at its default.
    ''' </summary>
    Public Property SqlSearchVersionInclude As String = "%"

    Public Property SupersedesOriginalUpdate As Boolean = False

    ''' <summary>
    ''' In IsCustomUpdate this counts as customization only for MSI files. CabTransformFile is saved
    ''' only as an attribute of this element, so it is not written when TransformFile is empty.
    ''' </summary>
    Public Property TransformFile As String = String.Empty

    ''' <summary>
    ''' A presence-only flag handled like SkipRegistryKeyValidation.
    ''' </summary>
    Public Property UseUninstallString As Boolean = False

    ''' <summary>
    ''' Required on read from the vendor attribute. It has no initializer, so a parameterless
    ''' instance holds Nothing here and ToString then renders only the colon and the product.
    ''' </summary>
    Public Property Vendor As String

    ''' <summary>
    ''' Add verbose logging switch to pre-defined switch
    ''' </summary>
    Public Property VerboseLogging As Boolean = False

    ''' <summary>
    ''' When false, the writer emits a RecommendedPreScriptDeclined marker instead of the path,
    ''' argument and abort setting. The reader sets this back to false on that marker and to true on
    ''' a path element.
    ''' </summary>
    Public Property IsRecommendedPreScriptAccepted As Boolean = True

    Public Property RecommendedPreScriptPath As String = String.Empty

    Public Property RecommendedPreScriptArgument As String = String.Empty

    ''' <summary>
    ''' Saved as RecommendedPreScriptAbortOnFail and read from that element, so the pair round-trips
    ''' despite the different names.
    ''' </summary>
    Public Property RecommendedPreScriptSkipOnBadExit As Boolean = True

    ''' <summary>
    ''' Mirrors IsRecommendedPreScriptAccepted for the post script, using the
    ''' RecommendedPostScriptDeclined marker.
    ''' </summary>
    Public Property IsRecommendedPostScriptAccepted As Boolean = True

    Public Property RecommendedPostScriptPath As String = String.Empty

    Public Property RecommendedPostScriptArgument As String = String.Empty

    ''' <summary>
    ''' Required scripts have no accept flag. A non-empty path is always written and always makes
    ''' IsCustomUpdate true.
    ''' </summary>
    Public Property RequiredPreScriptPath As String = String.Empty

    Public Property RequiredPreScriptArgument As String = String.Empty

    ''' <summary>
    ''' Saved as RequiredPreScriptAbortOnFail, and only when RequiredPreScriptPath is set.
    ''' </summary>
    Public Property RequiredPreScriptSkipOnBadExit As Boolean = True

    Public Property RequiredPostScriptPath As String = String.Empty

    Public Property RequiredPostScriptArgument As String = String.Empty
#End Region


#Region "Manipulation"
    ''' <summary>
    ''' Check if we have any property set that requires a customized update
    ''' </summary>
    ''' <returns>boolean value to indicate</returns>
    ''' <remarks></remarks>
    Public Function IsCustomUpdate(ByRef isMsiFile As Boolean) As Boolean
        'Copy all the conditional checks from place 1
        Return Not ((String.IsNullOrEmpty(Me.PreCommand)) AndAlso
            (String.IsNullOrEmpty(Me.PostCommand)) AndAlso
            (String.IsNullOrEmpty(Me.KillProcessList)) AndAlso
            (String.IsNullOrEmpty(Me.SkipProcessList)) AndAlso
            (String.IsNullOrEmpty(Me.ShortcutFileName)) AndAlso
            (Me.SelfUpdaterActions.Count = 0) AndAlso
            (Not EnableLogging OrElse (Not isMsiFile AndAlso String.IsNullOrEmpty(LoggingSwitch))) AndAlso
            (String.IsNullOrEmpty(Me.AdditionalArg)) AndAlso
            (Not IsRecommendedPreScriptAccepted OrElse String.IsNullOrEmpty(Me.RecommendedPreScriptPath)) AndAlso
            (Not IsRecommendedPostScriptAccepted OrElse String.IsNullOrEmpty(Me.RecommendedPostScriptPath)) AndAlso
            (String.IsNullOrEmpty(Me.RequiredPreScriptPath)) AndAlso
            (String.IsNullOrEmpty(Me.RequiredPostScriptPath)) AndAlso
            (Not isMsiFile OrElse ((isMsiFile) AndAlso (String.IsNullOrEmpty(Me.TransformFile)))))
    End Function

    ''' <summary>
    ''' Uses the stored Include and Exclude rules. Because of their setters neither is ever Nothing,
    ''' so this overload does not hit the null case of the shared one.
    ''' </summary>
    Public Function IsMatch(title As String) As Boolean
        Return IsMatch(title, Include, Exclude)
    End Function

    ''' <summary>
    ''' Both patterns are anchored with ^ and $, so the whole title must match, and case is ignored.
    ''' For example, include "Tool %" with exclude "% Beta" accepts "tool 5.0" but rejects "Tool 5.0
    ''' Beta". An empty include becomes ^$ and matches only an empty title. An empty exclude is
    ''' skipped entirely. A Nothing pattern throws inside EscapeCharacters.
    ''' </summary>
    Public Shared Function IsMatch(title As String, includePattern As String, excludePattern As String) As Boolean
        Dim rxInclude As Regex = New Regex("^" & GetRegExpPattern(includePattern) & "$", RegexOptions.IgnoreCase)
        Dim rxExclude As Regex = New Regex("^" & GetRegExpPattern(excludePattern) & "$", RegexOptions.IgnoreCase)
        rxInclude.IsMatch(title)
        rxExclude.IsMatch(title)
        ' The title passes only if the include regex matches and either no exclude rule exists or
        ' the exclude regex does not match it.
        Return rxInclude.IsMatch(title) And (String.IsNullOrEmpty(excludePattern) OrElse Not rxExclude.IsMatch(title))
    End Function

    ''' <summary>
    ''' Escaping runs first so that literal regex characters in the rule stay literal. Only then are
    ''' % and _ turned into .* and ., so the dots these insert are not escaped. For example, "Tool
    ''' 1.% (x64)" becomes "Tool 1\..* \(x64\)", and _ stands for exactly one character.
    ''' </summary>
    Public Shared Function GetRegExpPattern(pattern As String) As String

        'Replace all characters MS used in its default pattern implementation with respective regex characters
        Return EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".")

    End Function

    ''' <summary>
    ''' Prefixes each listed character with a backslash, in array order. Characters not in the list,
    ''' such as % and _, pass through unchanged for GetRegExpPattern to translate.
    ''' </summary>
    Public Shared Function EscapeCharacters(pattern As String) As String

        Dim regexSpecialCharacters As String() = New String() {"^", "$", "(", ")", "<", ">", "[", "{", "|", "*", "?", ".", "+"}

        ' escape all the special characters - so they are treated as MS used to treat them
        For Each i As String In regexSpecialCharacters
            ' Replace returns a new string, so pattern is reassigned on each pass. No replacement
            ' inserts another listed character, so nothing is escaped twice.
            pattern = pattern.Replace(i, "\" & i)
        Next

        Return pattern

    End Function

    ''' <summary>
    ''' Reads the pattern element. The vendor and product attributes are required, and the optional
    ''' excluded attribute is parsed leniently. Each child element is then matched by name and
    ''' applied to its property. Unknown element names are ignored, while a bad boolean, integer or
    ''' enum value throws out to the constructor, since the loop has no catch of its own. Later
    ''' elements overwrite earlier scalar values. The two SCCM category lists are cleared first, and
    ''' other lists are appended to.
    ''' </summary>
    Private Sub InitializePatternFromXml(ByRef patternNode As XElement)

        ' Attribute returns Nothing when absent, so a missing vendor or product throws a
        ' NullReferenceException here.
        Me.Vendor = patternNode.Attribute("vendor").Value
        Me.Product = patternNode.Attribute("product").Value

        Try
            ' A non-boolean excluded value is swallowed by the empty Catch, leaving
            ' ExcludedFromAutoEnroll False.
            If (patternNode.Attribute("excluded") IsNot Nothing) Then
                Me.ExcludedFromAutoEnroll = CBool(patternNode.Attribute("excluded").Value)
            End If
        Catch
        End Try

        For Each currentElement As XElement In patternNode.Elements
            ' XElement.Name is an XName compared against plain strings, which convert to names
            ' without a namespace, so only elements without a namespace match these cases.
            Select Case currentElement.Name
                Case "Include"
                    ' Goes through the Include setter, so an empty element leaves the previous
                    ' rule in place.
                    Me.Include = currentElement.Value
                Case "SqlSearchInclude"
                    Me.SqlSearchInclude = currentElement.Value
                Case "Exclude"
                    Me.Exclude = currentElement.Value
                Case "SqlSearchExclude"
                    Me.SqlSearchExclude = currentElement.Value
                Case "SqlSearchTarget"
                    ' Enum.Parse is case-sensitive here and throws on an unknown name. Its Object
                    ' result is narrowed to the enum on assignment.
                    Me.SqlSearchTarget = [Enum].Parse(GetType(SQLSearchTargets), currentElement.Value)
                Case "SqlSearchVersionInclude"
                    Me.SqlSearchVersionInclude = currentElement.Value
                Case "SilentUninstallArg"
                    Me.SilentUninstallArg = currentElement.Value
                Case "DisplayInfo"
                    ' Replaces the entry seeded by the constructor instead of adding one, so with
                    ' several DisplayInfo elements only the last one survives.
                    Me.DisplayInfoCollection(0) = New DisplayInfo(currentElement)
                Case "MetaData"
                    Me.MetaData = CBool(currentElement.Value)

                Case "KillProcessList"
                    Me.KillProcessList = currentElement.Value
                Case "SkipProcessList"
                    Me.SkipProcessList = currentElement.Value
                Case "PreCommand"
                    Me.PreCommand = currentElement.Value
                    Try
                        ' The attribute is optional. A missing one raises an exception that the
                        ' empty Catch ignores, leaving the flag False.
                        RunPreScriptBeforeSkipOrKill = CBool(currentElement.Attribute("RunBeforeSkipOrKill").Value)
                    Catch
                    End Try
                Case "PreCommandArg"
                    Me.PreCommandArgument = currentElement.Value
                Case "PostCommand"
                    Me.PostCommand = currentElement.Value
                Case "PostCommandArg"
                    Me.PostCommandArgument = currentElement.Value

                Case "ShortcutFileName"
                    Me.ShortcutFileName = currentElement.Value

                Case "Self-Updater"
                    ' GetSelfUpdaterActions receives the element ByRef and writes each read value
                    ' back into it. Unreadable actions are logged and skipped there, not here.
                    Me.SelfUpdaterActions.AddRange(GetSelfUpdaterActions(currentElement))

                Case "AbortOnPreScriptFail"
                    Me.AbortOnPreScriptFail = CBool(currentElement.Value)

                Case "EnableLogging"
                    Me.EnableLogging = CBool(currentElement.Value)
                    ' prefixInstallLog is read only when EnableLogging carries attributes.
                    ' Boolean.Parse accepts True or False in any case and throws on other text.
                    If currentElement.HasAttributes Then PrefixInstallLog = Boolean.Parse(currentElement.Attribute("prefixInstallLog").Value)
                Case "VerboseLogging"
                    Me.VerboseLogging = CBool(currentElement.Value)
                Case "LoggingFolder"
                    Me.LoggingFolder = currentElement.Value
                Case "LoggingSwitch"
                    Me.LoggingSwitch = currentElement.Value
                Case "FailedInstallLogFolder"
                    Me.FailedInstallLogFolder = currentElement.Value

                Case "RecreateDetectionScriptRequested"
                    Me.RecreateDetectionScript = CBool(currentElement.Value)

                Case "RepublishRequested"
                    Me.RepublishUpdate = CBool(currentElement.Value)

                    ' Supersedes is looked for only when the element has attributes; the writer
                    ' always adds it when it writes this element.
                    If currentElement.HasAttributes Then Me.SupersedesOriginalUpdate = Boolean.Parse(currentElement.Attribute("Supersedes").Value)
                Case "AdditionalArg"
                    Me.AdditionalArg = currentElement.Value
                Case "TransformFile"
                    Me.TransformFile = currentElement.Value
                    ' CabFile is optional, and its presence is inferred from HasAttributes.
                    If currentElement.HasAttributes Then Me.CabTransformFile = (currentElement.Attribute("CabFile").Value)

                Case "RecommendedPreScriptPath"
                    Me.RecommendedPreScriptPath = currentElement.Value
                    ' A path element re-enables the recommended script even if a Declined marker
                    ' was read earlier, so when a file holds both, whichever comes later decides.
                    IsRecommendedPreScriptAccepted = True
                Case "RecommendedPreScriptAbortOnFail"
                    ' The AbortOnFail element feeds the SkipOnBadExit property. The writer uses
                    ' the same pairing, so the value round-trips.
                    RecommendedPreScriptSkipOnBadExit = CBool(currentElement.Value)
                Case "RecommendedPreScriptArgument"
                    Me.RecommendedPreScriptArgument = currentElement.Value
                Case "RecommendedPreScriptDeclined"
                    ' A marker element whose content is ignored; only its presence matters.
                    IsRecommendedPreScriptAccepted = False
                Case "RecommendedPostScriptPath"
                    RecommendedPostScriptPath = currentElement.Value
                    IsRecommendedPostScriptAccepted = True
                Case "RecommendedPostScriptArgument"
                    Me.RecommendedPostScriptArgument = currentElement.Value
                Case "RecommendedPostScriptDeclined"
                    ' Like the pre-script marker, this is undone if a RecommendedPostScriptPath
                    ' element follows it.
                    IsRecommendedPostScriptAccepted = False
                Case "RequiredPreScriptPath"
                    Me.RequiredPreScriptPath = currentElement.Value
                Case "RequiredPreScriptAbortOnFail"
                    Me.RequiredPreScriptSkipOnBadExit = CBool(currentElement.Value)
                Case "RequiredPreScriptArgument"
                    Me.RequiredPreScriptArgument = currentElement.Value
                Case "RequiredPostScriptPath"
                    Me.RequiredPostScriptPath = currentElement.Value
                Case "RequiredPostScriptArgument"
                    Me.RequiredPostScriptArgument = currentElement.Value

                Case "RequirementArchitecture"
                    ' Maps the RequirementArchitecture element onto RequirementOSArchitecture by
                    ' enum member name.
                    Me.RequirementOSArchitecture = [Enum].Parse(GetType(RequirementArchitecture), currentElement.Value)

                Case "SkipRegistryKeyValidation"
                    ' Presence alone sets the flag; the writer emits an empty element for it.
                    Me.SkipRegistryKeyValidation = True

                Case "AdditionalFiles"
                    ' GetAdditionalFileSystemItems takes every child element's text regardless of
                    ' its name, so File and Folder children are read alike.
                    Me.AdditionalFiles.AddRange(GetAdditionalFileSystemItems(currentElement))
                Case "AdditionalFolders"
                    Me.AdditionalFolders.AddRange(GetAdditionalFileSystemItems(currentElement))

                Case "MaxRuntime"
                    ' CInt on text accepts numeric strings and rounds fractional ones. Any other
                    ' text throws out of the constructor.
                    MaxRuntime = CInt(currentElement.Value)

                Case "EstimatedRuntime"
                    EstimatedRuntime = CInt(currentElement.Value)

                Case "AllowUserInteraction"
                    ' Convert.ToBoolean accepts only True or False text, in any case. CBool, used
                    ' elsewhere, also accepts numeric text.
                    Me.ConfigMgrAllowUserInteraction = Convert.ToBoolean(currentElement.Value)

                Case "InstallationBehavior"
                    Me.AppInstallBehavior = [Enum].Parse(GetType(InstallationBehavior), currentElement.Value)

                Case "LogonRequirement"
                    Me.ConfigMgrAppLogonRequirement = [Enum].Parse(GetType(LogonRequirement), currentElement.Value)

                Case "ProgramVisibility"
                    Me.ConfigMgrAppProgramVisibility = [Enum].Parse(GetType(ProgramVisibility), currentElement.Value)

                Case "RestartBehavior"
                    Me.ConfigMgrAppRestartBehavior = [Enum].Parse(GetType(RestartBehavior), currentElement.Value)

                Case "SetInstallBehavior"
                    Me.SetInstallBehavior = CBool(currentElement.Value)

                Case "UseUninstallString"
                    ' A presence-only flag; content is ignored.
                    Me.UseUninstallString = True

                Case "CustomName"
                    CustomName = currentElement.Value

                Case "SccmFolder"
                    Me.SccmFolder = currentElement.Value
                Case "IntuneAssignments"
                    ' Appended to the collection's Items list. Assignments that fail to parse are
                    ' logged and left out by GetIntuneAssignments.
                    Me.IntuneAssignments.Items.AddRange(GetIntuneAssignments(currentElement))
                Case "IntuneCategoryIDs"
                    ' Only CategoryId children are taken, and other children are ignored.
                    Me.IntuneCategoryIDs.AddRange(GetCategories(currentElement))
                Case "IntuneAppEspIDs"
                    Me.IntuneAppEspIDs.AddRange(GetAppEspIDs(currentElement))
                Case "IsFeatured"
                    Me.IsFeatured = CBool(currentElement.Value)
                Case "SccmAppUpdateMode"
                    ' Unlike the other enum reads, the parse result is converted with an explicit
                    ' CType.
                    Me.SccmAppUpdateMode = CType([Enum].Parse(GetType(UpdateMode), currentElement.Value), UpdateMode)

                Case "SccmAdminCategories"
                    'Building from xml we need to specific clear before adding to prevent from double catgories
                    Me.SccmAdminCategories.Clear()
                    ' Because of the clear just above, the last SccmAdminCategories element in the
                    ' file decides the list.
                    Me.SccmAdminCategories.AddRange(GetSccmCategories(currentElement))
                Case "SccmUserCategories"
                    'Building from xml we need to specific clear before adding to prevent from double catgories
                    Me.SccmUserCategories.Clear()
                    Me.SccmUserCategories.AddRange(GetSccmCategories(currentElement))
                Case "IntuneNamingConvention"
                    Me.IntuneNamingConvention = currentElement.Value
                Case "Add32BitRequirement"
                    ' A presence-only flag; the writer emits an empty element when it is true.
                    Me.Add32BitRequirement = True
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Collects the text of each child element. Elements yields no Nothing entries, so every child
    ''' is added. An exception is logged with its target method and message, and the items gathered
    ''' so far are still returned.
    ''' </summary>
    Private Function GetAdditionalFileSystemItems(xElement As XElement)
        Dim fileSystemItems As List(Of String) = New List(Of String)

        Try
            For Each currentElement As XElement In xElement.Elements
                If currentElement IsNot Nothing Then
                    fileSystemItems.Add(currentElement.Value)
                End If
            Next
        Catch e As Exception
            Logger.Write($"{My.Resources.Err_SetSettingsFromXml} {e.TargetSite} {e.Message}", Logger.Severity.Errors)
        End Try

        Return fileSystemItems
    End Function

    ''' <summary>
    ''' Only children named IntuneAssignment are parsed, each in its own Try. A malformed assignment
    ''' is logged and the rest are still returned.
    ''' </summary>
    Friend Shared Function GetIntuneAssignments(currentElement As XElement) As List(Of MobileAppAssignment)
        Dim assignments As New List(Of MobileAppAssignment)
        For Each child In currentElement.Elements
            If (child.Name = "IntuneAssignment") Then
                Try
                    assignments.Add(GetIntuneAssignment(child))
                Catch ex As Exception
                    Logger.Write(String.Format("An error occurred while reading an IntuneAssignment node: {0}", ex.Message), Logger.Severity.Errors)
                End Try
            End If
        Next
        Return assignments
    End Function

    ''' <summary>
    ''' Children other than CategoryId are skipped, and the Try guards each child separately.
    ''' </summary>
    Friend Shared Function GetCategories(currentElement As XElement) As List(Of String)
        Dim categories As New List(Of String)
        For Each child In currentElement.Elements
            Try
                If (child.Name = "CategoryId") Then
                    categories.Add(child.Value)
                End If
            Catch ex As Exception
                Logger.WriteException("while getting Categories from xml settings file", ex, Logger.Severity.Errors)
            End Try
        Next
        Return categories
    End Function

    ''' <summary>
    ''' Writes one EspId child per ID inside an element with the given name, which is the layout
    ''' GetAppEspIDs reads back.
    ''' </summary>
    Friend Shared Sub WriteEspIDs(writer As XmlWriter, elementName As String, intuneAppEspIDs As List(Of String))
        writer.WriteStartElement(elementName)
        For Each EspID As String In intuneAppEspIDs
            writer.WriteElementString("EspId", EspID)
        Next
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The counterpart of WriteEspIDs: collects the text of EspId children in document order.
    ''' </summary>
    Friend Shared Function GetAppEspIDs(currentElement As XElement) As IEnumerable(Of String)
        Dim AppEspIDs As New List(Of String)
        For Each child In currentElement.Elements
            Try
                If (child.Name = "EspId") Then
                    AppEspIDs.Add(child.Value)
                End If
            Catch ex As Exception
                Logger.WriteException("while getting Esp IDs from xml settings file", ex, Logger.Severity.Errors)
            End Try
        Next
        Return AppEspIDs
    End Function

    ''' <summary>
    ''' The Intent attribute is required. A missing or unknown value throws to GetIntuneAssignments,
    ''' which logs it and drops the assignment. Target and Settings are optional and stay unset when
    ''' absent, and other children are ignored.
    ''' </summary>
    Private Shared Function GetIntuneAssignment(assignmentElement As XElement) As MobileAppAssignment
        Dim assignment As New MobileAppAssignment()
        assignment.intent = [Enum].Parse(GetType(MobileAppAssignment.installIntent), assignmentElement.Attribute("Intent").Value)

        For Each child In assignmentElement.Elements
            Select Case child.Name
                Case "Target"
                    assignment.target = GetAssignmentTarget(child)
                Case "Settings"
                    assignment.settings = GetAssignmentSettings(child)
            End Select
        Next

        Return assignment
    End Function

    Private Shared Function GetAssignmentTarget(targetElement As XElement) As deviceAndAppManagementAssignmentTarget
        Dim target As New deviceAndAppManagementAssignmentTarget
        ' Type is required and is parsed by enum name before the remapping below.
        target.TargetType = [Enum].Parse(GetType(deviceAndAppManagementAssignmentTarget.GroupType), targetElement.Attribute("Type").Value)
        ' Two stored types are replaced on read: groupAssignment becomes
        ' androidWorkProfileGroupAssignment, and allDevicesAssignment becomes
        ' allLicensedUsersAssignment. WriteIntuneAssignments writes the resulting name, so after
        ' one read and save the file holds the replaced types.
        If target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.groupAssignment Then
            target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.androidWorkProfileGroupAssignment
        ElseIf target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allDevicesAssignment Then
            target.TargetType = deviceAndAppManagementAssignmentTarget.GroupType.allLicensedUsersAssignment
        End If
        Try
            ' GroupId is optional. When it is absent, the exception is swallowed and groupId keeps
            ' its default; the writer omits the attribute only when groupId is Nothing.
            target.groupId = targetElement.Attribute("GroupId").Value
        Catch
        End Try
        Return target
    End Function

    ''' <summary>
    ''' Notifications is required. RestartSettings and InstallSettings children each build an
    ''' optional sub-object, and other children are ignored.
    ''' </summary>
    Private Shared Function GetAssignmentSettings(settingsElement As XElement) As mobileAppAssignmentSettings
        Dim settings As New mobileAppAssignmentSettings
        settings.notifications = [Enum].Parse(GetType(mobileAppAssignmentSettings.mobileAppAssignmentSettingsNotification), settingsElement.Attribute("Notifications").Value)
        For Each child In settingsElement.Elements
            Select Case child.Name
                Case "RestartSettings"
                    Try
                        ' GracePeriod gates the whole restart block. If it is missing or not an
                        ' integer, the outer Catch leaves restartSettings unset and Countdown and
                        ' Snooze are never read. Each of those two is optional on its own.
                        Dim graceperiod As Integer = CInt(child.Attribute("GracePeriod").Value)
                        settings.restartSettings = New mobileAppAssignmentSettingsRestartSettings
                        settings.restartSettings.gracePeriodInMinutes = New Nullable(Of Integer)(graceperiod)
                        Try
                            settings.restartSettings.countdownDisplayBeforeRestartInMinutes = New Nullable(Of Integer)(CInt(child.Attribute("Countdown").Value))
                        Catch
                        End Try
                        Try
                            settings.restartSettings.restartNotificationSnoozeDurationInMinutes = New Nullable(Of Integer)(CInt(child.Attribute("Snooze").Value))
                        Catch
                        End Try
                    Catch
                    End Try

                Case "InstallSettings"
                    ' UseLocalTime is outside any Try, so a missing or non-boolean value throws
                    ' out of this method, and GetIntuneAssignments drops the whole assignment.
                    Dim uselocaltime As Boolean = CBool(child.Attribute("UseLocalTime").Value)
                    settings.installTimeSettings = New mobileAppAssignmentSettingsInstallTimeSettings
                    settings.installTimeSettings.useLocalTime = uselocaltime
                    Try
                        ' Offset and time share one Try. If the offset parses but the time does
                        ' not, startDateOffset stays set while startTimeOffset stays unset. Times
                        ' are converted to UTC.
                        settings.installTimeSettings.startDateOffset = New Nullable(Of Integer)(Convert.ToInt32(child.Attribute("StartDateOffset").Value))
                        settings.installTimeSettings.startTimeOffset = New Nullable(Of DateTime)(Convert.ToDateTime(child.Attribute("StartTimeOffset").Value).ToUniversalTime)
                    Catch
                    End Try
                    Try
                        ' Same pairing and partial-failure behaviour for the deadline offset and
                        ' time.
                        settings.installTimeSettings.deadlineDateOffset = New Nullable(Of Integer)(Convert.ToInt32(child.Attribute("DeadlineDateOffset").Value))
                        settings.installTimeSettings.deadlineTimeOffset = New Nullable(Of DateTime)(Convert.ToDateTime(child.Attribute("DeadlineTimeOffset").Value).ToUniversalTime)
                    Catch
                    End Try

                    ' One reference time is taken, so start and deadline are compared against the
                    ' same moment.
                    Dim today As DateTime = Date.Now
                    Try
                        ' An absolute StartDate overrides the offset attributes when it is present
                        ' and later than now. The offset becomes the whole days until it, rounded
                        ' by CInt, and the time offset becomes the date itself. For example, a
                        ' start 10.6 days ahead gives 11, and 10.4 days gives 10. A past or
                        ' missing date keeps the offsets read above.
                        settings.installTimeSettings.startDateTime = New Nullable(Of DateTime)(Convert.ToDateTime(child.Attribute("StartDate").Value).ToUniversalTime)
                        If settings.installTimeSettings.startDateTime.Value > today Then
                            ' Make sure date is not in the past
                            settings.installTimeSettings.startDateOffset = New Nullable(Of Integer)(CInt(settings.installTimeSettings.startDateTime.Value.Subtract(today).TotalDays))
                            settings.installTimeSettings.startTimeOffset = New Nullable(Of DateTime)(settings.installTimeSettings.startDateTime.Value)
                        End If
                    Catch
                    End Try
                    Try
                        ' Same rule for Deadline. The writer saves only the resulting offsets, so
                        ' absolute start and deadline dates are not written back.
                        settings.installTimeSettings.deadlineDateTime = New Nullable(Of DateTime)(Convert.ToDateTime(child.Attribute("Deadline").Value).ToUniversalTime)
                        If settings.installTimeSettings.deadlineDateTime.Value > today Then
                            ' Make sure date is not in the past
                            settings.installTimeSettings.deadlineDateOffset = New Nullable(Of Integer)(CInt(settings.installTimeSettings.deadlineDateTime.Value.Subtract(today).TotalDays))
                            settings.installTimeSettings.deadlineTimeOffset = New Nullable(Of DateTime)(settings.installTimeSettings.deadlineDateTime.Value)
                        End If
                    Catch
                    End Try

            End Select
        Next
        Return settings
    End Function

    ''' <summary>
    ''' Builds one SelfUpdaterAction per recognized child: Registry, Service or Task. Any other name
    ''' logs a warning and adds nothing. Each child has its own Try, so a child with a missing
    ''' attribute is logged and skipped while the others are still read.
    ''' </summary>
    Public Shared Function GetSelfUpdaterActions(ByRef currentElement As XElement) As List(Of SelfUpdaterAction)
        Dim actions As New List(Of SelfUpdaterAction)
        For Each child In currentElement.Elements
            Try
                Dim newAction As SelfUpdaterAction = Nothing
                Select Case child.Name

                    Case "Registry"
                        ' A Registry child needs the Action, Key, Value and WOW6432Node
                        ' attributes, and a missing one makes .Value throw. Type is read only when
                        ' Action is exactly Update, compared case-sensitively.
                        Dim actionAttr = child.Attribute("Action")
                        Dim actionValue As String = actionAttr.Value
                        Dim keyAttr = child.Attribute("Key")
                        Dim keyValue As String = keyAttr.Value
                        Dim valueAttr = child.Attribute("Value")
                        Dim valueAttrValue As String = valueAttr.Value
                        Dim valueElement = child
                        ' The element's text, not its Value attribute, becomes the data argument;
                        ' both are passed to RegistryAction.
                        Dim valueValue As String = valueElement.Value
                        Dim wowAttr = child.Attribute("WOW6432Node")
                        ' CBool accepts True or False or numeric text, so "1" is read as True.
                        Dim wowValue As Boolean = CBool(wowAttr.Value)
                        Dim typeName As String = If(child.Attribute("Action").Value = "Update", child.Attribute("Type").Value, String.Empty)
                        newAction = New RegistryAction(actionValue, keyValue, valueAttrValue, valueValue, wowValue, typeName)
                        ' Writing the parsed values back normalizes WOW6432Node to True or False
                        ' text; for example, "1" becomes "True". The other writes store the
                        ' strings just read. Setting an element's Value replaces its child nodes
                        ' with a single text node.
                        wowAttr.Value = CStr(wowValue)
                        valueElement.Value = valueValue
                        valueAttr.Value = valueAttrValue
                        keyAttr.Value = keyValue
                        actionAttr.Value = actionValue

                    Case "Service"
                        Dim actionAttr = child.Attribute("Action") 'This is to get the the Attribute node
                        Dim actionVal As String = actionAttr.Value 'This is to get the value of this Attribute node
                        Dim serviceElement = child  'This is specifically to get the xeElement
                        Dim serviceVal As String = serviceElement.Value 'This is to get the value of this XeElement
                        newAction = New ServiceAction(actionVal, serviceVal)

                        'We do this at the end to reset the info we pulled out of the new copy back into the orignal object that was passed Byref
                        serviceElement.Value = serviceVal
                        actionAttr.Value = actionVal

                    Case "Task"
                        Dim actionAttr = child.Attribute("Action")
                        Dim actionValue = actionAttr.Value
                        Dim taskElement = child
                        Dim taskValue = taskElement.Value

                        ' A Task child needs only the Action attribute and the element text. The
                        ' values are written back the same way as for Registry and Service.
                        newAction = New TaskAction(actionValue, taskValue)

                        taskElement.Value = taskValue
                        actionAttr.Value = actionValue

                    Case Else
                        Logger.Write($"{My.Resources.Warning_UnknownSelfUpdaterAction} {child.Name}", Logger.Severity.Warning)
                End Select

                ' newAction stays Nothing for unknown names, so only recognized actions are added.
                If newAction IsNot Nothing Then
                    actions.Add(newAction)
                End If
            Catch ex As Exception
                Logger.Write($"{My.Resources.Err_SetSettingsFromXml} {ex.TargetSite} {ex.Message}", Logger.Severity.Errors)
            End Try
        Next
        Return actions
    End Function

    ''' <summary>
    ''' Same reading rule as GetCategories, used for both the SCCM admin and user category lists.
    ''' </summary>
    Private Shared Function GetSccmCategories(currentElement As XElement)
        Dim categories As List(Of String) = New List(Of String)
        For Each child In currentElement.Elements
            Try
                If (child.Name = "CategoryId") Then
                    categories.Add(child.Value)
                End If
            Catch ex As Exception
                Logger.WriteException("while getting Sccm Categories from xml settings file", ex, Logger.Severity.Errors)
            End Try
        Next
        Return categories
    End Function
#End Region

#Region "Write XML"

    ''' <summary>
    ''' Write this SearchPattern as a settings node to the passed xml writer
    ''' </summary>
    Public Sub WriteXmlFormattedPattern(ByRef writer As XmlWriter)

        ' Writes one SearchPattern element whose attributes and child names match what
        ' InitializePatternFromXml reads, so a pattern can be saved and reloaded.
        writer.WriteStartElement("SearchPattern")
        writer.WriteAttributeString("vendor", Vendor)
        writer.WriteAttributeString("product", Product)
        ' The excluded attribute is written only when true; the reader treats its absence as
        ' False.
        If Me.ExcludedFromAutoEnroll Then writer.WriteAttributeString("excluded", Me.ExcludedFromAutoEnroll.ToString)

        If Not String.IsNullOrEmpty(CustomName) Then writer.WriteElementString("CustomName", CustomName)

        ' For an excluded pattern everything below is skipped, so only vendor, product, excluded
        ' and CustomName are saved. On reload, the other settings take their defaults.
        If Not ExcludedFromAutoEnroll Then
            ' Include and Exclude are written even when empty. Reading an empty element back
            ' leaves String.Empty through the setters.
            writer.WriteElementString("Include", Me.Include)
            writer.WriteElementString("SqlSearchInclude", Me.SqlSearchInclude)
            writer.WriteElementString("Exclude", Me.Exclude)
            writer.WriteElementString("SqlSearchExclude", Me.SqlSearchExclude)
            writer.WriteElementString("SqlSearchTarget", Me.SqlSearchTarget.ToString())
            writer.WriteElementString("SqlSearchVersionInclude", Me.SqlSearchVersionInclude.ToString())
            writer.WriteElementString("RequirementArchitecture", Me.RequirementOSArchitecture.ToString())
            If Add32BitRequirement Then
                ' Presence-only markers are written as empty elements, because the reader sets the
                ' flag on the element's existence.
                writer.WriteElementString("Add32BitRequirement", String.Empty)
            End If
            If SkipRegistryKeyValidation Then
                writer.WriteElementString("SkipRegistryKeyValidation", String.Empty)
            End If
            If Not String.IsNullOrEmpty(Me.SilentUninstallArg) Then
                writer.WriteElementString("SilentUninstallArg", Me.SilentUninstallArg)
            End If
            If Me.UseUninstallString Then
                writer.WriteElementString("UseUninstallString", String.Empty)
            End If

            ' Every non-empty DisplayInfo is written, but the reader keeps each in turn at index
            ' 0, so only the last one written survives a reload.
            For Each displayInfoItem As DisplayInfo In Me.DisplayInfoCollection
                If (Not displayInfoItem.IsEmpty) Then
                    displayInfoItem.WriteXmlFormattedObject(writer)
                End If
            Next

            ' Always written, even when False, and parsed back with CBool.
            writer.WriteElementString("MetaData", Me.MetaData.ToString)

            If Not String.IsNullOrEmpty(Me.AdditionalArg) Then writer.WriteElementString("AdditionalArg", Me.AdditionalArg)

            ' When the recommended pre script is declined, only the empty Declined marker is
            ' written, so its path and argument are not saved. When it is accepted but no path is
            ' set, nothing is written.
            If IsRecommendedPreScriptAccepted Then
                If Not String.IsNullOrEmpty(Me.RecommendedPreScriptPath) Then
                    writer.WriteElementString("RecommendedPreScriptPath", Me.RecommendedPreScriptPath)
                    writer.WriteElementString("RecommendedPreScriptAbortOnFail", Me.RecommendedPreScriptSkipOnBadExit.ToString())
                    If Not String.IsNullOrEmpty(Me.RecommendedPreScriptArgument) Then writer.WriteElementString("RecommendedPreScriptArgument", Me.RecommendedPreScriptArgument)
                End If
            Else
                writer.WriteStartElement("RecommendedPreScriptDeclined")
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(Me.RequiredPreScriptPath) Then
                writer.WriteElementString("RequiredPreScriptPath", Me.RequiredPreScriptPath)
                writer.WriteElementString("RequiredPreScriptAbortOnFail", Me.RequiredPreScriptSkipOnBadExit.ToString())
                If Not String.IsNullOrEmpty(Me.RequiredPreScriptArgument) Then writer.WriteElementString("RequiredPreScriptArgument", Me.RequiredPreScriptArgument)
            End If

            ' PreCommand is written as a full element so that RunBeforeSkipOrKill can be attached
            ' as an attribute. The attribute is omitted when false, which the reader also treats
            ' as False.
            If Not String.IsNullOrEmpty(Me.PreCommand) Then
                writer.WriteStartElement("PreCommand")
                If RunPreScriptBeforeSkipOrKill Then writer.WriteAttributeString("RunBeforeSkipOrKill", Me.RunPreScriptBeforeSkipOrKill.ToString)

                writer.WriteValue(Me.PreCommand)
                writer.WriteEndElement()

                ' AbortOnPreScriptFail is saved only when a pre-command exists.
                writer.WriteElementString("AbortOnPreScriptFail", Me.AbortOnPreScriptFail.ToString)

                If Not String.IsNullOrEmpty(Me.PreCommandArgument) Then writer.WriteElementString("PreCommandArg", Me.PreCommandArgument)
            End If

            If IsRecommendedPostScriptAccepted Then
                If Not String.IsNullOrEmpty(Me.RecommendedPostScriptPath) Then
                    writer.WriteElementString("RecommendedPostScriptPath", Me.RecommendedPostScriptPath)
                    If Not String.IsNullOrEmpty(Me.RecommendedPostScriptArgument) Then writer.WriteElementString("RecommendedPostScriptArgument", Me.RecommendedPostScriptArgument)
                End If
            Else
                writer.WriteStartElement("RecommendedPostScriptDeclined")
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(Me.RequiredPostScriptPath) Then
                writer.WriteElementString("RequiredPostScriptPath", Me.RequiredPostScriptPath)
                If Not String.IsNullOrEmpty(Me.RequiredPostScriptArgument) Then writer.WriteElementString("RequiredPostScriptArgument", Me.RequiredPostScriptArgument)
            End If


            If Not String.IsNullOrEmpty(Me.PostCommand) Then
                writer.WriteElementString("PostCommand", Me.PostCommand)
                If Not String.IsNullOrEmpty(Me.PostCommandArgument) Then writer.WriteElementString("PostCommandArg", Me.PostCommandArgument)
            End If

            If Not String.IsNullOrEmpty(Me.SkipProcessList) Then writer.WriteElementString("SkipProcessList", Me.SkipProcessList)

            If Not String.IsNullOrEmpty(Me.KillProcessList) Then writer.WriteElementString("KillProcessList", Me.KillProcessList)

            If (Not String.IsNullOrEmpty(Me.ShortcutFileName)) Then writer.WriteElementString("ShortcutFileName", Me.ShortcutFileName)

            ' Each action writes its own element through WriteXmlFormattedAction inside one
            ' Self-Updater wrapper, which GetSelfUpdaterActions reads back.
            If Me.SelfUpdaterActions.Count <> 0 Then
                writer.WriteStartElement("Self-Updater")
                For Each selfUpdateAction As SelfUpdaterAction In Me.SelfUpdaterActions
                    selfUpdateAction.WriteXmlFormattedAction(writer)
                Next
                writer.WriteEndElement()
            End If

            ' Logging details are written only while logging is on. The element value is the fixed
            ' text True, and LoggingFolder is always included then, even at its default.
            If EnableLogging Then
                writer.WriteStartElement("EnableLogging")
                If PrefixInstallLog Then
                    writer.WriteAttributeString("prefixInstallLog", "True")
                End If
                writer.WriteValue("True")
                writer.WriteEndElement()
                If VerboseLogging Then writer.WriteElementString("VerboseLogging", "True")
                writer.WriteElementString("LoggingFolder", LoggingFolder)
                If Not String.IsNullOrEmpty(LoggingSwitch) Then writer.WriteElementString("LoggingSwitch", LoggingSwitch)
                If Not String.IsNullOrEmpty(FailedInstallLogFolder) Then writer.WriteElementString("FailedInstallLogFolder", FailedInstallLogFolder)
            End If

            If RecreateDetectionScript Then
                writer.WriteStartElement("RecreateDetectionScriptRequested")
                ' WriteValue on a Boolean writes lowercase true in XML form, which CBool still
                ' reads.
                writer.WriteValue(Me.RecreateDetectionScript)
                writer.WriteEndElement()
            End If

            If RepublishUpdate Then
                writer.WriteStartElement("RepublishRequested")
                ' Supersedes is always written here, so the reader's HasAttributes check finds it.
                writer.WriteAttributeString("Supersedes", Me.SupersedesOriginalUpdate.ToString())
                writer.WriteValue(Me.RepublishUpdate)
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(TransformFile) Then
                writer.WriteStartElement("TransformFile")
                If Not String.IsNullOrEmpty(CabTransformFile) Then writer.WriteAttributeString("CabFile", CabTransformFile)
                writer.WriteValue(TransformFile)
                writer.WriteEndElement()
            End If

            ' Files and folders are saved as File and Folder children. The reader ignores these
            ' child names and takes every child's text.
            If AdditionalFiles.Count > 0 Then
                writer.WriteStartElement("AdditionalFiles")
                For Each file As String In AdditionalFiles
                    writer.WriteElementString("File", file)
                Next
                writer.WriteEndElement()
            End If

            If AdditionalFolders.Count > 0 Then
                writer.WriteStartElement("AdditionalFolders")
                For Each folder As String In AdditionalFolders
                    writer.WriteElementString("Folder", folder)
                Next
                writer.WriteEndElement()
            End If

            ' These runtime and ConfigMgr settings are always written, as numbers or enum names.
            ' AllowUserInteraction uses CStr, giving True or False.
            writer.WriteElementString("EstimatedRuntime", EstimatedRuntime.ToString())
            writer.WriteElementString("MaxRuntime", MaxRuntime.ToString())
            writer.WriteElementString("AllowUserInteraction", CStr(ConfigMgrAllowUserInteraction))
            writer.WriteElementString("InstallationBehavior", AppInstallBehavior.ToString())
            writer.WriteElementString("LogonRequirement", ConfigMgrAppLogonRequirement.ToString())
            writer.WriteElementString("ProgramVisibility", ConfigMgrAppProgramVisibility.ToString())
            writer.WriteElementString("RestartBehavior", ConfigMgrAppRestartBehavior.ToString())
            writer.WriteElementString("SccmAppUpdateMode", SccmAppUpdateMode.ToString())

            ' Category lists use CategoryId children, which GetSccmCategories reads back after the
            ' reader clears the list.
            If SccmAdminCategories.Count > 0 Then
                writer.WriteStartElement("SccmAdminCategories")
                For Each CategoryId As String In SccmAdminCategories
                    writer.WriteElementString("CategoryId", CategoryId)
                Next
                writer.WriteEndElement()
            End If

            If SccmUserCategories.Count > 0 Then
                writer.WriteStartElement("SccmUserCategories")
                For Each CategoryId As String In SccmUserCategories
                    writer.WriteElementString("CategoryId", CategoryId)
                Next
                writer.WriteEndElement()
            End If

            If Not String.IsNullOrEmpty(SccmFolder) Then
                writer.WriteElementString("SccmFolder", SccmFolder)
            End If

            writer.WriteElementString("SetInstallBehavior", Me.SetInstallBehavior.ToString())

            If Me.IsFeatured Then
                writer.WriteElementString("IsFeatured", Me.IsFeatured.ToString())
            End If

            ' Intune sections are written only when non-empty. The readers leave these lists
            ' untouched when the elements are absent.
            If Me.IntuneAssignments.Items.Count > 0 Then
                WriteIntuneAssignments(writer, Me.IntuneAssignments)
            End If

            If Me.IntuneCategoryIDs.Count > 0 Then
                WriteCategories(writer, "IntuneCategoryIDs", Me.IntuneCategoryIDs)
            End If

            If Me.IntuneAppEspIDs.Count > 0 Then
                WriteEspIDs(writer, "IntuneAppEspIDs", Me.IntuneAppEspIDs)
            End If

            If Not String.IsNullOrEmpty(IntuneNamingConvention) Then
                writer.WriteElementString("IntuneNamingConvention", Me.IntuneNamingConvention)
            End If

        End If

        ' Closes the SearchPattern element in both the excluded and the full case.
        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes each assignment as an IntuneAssignment with an Intent attribute, a Target child and
    ''' an optional Settings child, the layout GetIntuneAssignment expects. For install times, only
    ''' offsets are saved, not absolute dates.
    ''' </summary>
    Friend Shared Sub WriteIntuneAssignments(ByRef writer As XmlWriter, ByRef assignments As MobileAppAssignmentCollection)
        writer.WriteStartElement("IntuneAssignments")
        For Each assignment In assignments.Items
            writer.WriteStartElement("IntuneAssignment")
            writer.WriteAttributeString("Intent", assignment.intent.ToString)
            writer.WriteStartElement("Target")
            writer.WriteAttributeString("Type", assignment.target.TargetType.ToString)
            ' GroupId is omitted when it is Nothing; the reader then leaves groupId at its
            ' default.
            If (Not assignment.target.groupId Is Nothing) Then writer.WriteAttributeString("GroupId", assignment.target.groupId.ToString)
            writer.WriteEndElement()
            If Not assignment.settings Is Nothing Then
                writer.WriteStartElement("Settings")
                writer.WriteAttributeString("Notifications", assignment.settings.notifications.ToString)
                If Not assignment.settings.restartSettings Is Nothing Then
                    writer.WriteStartElement("RestartSettings")
                    ' Countdown and Snooze are nested under the GracePeriod check, because the
                    ' reader ignores the whole restart block without GracePeriod. An empty
                    ' RestartSettings element is still written when GracePeriod has no value.
                    If assignment.settings.restartSettings.gracePeriodInMinutes.HasValue Then
                        writer.WriteAttributeString("GracePeriod", assignment.settings.restartSettings.gracePeriodInMinutes.ToString)
                        If assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes.HasValue Then
                            writer.WriteAttributeString("Countdown", assignment.settings.restartSettings.countdownDisplayBeforeRestartInMinutes.ToString)
                        End If
                        If assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes.HasValue Then
                            writer.WriteAttributeString("Snooze", assignment.settings.restartSettings.restartNotificationSnoozeDurationInMinutes.ToString)
                        End If
                    End If
                    writer.WriteEndElement()
                End If
                If Not assignment.settings.installTimeSettings Is Nothing Then
                    writer.WriteStartElement("InstallSettings")
                    ' UseLocalTime is always written, because the reader requires it outside any
                    ' Try.
                    writer.WriteAttributeString("UseLocalTime", assignment.settings.installTimeSettings.useLocalTime.ToString)
                    If assignment.settings.installTimeSettings.startDateOffset.HasValue Then
                        writer.WriteAttributeString("StartDateOffset", CStr(assignment.settings.installTimeSettings.startDateOffset.Value))
                        ' The time offset is written only alongside its date offset, in the "u"
                        ' universal sortable format ending in Z, which Convert.ToDateTime reads
                        ' back.
                        writer.WriteAttributeString("StartTimeOffset", String.Format("{0:u}", assignment.settings.installTimeSettings.startTimeOffset.Value))
                    End If
                    If assignment.settings.installTimeSettings.deadlineDateOffset.HasValue Then
                        writer.WriteAttributeString("DeadlineDateOffset", CStr(assignment.settings.installTimeSettings.deadlineDateOffset.Value))
                        writer.WriteAttributeString("DeadlineTimeOffset", String.Format("{0:u}", assignment.settings.installTimeSettings.deadlineTimeOffset.Value))
                    End If
                    writer.WriteEndElement()
                End If
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()

        Next
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' A shared writer for category-style lists: a named wrapper with one CategoryId child per
    ''' entry, the shape GetCategories and GetSccmCategories read.
    ''' </summary>
    Friend Shared Sub WriteCategories(writer As XmlWriter, elementName As String, categories As List(Of String))
        writer.WriteStartElement(elementName)
        For Each CategoryID As String In categories
            writer.WriteElementString("CategoryId", CategoryID)
        Next
        writer.WriteEndElement()
    End Sub


#End Region




    ''' <summary>
    ''' MemberwiseClone copies fields only, so the copy shares every list, DisplayInfoCollection and
    ''' IntuneAssignments with the original. Adding to a list through either object changes both,
    ''' while assigning a scalar property affects only one.
    ''' </summary>
    Public Function Copy() As SearchPattern
        Return DirectCast(Me.MemberwiseClone(), SearchPattern)
    End Function

    ''' <summary>
    ''' Joins vendor and product with a colon; for example, VendorA and ToolB give "VendorA:ToolB".
    ''' A Nothing part becomes an empty string in the result.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Vendor & ":" & Product
    End Function

End Class
