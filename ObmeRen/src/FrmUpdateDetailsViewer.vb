' Shows one WSUS update and its companion SDP record as a read-only details dialog. The
' constructor only stores both objects and blanks and disables the link labels. The Shown event
' then calls DisplayUpdate, which copies fields into the controls and enables only the links that
' received a value. Link clicks open browser pages through a process launch; the digest link first
' turns the Base64 digest into lowercase hex to build a VirusTotal lookup address.
Imports System.Text
Imports Microsoft.UpdateServices.Administration
Imports TordeNia.Wsus
Imports CalteVan

Namespace ObmeRen
Public Class FrmUpdateDetailsViewer
#Region "Backing Fields"

    Private _displayedUpdate As WsusUpdateDto = Nothing
    Private _displayedSdp As SdpDto = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    ''' ByRef is only read here; both objects are stored as given with no checks, so a null argument
    ''' surfaces later as an error message when the form is shown.
    ''' </summary>
    Sub New(ByRef update As WsusUpdateDto, ByRef sdpDto As SdpDto)
        InitializeComponent()
        DisplayedUpdate = update
        DisplayedSdp = sdpDto

        ' Links start empty and disabled so that a missing URL leaves an inert label rather than a
        ' clickable blank.
        LnkLblAdditionalInfoUrl.Text = String.Empty
        LnkLblAdditionalInfoUrl.Enabled = False

        LnkLblSupportUrl.Text = String.Empty
        LnkLblSupportUrl.Enabled = False

        LnkLblUpdateState.Text = String.Empty
        LnkLblUpdateState.Enabled = False

        ' The digest label stays enabled; clicking it with an empty digest does nothing because
        ' the click handler checks for empty first.
        LnkLblDigest.Text = String.Empty
    End Sub

#End Region

#Region "Properties"

    Private Property DisplayedUpdate As WsusUpdateDto
        Get
            Return _displayedUpdate
        End Get
        Set(value As WsusUpdateDto)
            _displayedUpdate = value
        End Set
    End Property

    Private Property DisplayedSdp As SdpDto
        Get
            Return _displayedSdp
        End Get
        Set(value As SdpDto)
            _displayedSdp = value
        End Set
    End Property

#End Region

#Region "Methods"

    Private Sub DisplayUpdate()
        ' One Try covers every assignment, so the first failure, such as an empty InstallableItems
        ' list, stops the remaining fields and leaves them blank.
        Try
            TxtBxTitle.Text = DisplayedUpdate.Title

            LnkLblUpdateState.Text = DisplayedUpdate.State.ToString()
            LnkLblUpdateState.Enabled = True

            TxtBxUpdateID.Text = DisplayedUpdate.Id.UpdateId.ToString()

            TxtBxRevision.Text = DisplayedUpdate.Id.RevisionNumber

            TxtBxCreationDate.Text = DisplayedUpdate.CreationDate.ToString()
            TxtBxArrivalDate.Text = DisplayedUpdate.ArrivalDate.ToString()

            ChkBxIsApproved.Checked = DisplayedUpdate.IsApproved
            ChkBxIsDeclined.Checked = DisplayedUpdate.IsDeclined
            ChkBxIsSuperseded.Checked = DisplayedUpdate.IsSuperseded
            ' Expired is derived from the publication state rather than read from a flag.
            ChkBxIsExpired.Checked = (DisplayedUpdate.PublicationState = PublicationState.Expired)


            ' Only the first additional-information URL is shown, and only when the list exists
            ' and has items.
            If (DisplayedUpdate.AdditionalInformationUrls IsNot Nothing AndAlso
                DisplayedUpdate.AdditionalInformationUrls.Count > 0) Then
                LnkLblAdditionalInfoUrl.Text = DisplayedUpdate.AdditionalInformationUrls(0)
                LnkLblAdditionalInfoUrl.Enabled = True
            End If

            If (DisplayedSdp.SupportUrl IsNot Nothing) Then
                LnkLblSupportUrl.Text = DisplayedSdp.SupportUrl.OriginalString
                LnkLblSupportUrl.Enabled = True
            End If

            TxtBxDescription.Text = DisplayedUpdate.Description

            ' This assumes at least one installable item; both the filename and the digest come
            ' from the first one.
            TxtBxFilename.Text = DisplayedSdp.InstallableItems(0).OriginalSourceFile.FileName

            LnkLblDigest.Text = DisplayedSdp.InstallableItems(0).OriginalSourceFile.Digest

            TxtBxCommandLine.Text = DisplayedSdp.CommandLineArguments

            TxtBxClassification.Text = DisplayedUpdate.UpdateClassificationTitle

            TxtBxSeverity.Text = DisplayedUpdate.MsrcSeverity.ToString

            TxtBxCveIDs.Text = DisplayedSdp.CommonVulnerabilitiesIds

            BtnClose.Select()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Events"

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Setting DialogResult on a modal form closes it and returns OK to the caller.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub LnkLblUpdateState_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblUpdateState.LinkClicked
        ' This opens a fixed reference page on update states, whatever state is displayed.
        FrmSettings.StartNewProcess("https://docs.microsoft.com/en-us/previous-versions/windows/desktop/bb313592%28v%3dvs.85%29")
    End Sub

    Private Sub LnkLblAdditionalInfoUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblAdditionalInfoUrl.LinkClicked
        Try
            ' Launch failures are swallowed silently, unlike the digest link, which reports them.
            Process.Start(LnkLblAdditionalInfoUrl.Text)
        Catch
        End Try
    End Sub

    Private Sub LnkLblSupportUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblSupportUrl.LinkClicked
        Try
            Process.Start(LnkLblSupportUrl.Text)
        Catch
        End Try
    End Sub

    Private Sub LnkLblDigest_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblDigest.LinkClicked
        Try
            Dim linkDigest = DisplayedSdp.InstallableItems(0).OriginalSourceFile.Digest
            If (Not String.IsNullOrEmpty(linkDigest)) Then
                ' For example, the digest "AQL/" decodes to the bytes 01 02 FF, and the loop turns
                ' them into "0102ff", which is placed in the lookup address.
                Dim bytes As Byte() = Convert.FromBase64String(linkDigest)
                Dim builder As StringBuilder = New StringBuilder()

                For Each b As Byte In bytes
                    builder.Append(b.ToString("x2"))
                Next

                Dim virusTotalHash As String = builder.ToString()
                Process.Start(String.Format("https://www.virustotal.com/gui/file/{0}/details", virusTotalHash))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Filling happens on Shown rather than in the constructor, so any error message appears over
    ''' an already visible form.
    ''' </summary>
    Private Sub FrmUpdateDetailsViewer_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        DisplayUpdate()
    End Sub

#End Region
End Class
End Namespace
