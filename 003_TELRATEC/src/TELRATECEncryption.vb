Imports System.IO

''' <summary>
''' Decrypts a document received by the viewer. The caller passes the plain (already decrypted) key;
''' the bytes are decrypted with Utilities.Decrypt, the inverse of Utilities.Encrypt under that key.
''' </summary>
Public Class TELRATECEncryption

    Public Shared Function DecryptFile_InMemory(ByVal pInput As MemoryStream, ByRef pOutput As Byte(), ByVal pKey As String) As Boolean
        Try
            pOutput = Utilities.Decrypt(pInput.ToArray(), CInt(pInput.Length), Utilities.Encrypt_Global_Key(pKey))
        Catch ex As Exception
            pOutput = Nothing
        End Try
        Return pOutput IsNot Nothing AndAlso pOutput.Length > 0
    End Function

End Class
