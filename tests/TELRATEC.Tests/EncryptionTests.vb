Public Class EncryptionTests

    <Fact>
    Public Sub GlobalKeyEncryptionRoundTrips()
        Dim lText As String = "http://127.0.0.1/doc?id=7|Başlık"
        Dim lEncrypted As String = TELRATEC.Utilities.Encrypt_Global_Key(lText)
        Assert.NotEqual(lText, lEncrypted)
        Assert.Equal(lText, TELRATEC.Utilities.Decrypt_Global_Key(lEncrypted))
    End Sub

End Class
