Public Class EncryptionTests

    <Fact>
    Public Sub GlobalKeyEncryptionRoundTrips()
        Dim lText As String = "http://127.0.0.1/doc?id=7|Başlık"
        Dim lEncrypted As String = TELRATEC.Utilities.Encrypt_Global_Key(lText)
        Assert.NotEqual(lText, lEncrypted)
        Assert.Equal(lText, TELRATEC.Utilities.Decrypt_Global_Key(lEncrypted))
    End Sub

    <Fact>
    Public Sub DocumentEncryptedUnderTicketKeyDecryptsInMemory()
        Dim lKey As String = "ticket-key-0123456789"
        Dim lPdf As Byte() = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 minimal document body %%EOF")
        Dim lEnc As Byte() = TELRATEC.Utilities.Encrypt(lPdf, lPdf.Length, TELRATEC.Utilities.Encrypt_Global_Key(lKey))
        Dim lOut As Byte() = Nothing
        Assert.True(New TELRATEC.TELRATECEncryption().DecryptFile_InMemory(New MemoryStream(lEnc), lOut, lKey))
        Assert.Equal(lPdf, lOut)
        ' another key or a weak (short) key is refused
        Assert.False(TELRATEC.TELRATECEncryption.DecryptFile_InMemory(New MemoryStream(lEnc), lOut, "another-key-98765"))
        Assert.False(TELRATEC.TELRATECEncryption.DecryptFile_InMemory(New MemoryStream(lEnc), lOut, "short"))
    End Sub

End Class
