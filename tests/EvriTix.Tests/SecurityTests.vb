Public Class SecurityTests

    ''' <summary>A registry key of its own under HKLM, where the IRegistry calls of Security read and write.</summary>
    Private Class TestRegistry
        Inherits VelverenRegistry

        Public Sub New(key As String)
            MyBase.New(New Registry(key), PelbeFen.Enums.RegistryBaseKey.LocalMachine)
        End Sub
    End Class

    <Fact>
    Public Sub KeysRotateOnceAndRollBackToTheirBackups()
        Dim key = $"SOFTWARE\EvriTixTests\{Guid.NewGuid()}"
        Dim registry As New TestRegistry(key)
        Try
            Assert.Throws(Of InvalidOperationException)(Sub() Security.RollbackKeyRotation(registry))
            Dim privateKey = Security.GetPrivateKey(registry)
            Dim salt = Security.GetSalt(registry)
            Dim iv = Security.GetIvKey(registry)
            Assert.Equal(32, privateKey.Length)
            Assert.Equal(16, iv.Length)
            Assert.Equal(privateKey, Security.GetPrivateKey(registry))

            Assert.True(Security.RotateKeys(registry))
            Assert.NotEqual(privateKey, Security.GetPrivateKey(registry))
            Assert.False(Security.RotateKeys(registry))

            Security.RollbackKeyRotation(registry)
            Assert.Equal(privateKey, Security.GetPrivateKey(registry))
            Assert.Equal(salt, Security.GetSalt(registry))
            Assert.Equal(iv, Security.GetIvKey(registry))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub DigestsCompareContentAndCanIgnoreTrailingBytes()
        Dim first = Path.GetTempFileName()
        Dim second = Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(first, {1, 2, 3, 4, 5})
            IO.File.WriteAllBytes(second, {1, 2, 3, 9, 9})
            Assert.False(Security.DigestEqual(first, second))
            Assert.Equal(Security.GetDigest(first, 2), Security.GetDigest(second, 2))
            Assert.Equal(Security.GetDigest(first), Security.GetDigest(first, 0))
            Assert.False(Security.DigestEqual(first, first & ".missing"))
        Finally
            IO.File.Delete(first)
            IO.File.Delete(second)
        End Try
    End Sub
End Class
