''' <summary>
''' The crypt32.dll functions that read the signed message of a signed file and close its handles.
''' </summary>
Friend NotInheritable Class WinCrypt

    Private Sub New()
    End Sub

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CryptQueryObject(dwObjectType As Integer, pvObject As IntPtr, dwExpectedContentTypeFlags As Integer,
                                            dwExpectedFormatTypeFlags As Integer, dwFlags As Integer,
                                            ByRef pdwMsgAndCertEncodingType As Integer, ByRef pdwContentType As Integer,
                                            ByRef pdwFormatType As Integer, ByRef phCertStore As IntPtr, ByRef phMsg As IntPtr,
                                            ByRef ppvContext As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CryptMsgGetParam(hCryptMsg As IntPtr, dwParamType As Integer, dwIndex As Integer,
                                            pvData As IntPtr, ByRef pcbData As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CryptMsgGetParam(hCryptMsg As IntPtr, dwParamType As Integer, dwIndex As Integer,
                                            <Out> pvData As Byte(), ByRef pcbData As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CryptMsgClose(hCryptMsg As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CertCloseStore(hCertStore As IntPtr, dwFlags As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

End Class
