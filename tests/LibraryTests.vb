Imports TEOShared

Public Class LibraryTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim encryption As New CEncryption
        Dim secret As String = encryption.Encrypt("pa$$word & more")
        Assert.NotEqual("pa$$word & more", secret)
        Assert.Equal("pa$$word & more", encryption.Decrypt(secret))
    End Sub

End Class
