' Shows installed certificates in a grid with a checkbox column, lets the user tick one, and
' exposes the ticked row's expiry, store, thumbprint and serial number. The constructor fills the
' grid, preselects the row matching a given thumbprint and store, and sets the OK button's state.
' The click and space-key handlers clear every box before ticking a new one. Each handler then
' re-runs ValidateUserInput, so OK is enabled only while some row is ticked.
Imports System.Security.Cryptography.X509Certificates

Public Class FrmCertificateChooser

    Public Sub New(ByVal certificates As List(Of InstalledCertificate), ByVal selectedCertificateThumbprint As String, ByVal storeName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DisplayCertificates(certificates, selectedCertificateThumbprint, storeName)
        ' Run once after filling, so OK starts enabled only if the given thumbprint and store
        ' matched a row.
        ValidateUserInput()
        ' Gives the grid keyboard focus so the space key in DgvCertificate_KeyPress works without
        ' a click first.
        DgvCertificate.Select()

    End Sub

    ''' <summary>
    ''' Returns the ValidUntil (NotAfter) value of the first ticked row; if nothing is ticked it
    ''' returns the current time instead of failing.
    ''' </summary>
    Public ReadOnly Property SelectedCertificateExpirationdate() As DateTime
        Get
            For Each row As DataGridViewRow In DgvCertificate.Rows
                If row.Cells("Selected").Value = True Then
                    Return Convert.ToDateTime(row.Cells("ValidUntil").Value)
                End If
            Next
            Return DateTime.Now
        End Get
    End Property

    ''' <summary>
    ''' Falls back to "My" when no row is ticked, the same default InstalledCertificate uses for a
    ''' blank store name.
    ''' </summary>
    Public ReadOnly Property SelectedCertificateStoreName() As String
        Get
            For Each row As DataGridViewRow In DgvCertificate.Rows
                If row.Cells("Selected").Value = True Then
                    Return CStr(row.Cells("StoreName").Value)
                End If
            Next
            Return "My"
        End Get
    End Property

    ''' <summary>
    ''' An empty string here means no row is ticked.
    ''' </summary>
    Public ReadOnly Property SelectedCertificateThumbprint() As String
        Get
            For Each row As DataGridViewRow In DgvCertificate.Rows
                If row.Cells("Selected").Value = True Then
                    Return CStr(row.Cells("Thumbprint").Value)
                End If
            Next
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property SelectedCertificateSerialNumber() As String
        Get
            For Each row As DataGridViewRow In DgvCertificate.Rows
                If row.Cells("Selected").Value = True Then
                    Return CStr(row.Cells("SerialNumber").Value)
                End If
            Next
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Clears and rebuilds the grid with one row per entry, so calling it again does not duplicate
    ''' rows. A row is pre-ticked only when its thumbprint equals the given one case-sensitively and
    ''' its store equals the given store ignoring case; for example, store "my" matches "My".
    ''' </summary>
    Private Sub DisplayCertificates(ByVal certificates As List(Of InstalledCertificate), ByVal selectedCertificateThumbprint As String, ByVal storeName As String)
        ' Any exception is swallowed, leaving whatever rows were added before it in the grid.
        Try
            DgvCertificate.Rows.Clear()
            For Each certificate As InstalledCertificate In certificates
                Dim rowIndex As Integer = DgvCertificate.Rows.Add
                DgvCertificate.Rows.Item(rowIndex).Cells("Selected").Value = (String.Compare(certificate.Certificate.Thumbprint, selectedCertificateThumbprint) = 0 AndAlso String.Compare(certificate.StoreName, storeName, True) = 0)
                DgvCertificate.Rows.Item(rowIndex).Cells("Issuer").Value = certificate.Certificate.Issuer
                DgvCertificate.Rows.Item(rowIndex).Cells("Subject").Value = certificate.Certificate.Subject
                DgvCertificate.Rows.Item(rowIndex).Cells("ValidFrom").Value = certificate.Certificate.NotBefore
                DgvCertificate.Rows.Item(rowIndex).Cells("ValidUntil").Value = certificate.Certificate.NotAfter
                DgvCertificate.Rows.Item(rowIndex).Cells("FriendlyName").Value = certificate.Certificate.FriendlyName
                DgvCertificate.Rows.Item(rowIndex).Cells("Thumbprint").Value = certificate.Certificate.Thumbprint
                DgvCertificate.Rows.Item(rowIndex).Cells("StoreName").Value = certificate.StoreName
                DgvCertificate.Rows.Item(rowIndex).Cells("SerialNumber").Value = certificate.Certificate.SerialNumber
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The click and key handlers call this before ticking a row, so a new choice replaces the
    ''' previous one.
    ''' </summary>
    Private Sub UnselectAllCertificate()
        For Each row As DataGridViewRow In DgvCertificate.Rows
            row.Cells("Selected").Value = False
        Next
        ValidateUserInput()
    End Sub

    ''' <summary>
    ''' Scans the rows and stops at the first ticked one; OK is enabled only if such a row exists.
    ''' </summary>
    Private Sub ValidateUserInput()
        Dim IsRowSelected As Boolean = False
        For Each row As DataGridViewRow In DgvCertificate.Rows
            If row.Cells("Selected").Value = True Then
                IsRowSelected = True
                Exit For
            End If
        Next
        BtnOk.Enabled = IsRowSelected
    End Sub

    ''' <summary>
    ''' Space toggles the tick on the highlighted row, the same way a click on the checkbox column
    ''' does; every other key only refreshes OK.
    ''' </summary>
    Private Sub DgvCertificate_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvCertificate.KeyPress
        If e.KeyChar = " " Then
            If DgvCertificate.SelectedRows IsNot Nothing AndAlso DgvCertificate.SelectedRows.Count > 0 Then
                If DgvCertificate.SelectedRows(0).Cells("Selected").Value = True Then
                    DgvCertificate.SelectedRows(0).Cells("Selected").Value = False
                Else
                    UnselectAllCertificate()
                    DgvCertificate.SelectedRows(0).Cells("Selected").Value = True
                End If
            End If
        End If
        ValidateUserInput()
    End Sub

    Private Sub DgvCertificate_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvCertificate.CellMouseClick

        Try
            ' Only clicks in the Selected column change ticks. Clicking a ticked box unticks it;
            ' otherwise all boxes are cleared and this row is ticked. Exceptions, such as from a
            ' header row index of -1, are swallowed.
            If e.ColumnIndex = DgvCertificate.Columns.Item("Selected").Index Then
                If DgvCertificate.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = True Then
                    DgvCertificate.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = False
                Else
                    UnselectAllCertificate()
                    DgvCertificate.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = True
                End If
            End If
        Catch

        End Try
        ValidateUserInput()
    End Sub

    ''' <summary>
    ''' Double-clicking a ticked row unticks it. Double-clicking an unticked row does not tick it;
    ''' instead it looks the certificate up again by thumbprint and store through CertManager and
    ''' displays it if found.
    ''' </summary>
    Private Sub DgvCertificate_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvCertificate.CellDoubleClick
        Try
            If DgvCertificate.Rows(e.RowIndex).Cells("Selected").Value = True Then
                DgvCertificate.Rows(e.RowIndex).Cells("Selected").Value = False
            Else
                Dim certificate As X509Certificate2 = CertManager.GetCertificate(CStr(DgvCertificate.Rows(e.RowIndex).Cells("Thumbprint").Value), CStr(DgvCertificate.Rows(e.RowIndex).Cells("StoreName").Value))
                If certificate IsNot Nothing Then
                    CertManager.DisplayCertificate(certificate)
                End If
            End If
        Catch

        End Try
        ValidateUserInput()

    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Setting DialogResult closes a form shown with ShowDialog and reports which button was
        ' pressed.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

End Class
