' Static helpers that compute MD5 or SHA-1 hashes of a file, a string or a byte array and return
' them as uppercase hexadecimal text. The file helpers open the file through GetFileStream with
' read access and ReadWrite sharing, so a file that another process holds open for writing can
' still be hashed. Each public method catches failures and returns "Error (" plus the exception
' message instead of throwing, so callers must check the text.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace TELRATECHashing
Public NotInheritable Class CBKMD5

    '-------------------------------------------------------------------------------------------
    ' Create MD5 and SHA1 file and string hashes.
    '-------------------------------------------------------------------------------------------
    Private Sub New()

    End Sub

    ''' <summary>
    ''' UnicodeEncoding produces UTF-16 little-endian bytes, two for each ASCII character.
    ''' </summary>
    Private Shared Function ConvertStringToByteArray(ByVal data As String) As Byte()

        Return (New UnicodeEncoding).GetBytes(data)

    End Function

    Private Shared Function GetFileStream(ByVal pathName As String) As FileStream

        Return New FileStream( _
        pathName, _
        FileMode.Open, _
        FileAccess.Read, _
        FileShare.ReadWrite)

    End Function

    Public Shared Function GetSHA1Hash(ByVal pathName As String) As String

        Dim gen As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
        Dim sretval As String = ""
        Dim sHash As String = ""
        Dim hash() As Byte = Nothing
        Dim stream As FileStream = Nothing

        Try

            stream = GetFileStream(pathName)
            hash = gen.ComputeHash(stream)
            stream.Close()
            sHash = BitConverter.ToString(hash)
            ' Removing the dashes turns "0A-1B-..." into "0A1B...", 40 hex characters for a
            ' 20-byte SHA-1 hash.
            sHash = sHash.Replace("-", "")
            sretval = sHash

        Catch ex As Exception
            Return "Error (" & ex.Message & ")"
        Finally
            If Not IsNothing(stream) Then stream.Close()
        End Try

        Return sretval

    End Function

    Public Shared Function GetMD5Hash(ByVal pathName As String) As String

        Dim gen As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim sretval As String = ""
        Dim sHash As String = ""
        Dim hash() As Byte = Nothing
        Dim stream As FileStream = Nothing

        Try

            stream = GetFileStream(pathName)
            hash = gen.ComputeHash(stream)
            stream.Close()
            sHash = BitConverter.ToString(hash)
            ' Gives 32 uppercase hex characters for the 16-byte MD5 hash.
            sHash = sHash.Replace("-", "")
            sretval = sHash

        Catch ex As Exception
            Return "Error (" & ex.Message & ")"
        Finally
            If Not IsNothing(stream) Then stream.Close()
        End Try

        Return sretval

    End Function

    Public Shared Function GetMD5HashFromString(ByVal content As String) As String

        Dim objMD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim hash() As Byte = Nothing
        Dim sretval As String = ""
        Dim sHash As String = ""

        Try
            Dim encoder As UTF8Encoding = New UTF8Encoding
            ' The string is hashed as UTF-8. Unlike the file methods, the dashes are kept, so the
            ' result is 47 characters in the form "AA-BB-...". A Nothing string makes GetBytes
            ' throw, and the error text is returned.
            hash = objMD5.ComputeHash(encoder.GetBytes(content))
            sHash = BitConverter.ToString(hash)
            sretval = sHash
        Catch ex As Exception
            Return "Error (" & ex.Message & ")"
        End Try

        Return sretval

    End Function

    Public Shared Function GetMD5HashFromByteArray(ByVal content() As Byte) As String

        Dim objMD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim hash() As Byte = Nothing
        Dim sretval As String = ""
        Dim sHash As String = ""

        Try
            ' Uses the same dashed 47-character format. A Nothing array makes ComputeHash throw,
            ' which comes back as the error text.
            hash = objMD5.ComputeHash(content)
            sHash = BitConverter.ToString(hash)
            sretval = sHash
        Catch ex As Exception
            Return "Error (" & ex.Message & ")"
        End Try

        Return sretval

    End Function

End Class
End Namespace
