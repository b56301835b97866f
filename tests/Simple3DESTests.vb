Public Class Simple3DESTests
    <Fact>
    Public Sub EncryptsWithTheKeyAndDecryptsOnlyWithIt()
        Dim encrypted As String = New Simple3DES("HDD-1").EncryptData("CPU" & vbLf & "BIOS")

        ' Triple DES, key and IV from SHA-1 hashes, over UTF-16 text, in Base64
        Assert.Equal("OF99+1pgWewKPXe/aKoXlek324JFp9GZ", encrypted)
        Assert.Equal("CPU" & vbLf & "BIOS", New Simple3DES("HDD-1").DecryptData(encrypted))
        Assert.ThrowsAny(Of CryptographicException)(Function() New Simple3DES("HDD-2").DecryptData(encrypted))
    End Sub
End Class
