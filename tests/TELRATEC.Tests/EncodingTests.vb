' Checks query-string encoding in two modes: with parameters 0,0 values are plain UTF-8 Base64,
' and with -1,-1 they are scrambled. In both modes DecodeQueryString finds a key in the decoded
' text. The scrambled half restores 0,0 in its Finally, so later code sees the plain mode again.
Imports System.Text
Imports TELRATEC

''' <summary>Query-string encoding; Set_Encoding_Params is process-wide, so every case runs in this one class.</summary>
Public Class EncodingTests

    <Fact>
    Public Sub QueryStringsAreEncodedAndDecodedPlainAndScrambled()
        Utilities.Set_Encoding_Params(0, 0)
        Dim lPlain As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("SessionID=s1&UserID=42&DocID=7=x"))
        ' The full form puts value= in front of the Base64 of the UTF-8 bytes.
        Assert.Equal("value=" & lPlain, Utilities.EncodeQueryString("SessionID=s1&UserID=42&DocID=7=x"))
        Assert.Equal("42", Utilities.DecodeQueryString(lPlain, "userid"))
        ' Only the first = splits a pair, so the value stays 7=x. The #page=2 fragment is dropped
        ' before decoding.
        Assert.Equal("7=x", Utilities.DecodeQueryString(lPlain & "#page=2", "DocID"))
        Assert.Equal("", Utilities.DecodeQueryString(lPlain, "Missing"))
        ' Text after & is kept: the Base64 part decodes to Çağrı and &next=1 is appended
        ' unchanged. Input that is not Base64 gives an empty string.
        Assert.Equal("Çağrı&next=1", Utilities.Decode(Utilities.EncodeQueryString("Çağrı", False) & "&next=1"))
        Assert.Equal("", Utilities.Decode("@@not base64@@"))

        ' the viewer's chain: scrambling on, global-key encrypted values
        Utilities.Set_Encoding_Params(-1, -1)
        Try
            Dim lSession As String = Utilities.Encrypt_Global_Key("oturum-9")
            Dim lEncoded As String = Utilities.EncodeQueryString(lSession, False, False)
            ' Scrambling makes the output differ from the plain Base64 of the same text.
            Assert.NotEqual(Convert.ToBase64String(Encoding.UTF8.GetBytes(lSession)), lEncoded)
            Assert.Equal("oturum-9", Utilities.Decrypt_Global_Key(Utilities.Decode(lEncoded, False)))
            Dim lQuery As String = Utilities.EncodeQueryString("SessionID=" & lSession & "&UserID=" & Utilities.Encrypt_Global_Key("u5"), False)
            Assert.Equal("oturum-9", Utilities.Decrypt_Global_Key(Utilities.DecodeQueryString(lQuery, "SessionID", False)))
            Assert.Equal("u5", Utilities.Decrypt_Global_Key(Utilities.DecodeQueryString(lQuery, "UserID", False)))
            ' unscrambled input is still accepted while non-encrypted encodings are allowed
            Assert.Equal("42", Utilities.DecodeQueryString(lPlain, "UserID"))
            Assert.Equal("Çağrı", Utilities.Decode(Utilities.EncodeQueryString("Çağrı", False, True)))
        Finally
            Utilities.Set_Encoding_Params(0, 0)
        End Try
    End Sub

End Class
