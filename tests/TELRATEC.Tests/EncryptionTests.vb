''' <summary>
''' Encrypts a small PDF-like byte array with Encrypt under a key that has been through
''' Encrypt_Global_Key. DecryptFile_InMemory, given the raw key, must return the same bytes, and it
''' must return False for a different key or a short one.
''' </summary>
Public Class EncryptionTests

    <Fact>
    Public Sub DocumentEncryptedUnderTicketKeyDecryptsInMemory()
        Dim lKey As String = "ticket-key-0123456789"
        Dim lPdf As Byte() = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 minimal document body %%EOF")
        Dim lEnc As Byte() = Utilities.Encrypt(lPdf, lPdf.Length, Utilities.Encrypt_Global_Key(lKey))
        Dim lOut As Byte() = Nothing
        Assert.True(New TELRATECEncryption().DecryptFile_InMemory(New MemoryStream(lEnc), lOut, lKey))
        Assert.Equal(lPdf, lOut)
        ' another key or a weak (short) key is refused
        Assert.False(TELRATECEncryption.DecryptFile_InMemory(New MemoryStream(lEnc), lOut, "another-key-98765"))
        Assert.False(TELRATECEncryption.DecryptFile_InMemory(New MemoryStream(lEnc), lOut, "short"))
    End Sub

End Class
