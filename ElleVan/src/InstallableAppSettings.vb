' Keeps one package's settings in a Package.xml file inside a given folder. The constructor loads
' the file, and Save writes the settings back to it. CommandLine holds parameters separated by the
' ÿ character. ParseCommandLine splits it, GetMainFile reads the /MainFile= value, and
' UpdateMainFile replaces or appends that parameter in place, so the other parameters keep their
' order.
Imports System.IO
Imports System.Security
Imports System.Text

Public Class InstallableAppSettings
    ''' <summary>
    ''' Prefix of the parameter that names the main file. Every comparison against it ignores case.
    ''' </summary>
    Private Const _mainFileArg As String = "/MainFile="

    Public Sub New(ByVal folderPath As String)
        ' FolderPath holds the full path of Package.xml, not the folder. It must be set before the
        ' Save call below, which writes to it.
        Me._FolderPath = Path.Combine(folderPath, "Package.xml")
        ' A missing file is first written with the empty default values, so the read below always
        ' finds a file.
        If Not File.Exists(Me.FolderPath) Then Me.Save()
        Dim xmlDoc As XDocument
        Using reader As New StreamReader(Me.FolderPath, Encoding.UTF8)
            xmlDoc = XDocument.Load(reader)
            For Each node As XNode In xmlDoc.Root.Nodes
                If node.NodeType = Xml.XmlNodeType.Element Then
                    Dim element As XElement = TryCast(node, XElement)
                    ' Only elements with content are read, except the UseUninstallString flag. Unknown
                    ' names are ignored and leave the defaults in place.
                    If element IsNot Nothing AndAlso (Not element.IsEmpty OrElse element.Name = "UseUninstallString") Then
                        Select Case element.Name
                            Case "VendorName"
                                Me.VendorName = element.Value
                            Case "ProductName"
                                Me.ProductName = element.Value
                            Case "CommandLine"
                                Me.CommandLine = element.Value
                            Case "PackageID"
                                Me.PackageID = element.Value
                            Case "AppNameFilter"
                                Me.ApplicationNameFilter = element.Value
                            Case "AppNameExclude"
                                Me.ApplicationNameExclude = element.Value
                            Case "AppVersionFilter"
                                Me.ApplicationVersionFilter = element.Value
                            Case "SilentUninstallArg"
                                Me.SilentUninstallArg = element.Value
                            Case "UseUninstallString"
                                ' The element's presence alone sets the flag, because Save writes
                                ' it as a self-closing element with no value. If it is absent, the
                                ' flag stays False.
                                Me.UseUninstallString = True
                        End Select
                    End If
                End If
            Next
        End Using
    End Sub

    Public Property ApplicationNameFilter As String = String.Empty
    Public Property ApplicationNameExclude As String = String.Empty
    Public Property ApplicationVersionFilter As String = String.Empty
    Public Property CommandLine As String = String.Empty
    Public Property PackageID As String = String.Empty
    Public ReadOnly Property FolderPath As String = String.Empty
    Public Property ProductName As String = String.Empty
    Public Property SilentUninstallArg As String = String.Empty
    ''' <summary>Use the Product Code as Uninstall String</summary>
    Public Property UseUninstallString As Boolean = False
    Public Property VendorName As String = String.Empty

    ''' <summary>
    ''' Trims surrounding double quotes from each parameter and returns the text after the first
    ''' /MainFile= match, or an empty string if there is none. For example,
    ''' setup.exeÿ"/MainFile=app.msi" yields app.msi.
    ''' </summary>
    Public Shared Function GetMainFile(ByVal commandLine As String) As String
        Dim params() As String = ParseCommandLine(commandLine)
        For Each param As String In params
            Dim Args As String = param.Trim(Chr(34))
            If Args.ToLower.StartsWith(_mainFileArg.ToLower) Then Return Args.Substring(_mainFileArg.Length)
        Next
        Return String.Empty
    End Function

    Public Shared Function ParseCommandLine(ByVal commandLine As String) As String()
        ' Both Chr(255) and the ÿ literal act as separators. Empty entries are dropped, so
        ' repeated or trailing separators produce no blank parameters.
        Return commandLine.Split(New Char() {Chr(255), "ÿ"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Rewrites the whole file from the current properties. VendorName, ProductName, CommandLine
    ''' and PackageID are always written, the filters and SilentUninstallArg only when non-empty,
    ''' and UseUninstallString only when True.
    ''' </summary>
    Public Sub Save()
        Using writer As New StreamWriter(Me.FolderPath, False, Encoding.UTF8)
            writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
            writer.WriteLine("<Package>")
            ' SecurityElement.Escape replaces XML special characters such as < and &, and
            ' XDocument.Load in the constructor turns them back, so values survive a save and
            ' reload.
            writer.WriteLine(String.Format("<VendorName>{0}</VendorName>", SecurityElement.Escape(Me.VendorName)))
            writer.WriteLine(String.Format("<ProductName>{0}</ProductName>", SecurityElement.Escape(Me.ProductName)))
            If Not String.IsNullOrEmpty(Me.ApplicationNameFilter) Then
                writer.WriteLine(String.Format("<AppNameFilter>{0}</AppNameFilter>", SecurityElement.Escape(Me.ApplicationNameFilter)))
            End If
            If Not String.IsNullOrEmpty(Me.ApplicationNameExclude) Then
                writer.WriteLine(String.Format("<AppNameExclude>{0}</AppNameExclude>", SecurityElement.Escape(Me.ApplicationNameExclude)))
            End If
            If Not String.IsNullOrEmpty(Me.ApplicationVersionFilter) Then
                writer.WriteLine(String.Format("<AppVersionFilter>{0}</AppVersionFilter>", SecurityElement.Escape(Me.ApplicationVersionFilter)))
            End If
            If Not String.IsNullOrEmpty(Me.SilentUninstallArg) Then
                writer.WriteLine(String.Format("<SilentUninstallArg>{0}</SilentUninstallArg>", SecurityElement.Escape(Me.SilentUninstallArg)))
            End If
            If Me.UseUninstallString Then
                writer.WriteLine("<UseUninstallString />")
            End If
            writer.WriteLine(String.Format("<CommandLine>{0}</CommandLine>", SecurityElement.Escape(Me.CommandLine)))
            writer.WriteLine(String.Format("<PackageID>{0}</PackageID>", SecurityElement.Escape(Me.PackageID)))
            writer.WriteLine("</Package>")
            writer.Flush()
            writer.Close()
        End Using
    End Sub

    Public Sub UpdateMainFile(ByVal newMainFile As String)
        ' Rebuilds the current parameter text from the parsed main file so that its position in
        ' the raw command line can be found.
        Dim oldArg As String = _mainFileArg & InstallableAppSettings.GetMainFile(Me.CommandLine)
        Dim newArg As String = _mainFileArg & newMainFile
        Dim index As Integer = Me.CommandLine.ToLower.IndexOf(oldArg.ToLower)
        If index < 0 Then
            ' No main-file argument yet, so it is added as a new parameter.
            Me.CommandLine = If(String.IsNullOrEmpty(Me.CommandLine), newArg, Me.CommandLine & "ÿ" & newArg)
        ElseIf index = 0 Then
            ' When the parameter comes first, the old text is cut off and the new text is
            ' prepended, so /MainFile=a.msiÿx becomes /MainFile=b.msiÿx.
            Me.CommandLine = Me.CommandLine.Substring(oldArg.Length)
            Me.CommandLine = newArg & Me.CommandLine
        Else
            ' Removes the old parameter, then inserts the new one at the same index. For
            ' setup.exeÿ/MainFile=a.msi, oldArg is 15 characters long at index 10, the first step
            ' leaves setup.exeÿ, and the second gives setup.exeÿ/MainFile=b.msi.
            Me.CommandLine = Me.CommandLine.Substring(0, index) & Me.CommandLine.Substring(index + oldArg.Length, Me.CommandLine.Length - index - oldArg.Length)
            Me.CommandLine = Me.CommandLine.Substring(0, index) & newArg & Me.CommandLine.Substring(index)
        End If
    End Sub

End Class
