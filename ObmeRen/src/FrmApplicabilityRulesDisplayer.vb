' Shows the applicability rules of a software update in a dialog, in readable form. The
' constructor copies the update title, stripping a fixed prefix, and then passes the first
' installable item's two rules through FormatRule. FormatRule breaks a rule into one tag per line
' and indents it by nesting. It runs each line through TranslateRule, which replaces known Windows
' Installer rule elements with descriptive labels. Holding Ctrl while turning the mouse wheel over
' either rule box zooms its font.
Imports VellaRix
Imports TordeNia.Wsus

Namespace ObmeRen

Public Class FrmApplicabilityRulesDisplayer
    ''' <summary>
    ''' Compared against the lowercased title, so it must stay all lowercase to ever match.
    ''' </summary>
    Private Const _prependString = "baseinstallonlynotforupdating_"

    Public Sub New(ByRef sdp As SdpDto)
        InitializeComponent()

        Try
            If sdp.Title.ToLower.StartsWith(_prependString) Then
                ' The prefix is cut from the original title, so case is kept, e.g.
                ' "BaseInstallOnlyNotForUpdating_Foo" becomes "Foo".
                TxtBxUpdateTitle.Text = sdp.Title.Substring(_prependString.Length)
            Else
                TxtBxUpdateTitle.Text = sdp.Title
            End If

            ' Only the first installable item is shown. A missing item or rule throws, the empty
            ' Catch swallows it, and any boxes not yet filled stay as the designer left them.
            TxtBxIsInstalledRule.Text = FormatRule(sdp.InstallableItems.Item(0).IsInstalledApplicabilityRule)
            TxtBxIsInstallableRule.Text = FormatRule(sdp.InstallableItems.Item(0).IsInstallableApplicabilityRule)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the rule for user consumption in a winform
    ''' </summary>
    ''' <param name="unformattedRule">The raw string as it comes from the DB</param>
    Public Shared Function FormatRule(ByRef unformattedRule As String) As String
        Dim formattedRule As String = String.Empty
        Try
            ' A line break goes in after every '>', and empty pieces are dropped, so
            ' "<lar:And><a/></lar:And>" becomes three entries: "<lar:And>", "<a/>" and
            ' "</lar:And>".
            Dim rulesArray() As String = unformattedRule.Replace(">", String.Format(">{0}", Constants.vbCrLf)).Split(New String() {Constants.vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim indentation As Integer = 0
            For Each subRule In rulesArray
                If subRule.ToLower.StartsWith("</lar:") Then indentation -= 2 'Due to the order in which we shift 1), add the line 2), we must pre-emptively shift left on a closing tag
                ' If closing tags outnumber openings, indentation goes negative and New String
                ' throws. The Catch then logs the error and returns the raw rule.
                formattedRule += New String(" "c, indentation) + TranslateRule(subRule) + Constants.vbCrLf
                If subRule.ToLower.StartsWith("<lar:") Then indentation += 2
            Next
            ' Drops the final two-character CRLF so the text box shows no trailing blank line.
            If formattedRule.EndsWith(Constants.vbCrLf) Then formattedRule = formattedRule.Substring(0, formattedRule.Length - 2)
        Catch ex As Exception
            Logger.Write(ex.Message, VellaRix.Logger.Severity.Errors)
            Return unformattedRule
        End Try

        Return formattedRule
    End Function

    ''' <summary>
    ''' Checks run in order and the first match wins. A match replaces text in the lowercased copy,
    ''' so translated lines come back in lowercase.
    ''' </summary>
    Public Shared Function TranslateRule(ByVal rule As String) As String
        Dim translatedRule As String
        Dim loweredRule As String = rule.ToLower()

        If loweredRule.Contains("<msiar:msipatchinstallable") Then
            translatedRule = loweredRule.Replace("<msiar:msipatchinstallable />", "<WSUS Generated MSP Installable Rule/>")
        ElseIf loweredRule.Contains("<msiar:msipatchinstalled") AndAlso Not loweredRule.Contains("<msiar:msipatchinstalledforproduct") Then
            ' Only the exact self-closing form " />" is replaced. Other spellings match the branch
            ' but come back merely lowercased.
            translatedRule = loweredRule.Replace("<msiar:msipatchinstalled />", "<WSUS Generated MSP Installed Rule/>")

        ElseIf loweredRule.Contains("<msiar:msiapplicationinstallable") Then
            translatedRule = loweredRule.Replace("<msiar:msiapplicationinstallable />", "<WSUS Generated MSI Installable Rule/>")
        ElseIf loweredRule.Contains("<msiar:msiapplicationinstalled") Then
            translatedRule = loweredRule.Replace("<msiar:msiapplicationinstalled />", "<WSUS Generated MSI Installed Rule/>")

        ElseIf loweredRule.Contains("<msiar:msiproductinstalled") Then
            ' These element-carrying-attribute cases replace only the element name, so their
            ' attributes stay on the line.
            translatedRule = loweredRule.Replace("<msiar:msiproductinstalled", "<WSUS Generated MSI Product Installed Rule")
        ElseIf loweredRule.Contains("<msiar:msifeatureinstalledforproduct") Then
            translatedRule = loweredRule.Replace("<msiar:msifeatureinstalledforproduct", "<WSUS Generated MSI Feature Installed For Product Rule")
        ElseIf loweredRule.Contains("<msiar:msicomponentinstalledforproduct") Then
            translatedRule = loweredRule.Replace("<msiar:msicomponentinstalledforproduct", "<WSUS Generated MSI Component Installed For Product Rule")
        ElseIf loweredRule.Contains("<msiar:msipatchinstalledforproduct") Then
            translatedRule = loweredRule.Replace("<msiar:msipatchinstalledforproduct", "<WSUS Generated MSP Installed For Product Rule")

        ElseIf loweredRule.Contains("<msiar:msipatchsuperseded") Then
            translatedRule = loweredRule.Replace("<msiar:msipatchsuperseded />", "<WSUS Generated MSP Superseded Rule/>")
        ElseIf loweredRule.Contains("<msiar:msiapplicationsuperseded") Then
            translatedRule = loweredRule.Replace("<msiar:msiapplicationsuperseded />", "<WSUS Generated MSI Superseded Rule/>")
        Else
            ' Lines with no known element are returned in their original casing.
            translatedRule = rule
        End If
        Return translatedRule
    End Function

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Setting DialogResult on a modally shown form closes it.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub TxtBxIsInstalledRule_MouseWheel(sender As Object, e As MouseEventArgs) Handles TxtBxIsInstallableRule.MouseWheel, TxtBxIsInstalledRule.MouseWheel
        Try
            If ModifierKeys.HasFlag(Keys.Control) Then
                ' One standard wheel notch (Delta 120) changes the size by one point. The result
                ' is clamped to 8–15, e.g. 14.5 + 1 becomes 15.
                Dim increment As Double = e.Delta / 120
                Dim target = DirectCast(sender, TextBox)
                target.Font = New Font(target.Font.FontFamily, CSng(Math.Max(8, Math.Min(target.Font.Size + increment, 15))))
            End If
        Catch
        End Try
    End Sub
End Class

End Namespace
