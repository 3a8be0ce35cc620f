Public Class SmsProgam

    Public Sub New()
    End Sub

    ''' <summary>The command line used to call the setup program for this program.</summary>
    Public Property CommandLine As String = String.Empty

    ''' <summary>Description of the program.</summary>
    Public Property Comment As String = String.Empty

    ''' <summary>The coded bit fields that control the program.</summary>
    Public Property Flags As ProgramFlags = 152150017

    Public Property IsX64Only As Boolean = False

    ''' <summary>
    ''' The maximum time allowed (in minutes) for this program to run. The valid
    ''' range is 0 through 720 minutes.
    ''' </summary>
    Public Property MaxRunTime As UInt32 = 120

    ''' <summary>The text name of this program.</summary>
    Public Property Name As String = String.Empty

    ''' <summary>
    ''' Bit values, combined with Or.
    ''' </summary>
    Public Enum ProgramFlags
        AUTHORIZED_DYNAMIC_INSTALL = &H1 ' 1
        UNATTENDED = &H2000 ' 8192
        USERCONTEXT = &H4000 ' 16384
        ADMINRIGHTS = &H8000  ' 32768
        EVERYUSER = &H10000 ' 65536
        NOUSERLOGGEDIN = &H20000 ' 131072
        USEUNCPATH = &H100000 ' 1048576
        RUNMINIMIZED = &H400000 ' 4194304
        RUNMAXIMIZED = &H800000 ' 8388608
        HIDEWINDOW = &H1000000 ' 16777216
        ANY_PLATFORM = &H8000000 ' 134217728
    End Enum

    Public Sub AddAnyPlatformFlag()
        ' Setting the bit again has no further effect.
        Me.Flags = Me.Flags Or ProgramFlags.ANY_PLATFORM
    End Sub

    Public Sub RemoveAnyPlatformFlag()
        ' Clears only this bit and leaves the other flags as they are.
        Me.Flags = Me.Flags And Not ProgramFlags.ANY_PLATFORM
    End Sub

    ''' <summary>
    ''' The list instance is fixed. Callers add entries to it rather than replacing it.
    ''' </summary>
    Public ReadOnly Property SupportedOperatingSystems As New List(Of OSDetails)

End Class
