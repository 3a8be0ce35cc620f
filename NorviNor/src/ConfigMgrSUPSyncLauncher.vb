' Triggers a ConfigMgr SUP sync in one of two ways. One asks the SMS provider service and logs the
' outcome from its return code. The other drops an empty SELF.SYN marker file into a directory,
' normally the wsyncmgr.box inbox under the install directory read from the registry.
Imports System.IO
Imports Microsoft.Win32
Imports AlroRex.Services.Interfaces
Imports VellaRix
Imports My.Resources

Namespace NorviNor
Public Class ConfigMgrSUPSyncLauncher

    Public Shared Sub LaunchConfigMgrSUPSync(configMgrSmsProviderHelper As IConfigMgrService, isFullSync As Boolean)
        Dim retVal As Integer
        Try
            retVal = configMgrSmsProviderHelper.TriggerSupSyncNow(isFullSync)
            ' Only a return value of 0 counts as success; every other value is logged as a
            ' failure.
            If retVal = 0 Then
                Logger.Write($"{Resources.Info_SupSyncSuccess}", Logger.Severity.Information)
            Else
                Logger.Write($"{Resources.Err_SupSyncFail}", Logger.Severity.Errors)
            End If
        Catch ex As UnauthorizedAccessException
            ' Only access-denied errors are caught here; any other exception reaches the caller.
            Logger.WriteException("while trying to trigger SUP sync.", ex, Logger.Severity.Errors, "https://docs.vendor.example/permissions-required-in-sccm-for-base-installation-packages", False)
        End Try
    End Sub

    Private Shared Function GetSyncBoxPath() As String
        'Get SMS Install Dir
        Using localMachine = Registry.LocalMachine
            Using configMgrInstallSetup = localMachine.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup", False)
                ' A missing key yields an empty string, which CreateSynFile treats as an unknown
                ' directory.
                If configMgrInstallSetup Is Nothing Then
                    Logger.Write($"{Resources.Err_RegKeyNotFound} HKLM\SOFTWARE\Microsoft\SMS\Setup", Logger.Severity.Errors)
                    Return String.Empty
                Else
                    ' Example: an install directory of C:\SMS gives C:\SMS\inboxes\wsyncmgr.box.
                    Return Path.Combine(configMgrInstallSetup.GetValue("Installation Directory").ToString, "inboxes\wsyncmgr.box")
                End If
            End Using
        End Using

    End Function
    Public Shared Sub CreateSynFile(ByRef path As String)
        If Not String.IsNullOrEmpty(path) Then
            Dim fi As FileInfo
            Logger.Write($"{Resources.Info_SyncFilePath} {path}", Logger.Severity.Information)
            fi = New FileInfo(System.IO.Path.Combine(path, "SELF.SYN"))
            ' An existing marker is left as is, with only a warning.
            If Not fi.Exists Then
                ' Closing the writer at once leaves a zero-length file and frees the handle.
                fi.CreateText.Close()
                Logger.Write($"{Resources.Info_SyncFileCreated} {path}", Logger.Severity.Information)
            Else
                Logger.Write($"{Resources.Warning_SyncFileAlreadyExists} {path}", Logger.Severity.Warning)
            End If
        Else
            ' A null or empty path ends in an exception after this warning, so callers must handle
            ' it.
            Logger.Write($"{Resources.Warning_CantFindSmsInstallationDirectory}", Logger.Severity.Warning)
            Throw New FileNotFoundException(String.Empty, path)
        End If
    End Sub

End Class
End Namespace
