' Dialog for choosing a maximum runtime and an estimated runtime with two numeric inputs. The
' constructor clamps the passed values into fixed ranges, and the links reset either input to its
' default. OK and Cancel set the dialog result, which closes the modal form. Callers then read the
' choices back through the properties.
Namespace ObmeRen
Public Class FrmRuntimeChooser

#Region "Constructors"
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal maxRuntime As Integer, ByVal estimatedRuntime As Integer)
        InitializeComponent()
        ' Clamp into [floor, ceiling]: 1000 gives Min(720, 1000) = 720, then Max(720, 15) = 720,
        ' while 5 gives Min(720, 5) = 5, then Max(5, 15) = 15.
        nupMaxRuntime.Value = Math.Max(Math.Min(_maxRunTimeCeilingValue, maxRuntime), _maxRunTimeFlooringValue)
        nupEstimatedRuntime.Value = Math.Max(Math.Min(_estimatedTimeCeilingValue, estimatedRuntime), _estimatedTimeFlooringValue)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property MaxRuntime() As Integer
        Get
            ' The control holds a Decimal, and Convert.ToInt32 rounds it to the nearest integer,
            ' with ties going to the even value.
            Return Convert.ToInt32(nupMaxRuntime.Value)
        End Get
    End Property
    Public ReadOnly Property EstimatedRuntime() As Integer
        Get
            Return Convert.ToInt32(nupEstimatedRuntime.Value)
        End Get
    End Property
#End Region

#Region "Constants"

    Public Const _maxRunTimeCeilingValue As Integer = 720
    Public Const _maxRunTimeFlooringValue As Integer = 15
    Public Const _estimatedTimeCeilingValue As Integer = 32767
    Public Const _estimatedTimeFlooringValue As Integer = 0
    ''' <summary>
    ''' Shared defaults used by both reset links and by IsDefaultValues.
    ''' </summary>
    Public Shared ReadOnly DefaultEstimatedRuntime = 5
    Public Shared ReadOnly DefaultMaxRuntime = 120

#End Region

#Region "Functions"
    ''' <summary>
    ''' True only when both inputs currently equal the defaults, 120 and 5.
    ''' </summary>
    Public Function IsDefaultValues() As Boolean
        Return (MaxRuntime = DefaultMaxRuntime AndAlso EstimatedRuntime = DefaultEstimatedRuntime)
    End Function
#End Region

#Region "EventHandlers"

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub lnkMaxRuntime_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkMaxRuntime.LinkClicked
        nupMaxRuntime.Value = DefaultMaxRuntime
    End Sub

    Private Sub lnkEstimatedRuntime_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkEstimatedRuntime.LinkClicked
        nupEstimatedRuntime.Value = DefaultEstimatedRuntime
    End Sub

#End Region

End Class

End Namespace
