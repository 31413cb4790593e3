Option Explicit On

Imports System.IO
Imports System.Xml.XPath
Imports System.Text
Imports System.Reflection
Imports System.Net
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient


Public Class Utilities

    ''' <summary>
    ''' Each member's name is written into log file names through ToString, for example ENV_REGULAR_
    ''' or ENV_PERIODIC_01_, so renaming a member renames its files and splits old logs from new
    ''' ones.
    ''' </summary>
    Public Enum enumLogFileTypes
        REGULAR = 1
        MONTHLY = 2
        CACHE = 3
        PERIODIC_01 = 4         'Logs hourly, all requests.
        PERIODIC_02 = 5         'Logs daily, all other events.
        PERIODIC_OTHER = 6
        SIMPLE = 7
        PERIODIC_00 = 8         'Logs only exceptions
        OTHER = 99
    End Enum


    Private cmd As New OleDbCommand
    ''' <summary>
    ''' IV used by every TripleDES operation in this class, both those under the built-in key and
    ''' those under caller keys, so a value encrypted by Encrypt can only be read back by Decrypt
    ''' with the same IV.
    ''' </summary>
    Friend Shared IVArray As Byte() = New Byte() {&H75, &HBF, &HF8, &HBC, &HB1, &HC1, &H87, &H2E}
    ''' <summary>
    ''' Built-in key loaded into gTDES; its Length also decides how far caller keys are padded with
    ''' '0' characters before Create_Byte_Array turns them into key bytes.
    ''' </summary>
    Friend Shared KeyArray As Byte() = New Byte() {&H1, &H2, &H3, &H4, _
          &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC, _
          &HD, &HE, &HF, &H10, &H11, &H12, &H13, &H14, _
          &H15, &H16, &H17, &H18}
    ''' <summary>
    ''' Shared provider used only by the Global Key functions; each call takes its own encryptor or
    ''' decryptor from it, so callers never share a transform object.
    ''' </summary>
    Friend Shared gTDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
    ''' <summary>
    ''' Runs once before any shared member of the class is first used, so gTDES already carries the
    ''' built-in key and IV when the first Global Key call arrives.
    ''' </summary>
    Shared Sub New()
        gTDES.Key = KeyArray
        gTDES.IV = IVArray
    End Sub

#Region " !--LOGGING-SECTION--! "

    ''' <summary>
    ''' Three states: "NOTSET" means _GetSetting has not yet looked for a secondary file, "" means
    ''' there is none or it failed to load, and any other value means gSecondarySetting is loaded
    ''' and is consulted for missing keys.
    ''' </summary>
    Private Shared gSecondaryConfigFile As String = "NOTSET"
    ''' <summary>
    ''' Non-Nothing only after OpenExeConfiguration succeeded; _GetSetting reads it only while
    ''' gSecondaryConfigFile holds a file name.
    ''' </summary>
    Private Shared gSecondarySetting As System.Configuration.Configuration

    'Logging Flags
    Private Shared objLock As Object = Nothing
    ''' <summary>
    ''' Empty until Set_AppName_For_Log runs; Get_AppName_For_Log then reports "DEFAULT", so early
    ''' log lines go to DEFAULT-named files.
    ''' </summary>
    Private Shared APPNAME_FOR_LOG As String = ""
    Private Shared LOG_CALLED_FOR_WEBSERVICE As Boolean = False

    ''' <summary>
    ''' Off by default, so EncodeQueryString emits plain Base64 and the decoders skip unscrambling
    ''' until Set_Encoding_Params turns this on.
    ''' </summary>
    Private Shared USE_ENCRYPTION_FOR_BASE64 As Boolean = False
    Private Shared ALLOW_NON_ENCRYPTED_ENCODINGS As Boolean = True


    ''' <summary>
    ''' Nothing becomes "" and surrounding spaces are removed, so a blank value also falls back to
    ''' the "DEFAULT" name in Get_AppName_For_Log.
    ''' </summary>
    Public Shared Sub Set_AppName_For_Log(ByVal pValue As String, ByVal pIsForWebService As Boolean)
        APPNAME_FOR_LOG = SpaceIfNull(pValue).Trim
        LOG_CALLED_FOR_WEBSERVICE = pIsForWebService
    End Sub

    ''' <summary>
    ''' Takes integers so they can come straight from configuration: 0 means False and any other
    ''' number, negatives included, means True.
    ''' </summary>
    Public Shared Sub Set_Encoding_Params(ByVal pUseEncryptionForBase64 As Integer, ByVal pAllowNonEncryptedEncodings As Integer)
        If pUseEncryptionForBase64 = 0 Then
            USE_ENCRYPTION_FOR_BASE64 = False
        Else
            USE_ENCRYPTION_FOR_BASE64 = True
        End If

        If pAllowNonEncryptedEncodings = 0 Then
            ALLOW_NON_ENCRYPTED_ENCODINGS = False
        Else
            ALLOW_NON_ENCRYPTED_ENCODINGS = True
        End If

    End Sub

    ''' <summary>
    ''' The returned name goes between square brackets in log file names; for example a name of
    ''' "Billing" with the web-service flag set gives "[Billing_WS]", while an empty name gives
    ''' "[DEFAULT]" whatever the flag.
    ''' </summary>
    Public Shared Function Get_AppName_For_Log() As String
        If APPNAME_FOR_LOG = "" Then
            Return "DEFAULT"
        Else
            If LOG_CALLED_FOR_WEBSERVICE Then
                Return APPNAME_FOR_LOG & "_WS"
            Else
                Return APPNAME_FOR_LOG
            End If
        End If
    End Function

    ''' <summary>
    ''' Produces the session part of a log line, or "" outside a web request, so the same logging
    ''' works from services and desktop code.
    ''' </summary>
    Private Shared Function GetSessionInfoForLog() As String
        Try
            ' Outside a web request HttpContext.Current is Nothing and this line throws; the Catch
            ' below turns that into "" rather than letting logging fail.
            If IsNothing(System.Web.HttpContext.Current.Session) Then
                Return ""
            End If
            Dim xSes As System.Web.SessionState.HttpSessionState = System.Web.HttpContext.Current.Session
            If IsNothing(xSes) Then
                Return ""
            End If
            Dim xRes As String
            ' The UserID entry passes through SpaceIfNull, so a session without a user still logs
            ' "USERID:" with nothing after it.
            xRes = "SESID:" & xSes.SessionID & "   USERID:" & SpaceIfNull(xSes.Item("UserID"))
            Return xRes
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Appends one line to the month's file; any failure, such as a locked file or missing rights,
    ''' is swallowed so logging never interrupts the caller.
    ''' </summary>
    Private Shared Sub Log_to_Monthly_File(ByVal pAppName As String, ByVal pMsg As String, Optional ByVal pPrefix As String = Nothing)
        Dim xFileNamePath As String
        Try
            ' Unlike Log, this path never adds session details to the line.
            xFileNamePath = Get_Log_File_Path_for_Monthly_File(pPrefix)
            pMsg = "[" & Date.Now.ToString("dd/MM/yy HH:mm:ss.fff") & "]" & " " & pAppName & "   " & pMsg & vbCrLf
            My.Computer.FileSystem.WriteAllText(xFileNamePath, pMsg, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the log type: MONTHLY and SIMPLE go to their own writers, and every other type
    ''' is written with timestamp, session details and app name into a daily file whose name carries
    ''' the type.
    ''' </summary>
    Public Shared Sub Log(ByVal pAppName As String, ByVal pLogType As enumLogFileTypes, ByVal pMsg As String, Optional ByVal pPrefix As String = Nothing)

        ' Both early exits skip the session lookup below, so MONTHLY and SIMPLE lines never show
        ' session or user ids.
        If pLogType = enumLogFileTypes.MONTHLY Then
            Log_to_Monthly_File(pAppName, pMsg, pPrefix)
            Exit Sub
        End If

        If pLogType = enumLogFileTypes.SIMPLE Then
            Simple_Log(pMsg)
            Exit Sub
        End If

        ' When a session exists the text is padded with a space on each side so it stands apart
        ' from the timestamp and app name in the line.
        Dim xSes As String = SpaceIfNull(GetSessionInfoForLog())
        If xSes <> "" Then xSes = " " & xSes & " "

        Dim xFileNamePath As String
        Try
            ' The file name embeds today's date, so the first write after midnight starts a new
            ' file without any rollover code.
            xFileNamePath = Get_Log_File_Path(pPrefix, pLogType)
            pMsg = "[" & Date.Now.ToString("dd/MM/yy HH:mm:ss.fff") & "]" & xSes & pAppName & "   " & pMsg & vbCrLf
            My.Computer.FileSystem.WriteAllText(xFileNamePath, pMsg, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes only a timestamp in square brackets followed directly by the message, into the
    ''' ENV_SIMPLE_ daily file; it adds no app name, session or space, and swallows every error.
    ''' </summary>
    Public Shared Sub Simple_Log(ByVal pMsg As String)
        Dim xFileNamePath As String
        Try
            xFileNamePath = Get_Log_File_Path(Nothing, enumLogFileTypes.SIMPLE)
            pMsg = "[" & Date.Now.ToString("dd/MM/yy HH:mm:ss.fff") & "]" & pMsg & vbCrLf
            My.Computer.FileSystem.WriteAllText(xFileNamePath, pMsg, True)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Always logs as REGULAR. The three agent app names replace any caller prefix with the app
    ''' name itself, which makes Get_Log_File_Path choose the TEMP-based agent folder; all other
    ''' names keep the caller's prefix and write under Get_Log_Path.
    ''' </summary>
    Public Shared Sub Log(ByVal pAppName As String, ByVal pMsg As String, Optional ByVal pPrefix As String = Nothing)
        Dim xSes As String = SpaceIfNull(GetSessionInfoForLog())
        If xSes <> "" Then xSes = " " & xSes & " "

        Dim xFileNamePath As String
        ' The comparisons are exact and case-sensitive; "agent" in lower case does not count and
        ' goes to the regular folder.
        If pAppName = "Agent" Or pAppName = "Agent-Setting" Or pAppName = "Agent-Setting Load" Then
            pPrefix = pAppName
            Try
                xFileNamePath = Get_Log_File_Path(pPrefix, enumLogFileTypes.REGULAR)
                pMsg = "[" & Date.Now.ToString("dd/MM/yy HH:mm:ss.fff") & "]" & xSes & pAppName & "   " & pMsg & vbCrLf
                My.Computer.FileSystem.WriteAllText(xFileNamePath, pMsg, True)
            Catch ex As Exception
            End Try
        Else
            Try
                xFileNamePath = Get_Log_File_Path(pPrefix, enumLogFileTypes.REGULAR)
                pMsg = "[" & Date.Now.ToString("dd/MM/yy HH:mm:ss.fff") & "]" & xSes & pAppName & "   " & pMsg & vbCrLf
                My.Computer.FileSystem.WriteAllText(xFileNamePath, pMsg, True)
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns a list of log files in descending order by their dates (best at the top)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Get_Log_Files_List() As List(Of KeyValuePair(Of String, Long))
        ' Directory.GetFiles returns full paths, so the sort below orders whole names: the ENV_
        ' prefix, then the type name, then the yyMMdd date. Walking the sorted array backwards
        ' therefore gives the latest date first within each type, and the result holds at most 51
        ' names paired with their sizes in bytes.
        Dim xRes As New List(Of KeyValuePair(Of String, Long))
        Dim i As Integer
        ' Only files with the default ENV_ prefix are listed; agent logs and files with a custom
        ' prefix are not returned.
        Dim xFiles As String() = Directory.GetFiles(Get_Log_Path(), "ENV_*.log")
        Dim xFI As FileInfo
        Array.Sort(xFiles)
        i = 0
        For l = xFiles.Length - 1 To 0 Step -1
            xFI = New FileInfo(xFiles(l))
            xRes.Add(New KeyValuePair(Of String, Long)(System.IO.Path.GetFileName(xFiles(l)), xFI.Length))
            'If get more than 50 half is old if get more than 100 something is wrong.
            i += 1
            ' i is incremented after each Add, so the loop stops once the 51st entry has been
            ' added.
            If i > 50 Then
                Exit For
            End If

        Next
        Return xRes
    End Function

    ''' <summary>
    ''' Resolves a bare name against the log folder and rejects any result that leaves it; for
    ''' example "..\\other.log" resolves outside the folder and raises ArgumentException, which its
    ''' callers turn into an error text.
    ''' </summary>
    Private Shared Function Get_Log_File_Full_Path(ByVal pLogFilename As String) As String
        Dim xFolder As String = System.IO.Path.GetFullPath(Get_Log_Path())
        Dim xFull As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(xFolder, pLogFilename))
        ' A separator is added to the folder before the prefix test so that a sibling folder whose
        ' name merely begins with the log folder's name does not pass as inside it.
        Dim xPrefix As String = xFolder.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        If Not xFull.StartsWith(xPrefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid log file name.")
        End If
        Return xFull
    End Function

    ''' <summary>
    ''' Errors, including names rejected by Get_Log_File_Full_Path, come back as the exception
    ''' message in place of the file text, so callers cannot tell an error from a log file
    ''' containing that text.
    ''' </summary>
    Public Shared Function Get_Log_File_Contents(ByVal pLogFilename As String) As String
        Try
            Dim xFullPath As String = Get_Log_File_Full_Path(pLogFilename)
            Get_Log_File_Contents = File.ReadAllText(xFullPath, System.Text.Encoding.Default)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the file existed and was deleted; otherwise prefErrMsg explains why,
    ''' and no exception escapes.
    ''' </summary>
    Public Shared Function Delete_Log_File(ByVal pLogFilename As String, ByRef prefErrMsg As String) As Boolean
        prefErrMsg = ""
        Try
            Dim xFullPath As String = Get_Log_File_Full_Path(pLogFilename)
            If Not System.IO.File.Exists(xFullPath) Then
                prefErrMsg = "Log file not found."
                Return False
            Else
                File.Delete(xFullPath)
                Return True
            End If
        Catch ex As Exception
            prefErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the log folder from the parent of the system folder; for example, a system folder of
    ''' C:\Windows\System32 gives C:\Windows\temp followed by the log folder name.
    ''' </summary>
    Public Shared Function Get_Log_Path() As String
        ' When the platform reports no system folder, the user's temp path is used instead so
        ' logging still has a place to write.
        If System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) = "" Then Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "TELRATECSoft_Logs")
        Get_Log_Path = System.IO.Path.GetDirectoryName(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System))
        Get_Log_Path = System.IO.Path.Combine(Get_Log_Path, "temp")
        Get_Log_Path = System.IO.Path.Combine(Get_Log_Path, "TELRATECSoft_Logs")
    End Function

    ''' <summary>
    ''' Agent logs follow the TEMP environment variable of the running account, so a service and an
    ''' interactive user may write to different folders; without TEMP this falls back to
    ''' Get_Log_Path.
    ''' </summary>
    Public Shared Function Get_Log_Path_Agent() As String
        If System.Environment.GetEnvironmentVariable("TEMP") Is Nothing Then Return Get_Log_Path()
        Get_Log_Path_Agent = System.Environment.GetEnvironmentVariable("TEMP")
        Get_Log_Path_Agent = System.IO.Path.Combine(Get_Log_Path_Agent, "TELRATECSoft_Logs")
    End Function

    ''' <summary>
    ''' Builds prefix + type name + "_" + yyMMdd + "_[" + app name + "].log". With no prefix, type
    ''' REGULAR and app name "Billing", the file name is ENV_REGULAR_ followed by today's yyMMdd and
    ''' "_[Billing].log". The folder is created when missing; a failure to create it is ignored here
    ''' and shows up later as a swallowed write error.
    ''' </summary>
    Private Shared Function Get_Log_File_Path(ByVal pPrefix As String, ByVal pLogType As enumLogFileTypes) As String
        pPrefix = SpaceIfNull(pPrefix).Trim
        If pPrefix = "" Then pPrefix = "ENV_"
        pPrefix = pPrefix & pLogType.ToString & "_"
        Dim xRes As String = ""
        Dim xFilename As String = pPrefix & _
                                  Date.Now.ToString("yyMMdd") & "_[" & _
                                  Get_AppName_For_Log() & "].log"

        Dim xFolder As String = ""
        ' Matches the prefix after the type name has been appended, so only REGULAR logs with the
        ' three agent prefixes go to the agent folder; any other type with an agent prefix stays
        ' in Get_Log_Path.
        If pPrefix = "AgentREGULAR_" Or pPrefix = "Agent-SettingREGULAR_" Or pPrefix = "Agent-Setting LoadREGULAR_" Then
            xFolder = Get_Log_Path_Agent()
        Else
            xFolder = Get_Log_Path()
        End If

        xRes = Path.Combine(xFolder, xFilename)
        ' Directory creation is attempted on every call that finds the folder missing, so deleting
        ' the folder at run time is harmless.
        If Not Directory.Exists(xFolder) Then
            Try
                Directory.CreateDirectory(xFolder)
            Catch ex As Exception
            End Try
        End If
        Return xRes
    End Function

    ''' <summary>
    ''' Same folder and naming as Get_Log_File_Path except for the date part, which decides the
    ''' file's lifetime.
    ''' </summary>
    Private Shared Function Get_Log_File_Path_for_Monthly_File(ByVal pPrefix As String) As String
        pPrefix = SpaceIfNull(pPrefix).Trim
        If pPrefix = "" Then pPrefix = "ENV_"

        Dim xRes As String = ""
        ' "X" is not a .NET date format specifier, so it is copied literally: the name holds
        ' two-digit year and month followed by XX, and every day of a month appends to the same
        ' file.
        Dim xFilename As String = pPrefix & enumLogFileTypes.MONTHLY.ToString & "_" &
                                 Date.Now.ToString("yyMMXX") & "_[" &
                                 Get_AppName_For_Log() & "].log"

        Dim xFolder As String = Get_Log_Path()
        xRes = Path.Combine(xFolder, xFilename)
        If Not Directory.Exists(xFolder) Then
            Try
                Directory.CreateDirectory(xFolder)
            Catch ex As Exception
            End Try
        End If
        Return xRes
    End Function

#End Region


#Region "Filename Functions"

    ''' <summary>
    ''' Maps the six Turkish-specific letters in both cases to plain ASCII letters; all other
    ''' characters pass through unchanged, and PreserveWhiteSpace False removes ordinary spaces
    ''' only, leaving tabs and line breaks. A Nothing input throws.
    ''' </summary>
    Public Shared Function StripTurkishChars(ByVal str As String, Optional ByVal PreserveWhiteSpace As Boolean = True) As String
        str = str.Replace("ğ", "g")
        str = str.Replace("ü", "u")
        str = str.Replace("ş", "s")
        str = str.Replace("ö", "o")
        str = str.Replace("ç", "c")
        str = str.Replace("ı", "i")
        str = str.Replace("Ğ", "G")
        str = str.Replace("Ü", "U")
        str = str.Replace("Ş", "S")
        str = str.Replace("Ö", "O")
        str = str.Replace("Ç", "C")
        str = str.Replace("İ", "I")
        If PreserveWhiteSpace = False Then
            str = str.Replace(" ", "")
        End If
        Return str
    End Function

    ''' <summary>
    ''' StringBuilder.Replace changes the builder and returns the same instance, so the builder
    ''' passed in is modified in place as well as returned.
    ''' </summary>
    Public Shared Function StripTurkishChars(ByVal str As StringBuilder, Optional ByVal PreserveWhiteSpace As Boolean = True) As StringBuilder
        str = str.Replace("ğ", "g")
        str = str.Replace("ü", "u")
        str = str.Replace("ş", "s")
        str = str.Replace("ö", "o")
        str = str.Replace("ç", "c")
        str = str.Replace("ı", "i")
        str = str.Replace("Ğ", "G")
        str = str.Replace("Ü", "U")
        str = str.Replace("Ş", "S")
        str = str.Replace("Ö", "O")
        str = str.Replace("Ç", "C")
        str = str.Replace("İ", "I")
        If PreserveWhiteSpace = False Then
            str = str.Replace(" ", "")
        End If
        Return str
    End Function

    ''' <summary>
    ''' Each listed character, the space included, becomes an underscore, for example "a b:c?.txt"
    ''' becomes "a_b_c_.txt"; characters not listed, such as '|', pass through unchanged.
    ''' </summary>
    Public Shared Function Convert2SafeFileName(ByVal myname As String) As String
        Dim sb As New StringBuilder(myname)
        sb.Replace(":", "_")
        sb.Replace("\", "_")
        sb.Replace("/", "_")
        sb.Replace("?", "_")
        sb.Replace("!", "_")
        sb.Replace("@", "_")
        sb.Replace("%", "_")
        sb.Replace("$", "_")
        sb.Replace("^", "_")
        sb.Replace("&", "_")
        sb.Replace("*", "_")
        sb.Replace("~", "_")
        sb.Replace("`", "_")
        sb.Replace("'", "_")
        sb.Replace("""", "_")
        sb.Replace(";", "_")
        sb.Replace(">", "_")
        sb.Replace("<", "_")
        sb.Replace(" ", "_")
        Return sb.ToString
    End Function


#End Region

#Region "DB Functions"

    ''' <summary>
    ''' Runs the SQL on the given connection, which must already be open, and hands back a live
    ''' reader; the caller owns the reader and must close it before issuing another command on the
    ''' same connection.
    ''' </summary>
    Public Shared Function GetReader(ByVal conn As OleDbConnection, ByVal sql As String) As OleDbDataReader
        Dim cmd As New OleDbCommand
        cmd.Connection = conn
        cmd.CommandText = sql
        Dim rdr As OleDbDataReader = cmd.ExecuteReader
        cmd.Dispose()
        Return rdr

    End Function

#End Region

    ''' <summary>
    ''' A value that parses as a date in year 1, which is how an unset DateTime usually prints,
    ''' becomes ""; anything else, non-dates included, is returned unchanged.
    ''' </summary>
    Public Shared Function FormatEmptyDateValue(ByVal str As String) As String
        If IsDate(str) AndAlso CDate(str).Year = 1 Then
            str = ""
        End If
        Return str
    End Function

#Region "Form Functions"
    ''' <summary>
    ''' Keeps name and size but replaces the whole style with Bold, so italic or underline on the
    ''' input is dropped; the caller owns and disposes the new Font.
    ''' </summary>
    Public Shared Function MakeFontBold(ByVal fnt As System.Drawing.Font) As System.Drawing.Font
        Return New System.Drawing.Font(fnt.Name, fnt.Size, System.Drawing.FontStyle.Bold)
    End Function
    ''' <summary>
    ''' Adds size points to the current size and keeps the style; a negative argument shrinks the
    ''' font.
    ''' </summary>
    Public Shared Function MakeFontBigger(ByVal fnt As System.Drawing.Font, ByVal size As Integer) As System.Drawing.Font
        Return New System.Drawing.Font(fnt.Name, fnt.Size + size, fnt.Style)
    End Function

    ''' <summary>
    ''' Subtracts size points; a result of zero or below makes the Font constructor throw.
    ''' </summary>
    Public Shared Function MakeFontSmaller(ByVal fnt As System.Drawing.Font, ByVal size As Integer) As System.Drawing.Font
        Return New System.Drawing.Font(fnt.Name, fnt.Size - size, fnt.Style)
    End Function
#End Region


#Region "Image"
    'http://www.codeproject.com/talktopics/2.asp
    Public Shared Function GetImageFromUrl(ByVal Url As String) As System.Drawing.Image
        ' Downloads the URL into memory and builds an Image from it; any failure, whether in the
        ' request, the download or image decoding, gives Nothing instead of an exception.
        Try
            Dim myRequest As WebRequest = WebRequest.Create(Url)
            Dim myResponse As WebResponse = myRequest.GetResponse()
            ' The memory stream is left open because a GDI+ Image built with FromStream needs its
            ' stream for as long as the image is in use.
            Dim imageStream As New MemoryStream()
            Dim img As System.Drawing.Image
            Try
                myResponse.GetResponseStream().CopyTo(imageStream)
                img = System.Drawing.Image.FromStream(imageStream)
            Catch ex As Exception
                img = Nothing
            End Try
            ' The response is closed whether or not decoding succeeded, since the bytes have
            ' already been copied to memory.
            myResponse.Close()
            Return img
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region


#Region "Encryption"
    ''' <summary>
    ''' Turns up to the first 24 characters into one byte each; a shorter string gives a shorter
    ''' array.
    ''' </summary>
    Private Shared Function Create_Byte_Array(ByVal pVal As String) As Byte()


        Dim a() As Char = pVal.ToCharArray
        Dim len As Integer = Math.Min(24, pVal.Length)
        Dim b((len - 1)) As Byte
        For i As Integer = 0 To len - 1
            ' Convert.ToByte on a character above code 255 throws OverflowException, which the
            ' Encrypt and Decrypt callers wrap into their own failure message.
            b(i) = Convert.ToByte(a(i))
        Next
        Return b
    End Function


    ''' <summary>
    ''' Encrypts a string under a caller key that arrives encrypted with the built-in key; the
    ''' result is Base64 of the TripleDES output of the string's UTF-16 bytes. Blank input gives "",
    ''' and Decrypt with the same encrypted key reverses it.
    ''' </summary>
    Public Shared Function Encrypt(ByVal StringToEncrypt As String, ByVal pEncryptedKey As String) As String
        Try
            If StringToEncrypt Is Nothing OrElse StringToEncrypt.Trim = "" Then Return ""

            Dim xTDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            ' The caller key is first recovered with Decrypt_Global_Key, then padded with '0'
            ' characters or cut to KeyArray.Length, and finally converted character by character
            ' into key bytes.
            xTDES.Key = Create_Byte_Array(Utilities.PadZeroAtEnd(Utilities.Decrypt_Global_Key(pEncryptedKey), KeyArray.Length))
            xTDES.IV = IVArray

            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = xTDES.CreateEncryptor
            Dim memStream = New System.IO.MemoryStream()
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)
            Dim result As String = Nothing
            Try
                ' UTF-16 bytes are used here, and Decrypt decodes with the same encoding; changing
                ' either side alone would corrupt every stored value.
                Dim Buffer As Byte() = System.Text.Encoding.Unicode.GetBytes(StringToEncrypt)
                cryptoStream.Write(Buffer, 0, Buffer.Length)
                ' Closing the crypto stream writes the final padded block; ToArray is read
                ' afterwards because a closed MemoryStream still returns its contents.
                cryptoStream.Close()
                memStream.Close()
                result = Convert.ToBase64String(memStream.ToArray())
            Catch argNullEx As ArgumentNullException
                Return ""
            Catch formatEx As FormatException
                Return ""
            Catch cryptEx As System.Security.Cryptography.CryptographicException
                Return ""
            End Try

            Return result
        Catch ex As Exception
            ' The new exception carries only the original message text, not the original exception
            ' object.
            Throw New Exception("Encryption failed. Please contact TELRATECSoft representative. " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Byte version of Encrypt under a caller key: only the first pDataLength bytes are encrypted,
    ''' so a partly filled buffer can be passed as is. Empty input or a length of zero or below
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function Encrypt(ByVal BytesToEncrypt As Byte(), ByVal pDataLength As Integer, ByVal pEncryptedKey As String) As Byte()
        Try
            If BytesToEncrypt Is Nothing OrElse BytesToEncrypt.Length = 0 _
                OrElse pDataLength <= 0 Then
                Return Nothing
            End If

            Dim xTDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            xTDES.Key = Create_Byte_Array(Utilities.PadZeroAtEnd(Utilities.Decrypt_Global_Key(pEncryptedKey), KeyArray.Length))
            xTDES.IV = IVArray

            Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = xTDES.CreateEncryptor
            Dim memStream = New System.IO.MemoryStream()
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)
            Try
                cryptoStream.Write(BytesToEncrypt, 0, pDataLength)
                cryptoStream.Close()
                memStream.Close()
                Return memStream.ToArray()
            Catch argNullEx As ArgumentNullException
                Return Nothing
            Catch formatEx As FormatException
                Return Nothing
            Catch cryptEx As System.Security.Cryptography.CryptographicException
                Return Nothing
            End Try
        Catch ex As Exception
            Throw New Exception("Encryption failed. Please contact TELRATECSoft representative. " & ex.Message)
        End Try
    End Function

    'The "Global Key" shared by the clients on request. Basically a second line of protection on top of licensing system
    Public Shared Function Encrypt_Global_Key(ByVal StringToEncrypt As String) As String
        ' Encrypts with the built-in key held by gTDES; the output is Base64 of the TripleDES
        ' result of the string's UTF-16 bytes, and blank input gives "". Decrypt_Global_Key
        ' reverses it, and the encrypted keys expected by Encrypt and Decrypt are produced this
        ' way.
        If StringToEncrypt Is Nothing OrElse StringToEncrypt.Trim = "" Then Return ""

        Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = gTDES.CreateEncryptor
        Dim memStream = New System.IO.MemoryStream()
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)
        Dim result As String = Nothing
        Try
            Dim Buffer As Byte() = System.Text.Encoding.Unicode.GetBytes(StringToEncrypt)
            cryptoStream.Write(Buffer, 0, Buffer.Length)
            cryptoStream.Close()
            memStream.Close()
            result = Convert.ToBase64String(memStream.ToArray())
        Catch argNullEx As ArgumentNullException
            Return ""
        Catch formatEx As FormatException
            Return ""
        Catch cryptEx As System.Security.Cryptography.CryptographicException
            Return ""
        End Try

        Return result

    End Function


    'The "Global Key" shared by the clients on request. Basically a second line of protection on top of licensing system
    Public Shared Function Encrypt_Global_Key(ByVal BytesToEncrypt As Byte(), ByVal pDataLength As Integer) As Byte()
        ' Byte version under the built-in key; only the first pDataLength bytes are encrypted, and
        ' missing data or a length of zero or below gives Nothing.
        If BytesToEncrypt Is Nothing OrElse BytesToEncrypt.Length = 0 _
            OrElse pDataLength <= 0 Then
            Return Nothing
        End If

        Dim DESEncrypter As System.Security.Cryptography.ICryptoTransform = gTDES.CreateEncryptor
        Dim memStream = New System.IO.MemoryStream()
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESEncrypter, System.Security.Cryptography.CryptoStreamMode.Write)
        Try
            cryptoStream.Write(BytesToEncrypt, 0, pDataLength)
            cryptoStream.Close()
            memStream.Close()
            Return memStream.ToArray()
        Catch argNullEx As ArgumentNullException
            Return Nothing
        Catch formatEx As FormatException
            Return Nothing
        Catch cryptEx As System.Security.Cryptography.CryptographicException
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reverses Encrypt: Base64 text is decoded, decrypted under the recovered caller key and read
    ''' back as UTF-16. Text that is not valid Base64, or that was made with another key and so
    ''' fails padding checks, gives "".
    ''' </summary>
    Public Shared Function Decrypt(ByVal StringToDecrypt As String, ByVal pEncryptedKey As String) As String
        Try
            If StringToDecrypt Is Nothing OrElse StringToDecrypt.Trim = "" Then Return ""

            Dim xTDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            xTDES.Key = Create_Byte_Array(Utilities.PadZeroAtEnd(Utilities.Decrypt_Global_Key(pEncryptedKey), KeyArray.Length))
            xTDES.IV = IVArray

            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = xTDES.CreateDecryptor
            Dim memStream = New System.IO.MemoryStream()
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESDecrypter, System.Security.Cryptography.CryptoStreamMode.Write)

            Dim result As String = Nothing
            Try
                ' A FormatException here, meaning input that is not Base64, is caught below and
                ' becomes "".
                Dim Buffer As Byte() = Convert.FromBase64String(StringToDecrypt)

                cryptoStream.Write(Buffer, 0, Buffer.Length)

                cryptoStream.Close()
                memStream.Close()

                ' This must stay the same encoding that Encrypt used when it produced the bytes.
                result = System.Text.Encoding.Unicode.GetString(memStream.ToArray())
            Catch argNullEx As ArgumentNullException
                Return ""
            Catch formatEx As FormatException
                Return ""
            Catch cryptEx As System.Security.Cryptography.CryptographicException
                Return ""
            End Try
            Return result
        Catch ex As Exception
            ' Unexpected failures, such as a recovered key containing a character above code 255,
            ' surface with this fixed text and without the inner message.
            Throw New Exception("Decryption failed. Please contact TELRATECSoft representative.")
        End Try
    End Function

    ''' <summary>
    ''' Byte version of Decrypt under a caller key; only the first pDataLength bytes are read, and a
    ''' wrong key or damaged data gives Nothing through the CryptographicException handler.
    ''' </summary>
    Public Shared Function Decrypt(ByVal BytesToDecrypt As Byte(), ByVal pDataLength As Integer, ByVal pEncryptedKey As String) As Byte()
        Try
            If BytesToDecrypt Is Nothing OrElse BytesToDecrypt.Length = 0 _
                OrElse pDataLength <= 0 Then
                Return Nothing
            End If

            Dim xTDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            xTDES.Key = Create_Byte_Array(Utilities.PadZeroAtEnd(Utilities.Decrypt_Global_Key(pEncryptedKey), KeyArray.Length))
            xTDES.IV = IVArray

            Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = xTDES.CreateDecryptor
            Dim memStream = New System.IO.MemoryStream()
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESDecrypter, System.Security.Cryptography.CryptoStreamMode.Write)

            Try
                cryptoStream.Write(BytesToDecrypt, 0, pDataLength)
                cryptoStream.Close()
                memStream.Close()
                Return memStream.ToArray()
            Catch argNullEx As ArgumentNullException
                Return Nothing
            Catch formatEx As FormatException
                Return Nothing
            Catch cryptEx As System.Security.Cryptography.CryptographicException
                Return Nothing
            End Try
        Catch ex As Exception
            Throw New Exception("Decryption failed. Please contact TELRATECSoft representative.")
        End Try

    End Function

    'The "Global Key" shared by the clients on request. Basically a second line of protection on top of licensing system
    Public Shared Function Decrypt_Global_Key(ByVal StringToDecrypt As String) As String
        ' Recovers text made by Encrypt_Global_Key; blank input, input that is not Base64, or data
        ' that fails to decrypt all give "", and Get_Active_DB_Identifier relies on that to map an
        ' invalid external id to "".
        If StringToDecrypt Is Nothing OrElse StringToDecrypt.Trim = "" Then Return ""

        Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = gTDES.CreateDecryptor
        Dim memStream = New System.IO.MemoryStream()
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESDecrypter, System.Security.Cryptography.CryptoStreamMode.Write)

        Dim result As String = Nothing
        Try
            ' Base64 is decoded before anything is written, so a malformed input fails here
            ' without touching the crypto stream.
            Dim Buffer As Byte() = Convert.FromBase64String(StringToDecrypt)

            cryptoStream.Write(Buffer, 0, Buffer.Length)

            cryptoStream.Close()
            memStream.Close()

            result = System.Text.Encoding.Unicode.GetString(memStream.ToArray())
        Catch argNullEx As ArgumentNullException
            Return ""
        Catch formatEx As FormatException
            Return ""
        Catch cryptEx As System.Security.Cryptography.CryptographicException
            Return ""
        End Try
        Return result
    End Function

    'The "Global Key" shared by the clients on request. Basically a second line of protection on top of licensing system
    Public Shared Function Decrypt_Global_Key(ByVal BytesToDecrypt As Byte(), ByVal pDataLength As Integer) As Byte()
        ' Byte version under the built-in key; only the first pDataLength bytes are decrypted, and
        ' failures give Nothing.
        If BytesToDecrypt Is Nothing OrElse BytesToDecrypt.Length = 0 _
            OrElse pDataLength <= 0 Then
            Return Nothing
        End If

        Dim DESDecrypter As System.Security.Cryptography.ICryptoTransform = gTDES.CreateDecryptor
        Dim memStream = New System.IO.MemoryStream()
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memStream, DESDecrypter, System.Security.Cryptography.CryptoStreamMode.Write)

        Try
            cryptoStream.Write(BytesToDecrypt, 0, pDataLength)
            cryptoStream.Close()
            memStream.Close()
            Return memStream.ToArray()
        Catch argNullEx As ArgumentNullException
            Return Nothing
        Catch formatEx As FormatException
            Return Nothing
        Catch cryptEx As System.Security.Cryptography.CryptographicException
            Return Nothing
        End Try

    End Function

#End Region


#Region "Serialization Functions"
    'Serialization
    Public Shared Function Serialize(ByVal obj As Object) As String

        ' Writes the object with the SOAP formatter and reads the bytes back as UTF-8 text; the
        ' object's type must be serializable or the formatter throws to the caller.
        Dim ms As New System.IO.MemoryStream
        Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim ue As New System.Text.UTF8Encoding()
        'serialize the object to stream
        sf.Serialize(ms, obj)

        'get the created string equivalent
        Return ue.GetString(ms.ToArray())
    End Function

    ''' <summary>
    ''' Same as Serialize but reads the bytes as ASCII, so any byte above 127 in the SOAP output
    ''' turns into '?'; DeserializeASCII reads this form.
    ''' </summary>
    Public Shared Function SerializeASCII(ByVal obj As Object) As String
        Dim ms As New System.IO.MemoryStream
        Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim ue As New System.Text.ASCIIEncoding()
        'serialize the object to stream
        sf.Serialize(ms, obj)

        'get the created string equivalent
        Return ue.GetString(ms.ToArray())
    End Function

    ''' <summary>
    ''' Binary formatter output as raw bytes; DeserializeBinary is the counterpart, and the type
    ''' must be serializable.
    ''' </summary>
    Public Shared Function SerializeBinary(ByVal obj As Object) As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim sf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        'serialize the object to stream
        sf.Serialize(ms, obj)

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' The failure reason is written to the console and the exception is rethrown, so callers still
    ''' see it; the stream is closed either way.
    ''' </summary>
    Public Shared Function DeserializeBinary(ByVal fc As Byte()) As Object
        Dim obj As Object = Nothing 'class on which you wanna deserialize
        Dim sf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream(fc)
        Try
            obj = sf.Deserialize(ms)
        Catch e As Exception
            Console.WriteLine("Failed to deserialize. Reason: " & e.Message)
            Throw
        Finally
            ms.Close()
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Turns the text back into ASCII bytes before the SOAP formatter reads them, matching the
    ''' encoding SerializeASCII used.
    ''' </summary>
    Public Shared Function DeserializeASCII(ByVal fc As String) As Object
        Dim obj As Object = Nothing 'class on which you wanna deserialize
        Dim ue As New System.Text.ASCIIEncoding()
        Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim ms As New System.IO.MemoryStream(ue.GetBytes(fc))
        Try
            obj = sf.Deserialize(ms)
        Catch e As Exception
            Console.WriteLine("Failed to deserialize. Reason: " & e.Message)
            Throw
        Finally
            ms.Close()
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Turns the text into UTF-16 bytes before the SOAP formatter reads them; errors are echoed to
    ''' the console and rethrown.
    ''' </summary>
    Public Shared Function Deserialize(ByVal fc As String) As Object
        Dim obj As Object = Nothing 'class on which you wanna deserialize
        Dim ue As New System.Text.UnicodeEncoding()
        Dim sf As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim ms As New System.IO.MemoryStream(ue.GetBytes(fc))
        Try
            obj = sf.Deserialize(ms)
        Catch e As Exception
            Console.WriteLine("Failed to deserialize. Reason: " & e.Message)
            Throw
        Finally
            ms.Close()
        End Try
        Return obj
    End Function
#End Region

    ''' <summary>
    ''' Returns False at the first False element; an empty array has no element to fail on and
    ''' returns True.
    ''' </summary>
    Public Shared Function AllTrue(ByVal arr() As Boolean) As Boolean
        For i As Integer = 0 To UBound(arr)
            If arr(i) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The GUID's standard text with dashes removed, giving 32 hexadecimal characters.
    ''' </summary>
    Public Shared Function CreateGUID() As String
        Dim val As Guid = Guid.NewGuid()
        Dim res As String = val.ToString
        res = res.Replace("-", "")
        Return res
    End Function

    ''' <summary>
    ''' Dispatches on Language: "YTL" writes the amount in Turkish, "FRN" in French with the integer
    ''' part only, and anything else in English with the currency name. For "YTL", the whole and
    ''' fractional parts are spelled separately and joined with the currency code, and a fraction is
    ''' labelled Kuruş for TL or YTL and Cents otherwise.
    ''' </summary>
    Public Shared Function ConvertToWrittenFormat(ByVal amount As Double, ByVal Currency As String, ByVal Language As String) As String
        If Language = "YTL" Then
            ' The pattern uses the current culture's separators, while ProcessStringForWritten
            ' splits groups on commas and the next lines assume the last three characters are a
            ' separator and two decimals. Under a culture with comma grouping and dot decimals,
            ' 1234.5 becomes "1,234.50", giving First "1,234" and cnt "50".
            Dim str As String = String.Format("{0:#,###.00}", amount)
            Dim First As String = str.Remove(str.Length - 3, 3)
            Dim cnt As String = str.Substring(str.Length - 2)
            First = ProcessStringForWritten(First)
            If cnt <> "00" Then
                cnt = ProcessStringForWritten(cnt)
            Else
                cnt = ""
            End If
            First = First & " " & Currency & " "
            If cnt <> "" Then
                If Currency = "TL" Or Currency = "YTL" Then
                    cnt = cnt & " Kuruş"
                Else
                    cnt = cnt & " Cents"
                End If
            End If

            Return First & cnt
        ElseIf Language = "FRN" Then
            Return SpellNumberFrench(amount)
        Else
            Return SpellNumber(amount.ToString, Currency, Language)
        End If
    End Function
    ''' <summary>
    ''' Spells comma-separated groups of up to three digits in Turkish, gluing each group's words
    ''' together with its scale name and capitalising each group's first letter. For "1,234": the
    ''' group "1" in the thousands slot becomes just "Bin", and "234" becomes "Ikiyüzotuzdört",
    ''' giving "BinIkiyüzotuzdört". The fraction "50" becomes "Elli", so 1234.5 in TL reads
    ''' "BinIkiyüzotuzdört TL Elli Kuruş".
    ''' </summary>
    Private Shared Function ProcessStringForWritten(ByVal str As String) As String
        Dim groupNames() As String = New String(4) {"", "bin", "milyon", "milyar", "trilyon"}
        Dim zeroToNine() As String = New String(9) {"sıfır", "bir", "iki", "üç", "dört", "beş", "altı", "yedi", "sekiz", "dokuz"}
        Dim tens() As String = New String(9) {"", "on", "yirmi", "otuz", "kırk", "elli", "altmış", "yetmiş", "seksen", "doksan"}
        Dim strs() As String = str.Split(",".ToCharArray)
        Dim oneStr As String = ""
        Dim res As String = ""

        For i As Integer = 0 To strs.Length - 1
            oneStr = strs(i)
            Dim chs() As Char = oneStr.ToCharArray
            Dim oneRes As String = ""
            ' a counts the digit positions still left in the group, so a = 2 is the hundreds
            ' digit, a = 1 the tens and a = 0 the units; chs(chs.Length - a - 1) picks that digit
            ' from the left.
            For a As Integer = chs.Length - 1 To 0 Step -1
                If a = 2 Then
                    If chs(0) <> "0" Then
                        If chs(0) = "1" Then
                            oneRes = "yüz"
                        Else
                            oneRes = zeroToNine(Convert.ToInt32(chs(chs.Length - a - 1).ToString)) & "yüz"
                        End If
                    End If
                End If

                If a = 1 Then
                    oneRes = oneRes & tens(Convert.ToInt32(chs(chs.Length - a - 1).ToString))
                End If

                If a = 0 Then
                    If chs(chs.Length - a - 1) <> "0" Then
                        oneRes = oneRes & zeroToNine(Convert.ToInt32(chs(chs.Length - a - 1).ToString()))
                    End If
                End If
            Next
            ' Turkish says "bin" rather than "bir bin", so a lone 1 in the thousands group is
            ' replaced by the scale word; every other non-empty group gets its scale appended, and
            ' all-zero groups add nothing.
            If strs.Length - i = 2 And Val(strs(i)) = 1 Then
                oneRes = groupNames(strs.Length - i - 1)
            ElseIf oneRes <> "" Then
                oneRes = oneRes & groupNames(strs.Length - i - 1)
            End If
            If oneRes.Length <> 0 Then
                oneRes = oneRes.Substring(0, 1).ToUpper() & oneRes.Substring(1)
            End If
            res = res & (oneRes)
        Next
        Return res
    End Function
    ''' <summary>
    ''' English spelling in groups of three digits from the right, each group followed by its scale
    ''' word, then the currency name and a cents clause. For "1234.5": the cents become "Fifty",
    ''' "234" becomes "Two Hundred Thirty Four", and "1" with Place(2) gives "One Thousand Two
    ''' Hundred Thirty Four"; with USD the result ends "DOLLARS and Fifty Cents" (internal spacing
    ''' is carried over from the parts).
    ''' </summary>
    Private Shared Function SpellNumber(ByVal MyNumber As String, ByVal Currency As String, ByVal Language As String) As String
        Dim Dollars = ""
        Dim Cents = ""
        Dim i%
        Dim DecimalPlace As Integer
        Dim Hundreds = ""
        Dim Place(9) As String
        Place(2) = " Thousand "
        Place(3) = " Million "
        Place(4) = " Billion "
        Place(5) = " Trillion "
        ' Convert MyNumber to a string, trimming extra spaces.
        MyNumber = Trim(Str(MyNumber))

        ' Find and treat the DecimalPlace, if any.
        DecimalPlace = InStr(MyNumber, ".")
        If DecimalPlace > 0 Then
            ' The decimals are padded with "00" and cut to two characters, so ".5" reads as 50
            ' cents and ".567" as 56; later digits are dropped, not rounded.
            Cents = GetTens(Left(Mid(MyNumber, DecimalPlace + 1) & "00", 2))
            MyNumber = Trim(Left(MyNumber, DecimalPlace - 1))
        End If

        i = 1
        ' Place(1) is never assigned, so the units group gets no scale word; higher groups take
        ' Thousand, Million, Billion and Trillion in turn.
        Do While MyNumber <> ""
            Hundreds = GetHundreds(Right(MyNumber, 3))
            If Hundreds <> "" Then Dollars = Hundreds & Place(i) & Dollars
            If Len(MyNumber) > 3 Then
                MyNumber = Left(MyNumber, Len(MyNumber) - 3)
            Else
                MyNumber = ""
            End If
            i = i + 1
        Loop

        ' Only EUR and USD are recognised; any other currency code is also written as EURO.
        Dim xCurrencyName As String = "EURO"
        If Currency = "EUR" Then
            xCurrencyName = "EURO"
        ElseIf Currency = "USD" Then
            xCurrencyName = "DOLLAR"
        End If
        Select Case Dollars
            Case ""
                Dollars = "No " & xCurrencyName & "S"
            Case "One"
                Dollars = "One " & xCurrencyName
            Case Else
                Dollars = Dollars & " " & xCurrencyName & "S"
        End Select
        Select Case Cents
            Case ""
                Cents = " and No Cents"
            Case "One"
                Cents = " and One Cent"
            Case Else
                Cents = " and " & Cents & " Cents"
        End Select

        SpellNumber = Dollars & Cents
    End Function

    ''' <summary>
    ''' Spells a group of up to three digits; an all-zero group gives "" so its scale word is
    ''' skipped by the caller. Shorter groups are padded with leading zeros, so "5" is read as
    ''' "005".
    ''' </summary>
    Private Shared Function GetHundreds(ByVal MyNumber As String) As String
        Dim Result = ""
        If Val(MyNumber) = 0 Then Return ""
        MyNumber = Right("000" & MyNumber, 3)

        ' Convert the hundreds place.
        If Mid(MyNumber, 1, 1) <> "0" Then
            Result = GetDigit(Mid(MyNumber, 1, 1)) & " Hundred "
        End If

        ' Convert the tens and ones place.
        If Mid(MyNumber, 2, 1) <> "0" Then
            Result = Result & GetTens(Mid(MyNumber, 2))
        Else
            Result = Result & GetDigit(Mid(MyNumber, 3))
        End If
        GetHundreds = Result
    End Function

    ''' <summary>
    ''' A leading 1 selects the teen words; otherwise the tens word is followed by the ones digit,
    ''' so "34" gives "Thirty Four" and "40" gives "Forty " with no digit word.
    ''' </summary>
    Private Shared Function GetTens(ByVal TensText As String) As String
        Dim Result = "" ' Null out the temporary function value.
        If Val(Left(TensText, 1)) = 1 Then ' If value between 10-19...
            Select Case Val(TensText)
                Case 10 : Result = "Ten"
                Case 11 : Result = "Eleven"
                Case 12 : Result = "Twelve"
                Case 13 : Result = "Thirteen"
                Case 14 : Result = "Fourteen"
                Case 15 : Result = "Fifteen"
                Case 16 : Result = "Sixteen"
                Case 17 : Result = "Seventeen"
                Case 18 : Result = "Eighteen"
                Case 19 : Result = "Nineteen"
                Case Else
            End Select
        Else ' If value between 20-99...
            Select Case Val(Left(TensText, 1))
                Case 2 : Result = "Twenty "
                Case 3 : Result = "Thirty "
                Case 4 : Result = "Forty "
                Case 5 : Result = "Fifty "
                Case 6 : Result = "Sixty "
                Case 7 : Result = "Seventy "
                Case 8 : Result = "Eighty "
                Case 9 : Result = "Ninety "
                Case Else
            End Select
            Result = Result & GetDigit _
                    (CInt(Right(TensText, 1))) ' Retrieve ones place.
        End If
        GetTens = Result
    End Function

    ''' <summary>
    ''' Digits 1 to 9 map to words; zero and anything else give "", which lets callers drop zeros
    ''' silently.
    ''' </summary>
    Private Shared Function GetDigit(ByVal Digit As Integer) As String
        Select Case Val(Digit)
            Case 1 : GetDigit = "One"
            Case 2 : GetDigit = "Two"
            Case 3 : GetDigit = "Three"
            Case 4 : GetDigit = "Four"
            Case 5 : GetDigit = "Five"
            Case 6 : GetDigit = "Six"
            Case 7 : GetDigit = "Seven"
            Case 8 : GetDigit = "Eight"
            Case 9 : GetDigit = "Nine"
            Case Else : GetDigit = ""
        End Select
    End Function

    'Convert numbers to French numbers
    Private Shared Function SpellNumberFrench(ByVal ValNum As Double) As String
        ' Reads the integer part's digits from right to left, using position mod 3 to tell units,
        ' tens and hundreds, and adds a scale word after each units digit above the first group.
        ' For example 21 becomes "Vingt un" (plus the trailing space every word carries), and 1000
        ' becomes "Mille" because a leading 1 before "mille" is not written. Any runtime error
        ' returns the fixed text set at erreur1.
        Dim Units(9) As String
        Dim Tens(9) As String
        Dim Decades(9) As String
        Dim Sep(4) As String
        Dim i As Integer
        Dim Digit As Integer
        Dim Position As Integer
        Dim Hundreds As Boolean
        Dim Result As String, ResultTemp As String
        Dim Digits As String

        Result = ""
        Digits = ""
        ResultTemp = ""

        Units(0) = "zero"
        Units(1) = "un"
        Units(2) = "deux"
        Units(3) = "trois"
        Units(4) = "quatre"
        Units(5) = "cinq"
        Units(6) = "six"
        Units(7) = "sept"
        Units(8) = "huit"
        Units(9) = "neuf"

        Tens(0) = "dix"
        Tens(1) = "onze"
        Tens(2) = "douze"
        Tens(3) = "treize"
        Tens(4) = "quatorze"
        Tens(5) = "quinze"
        Tens(6) = "seize"
        Tens(7) = "dix-sept"
        Tens(8) = "dix-huit"
        Tens(9) = "dix-neuf"

        Decades(0) = ""
        Decades(1) = "dix"
        Decades(2) = "vingt"
        Decades(3) = "trente"
        Decades(4) = "quarante"
        Decades(5) = "cinquante"
        Decades(6) = "soixante"
        Decades(7) = "soixante-dix"
        Decades(8) = "quatre-vingt"
        Decades(9) = "quatre-vingt-dix"

        Sep(0) = ""
        Sep(1) = "mille"
        Sep(2) = "million"
        Sep(3) = "milliard"
        Sep(4) = "mille"

        On Error GoTo erreur1
        ' Int drops the fractional part, so cents are never spelled; the conversion of very large
        ' amounts can raise an error that is routed to erreur1.
        Digits = CStr(Int(ValNum))

        For i = Len(Digits) To 1 Step -1
            Digit = CInt(Mid(Digits, i, 1))
            Position = Len(Digits) - i + 1

            ' Position mod 3 is 1 for units, 2 for tens and 0 for hundreds, counting from the
            ' rightmost digit as position 1.
            Select Case Position Mod 3
                Case 1
                    Hundreds = False

                    If i = 1 Then
                        ' CInt(Position / 3) picks the scale word: positions 1, 4, 7 and 10 give
                        ' 0, 1, 2 and 3, that is none, mille, million and milliard.
                        If Digit > 1 Or (Digit = 1 And Sep(CInt(Position / 3)) <> "mille") Then ResultTemp = Units(Digit) & " " Else ResultTemp = ""
                    Else
                        ' A tens digit of 1 produces a teen word from Tens and skips that tens
                        ' digit by decrementing i, since the pair has been fully spelled here.
                        If Mid(Digits, i - 1, 1) = "1" Then
                            ResultTemp = Tens(Digit) & " "
                            i = i - 1
                        Else
                            ' For 90-99 and 70-79, French counts on from 80 and 60, so
                            ' "quatre-vingt" or "soixante" is joined with a teen word and the tens
                            ' digit is skipped; for example 71 becomes "soixante onze".
                            If Mid(Digits, i - 1, 1) = "9" Then
                                ResultTemp = Decades(8) & " " & Tens(Digit) & " "
                                i = i - 1
                            Else
                                If Mid(Digits, i - 1, 1) = "7" Then
                                    ResultTemp = Decades(6) & " " & Tens(Digit) & " "
                                    i = i - 1
                                Else
                                    If Digit > 0 Then
                                        ResultTemp = Units(Digit) & " "
                                    Else
                                        ' Hundreds = True marks a group whose three digits are all
                                        ' zero; that suppresses its scale word so, for example,
                                        ' 1000000 does not print an empty "mille".
                                        Hundreds = True
                                        If i > 1 Then
                                            If Mid(Digits, i - 1, 1) <> "0" Then Hundreds = False
                                        End If
                                        If i > 2 Then
                                            If Mid(Digits, i - 2, 1) <> "0" Then Hundreds = False
                                        End If
                                        ResultTemp = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Scale words are added only above the first group and only when the group is
                    ' not all zeros.
                    If Not Hundreds And Position > 1 Then ResultTemp = ResultTemp & Sep(CInt(Position / 3)) & " "
                    Result = ResultTemp & Result

                Case 2
                    If Digit > 0 Then Result = Decades(Digit) & " " & Result

                ' The hundreds digit 1 gives plain "cent", other digits prefix their unit word, as
                ' in "deux cent".
                Case 0
                    If Digit > 0 Then
                        If Digit > 1 Then
                            Result = Units(Digit) & " cent " & Result
                        Else
                            Result = "cent " & Result
                        End If
                    End If
            End Select
        Next
        ' Only the first character is upper-cased; the rest keeps the lower-case word forms.
        If Len(Result) > 0 Then Result = UCase(Left(Result, 1)) & Mid(Result, 2)

finsuite:
        SpellNumberFrench = Result
        Exit Function

' Any runtime error lands here and the function returns this fixed French text instead of
' throwing.
erreur1:
        Result = "Une Erreur !"
        Resume finsuite
    End Function
#Region "Encoding Functions"
    ''' <summary>
    ''' Scrambles Base64 text when USE_ENCRYPTION_FOR_BASE64 is on: the '=' padding is dropped, each
    ''' full 4-character block is reordered from ABCD to DBCA, a shorter tail is reordered by its
    ''' own rule, and the whole string is rotated left by half its length. For example "ABCDE"
    ''' becomes "DBCAE" and then "CAEDB". Decrypt_Base64 undoes each step, so the two must change
    ''' together.
    ''' </summary>
    Private Shared Function Encrypt_Base64(ByVal pInput As String) As String
        If IsNothing(pInput) OrElse pInput = "" Then Return ""
        If Not USE_ENCRYPTION_FOR_BASE64 Then Return pInput
        ' Everything from the first '=' on is dropped; Decrypt_Base64 restores the padding
        ' afterwards from the length alone.
        Dim i As Integer = pInput.IndexOf("=", StringComparison.Ordinal)
        If (i > -1) Then
            pInput = pInput.Substring(0, i)
        End If
        Dim Length As Integer = pInput.Length
        Dim IndexRun As Integer = 0
        Const Skip As Integer = 4
        Dim EndIndex As Integer = 0
        Dim mystring As String = ""
        Dim lstEnc As New List(Of String)


        ' Cuts the text into 4-character blocks; only the last block can be shorter.
        While IndexRun < Length
            EndIndex = IndexRun + Skip
            If (EndIndex >= Length) Then EndIndex = Length
            mystring = pInput.Substring(IndexRun, EndIndex - IndexRun)
            lstEnc.Add(mystring)
            IndexRun += Skip
        End While
        Dim outval As String = ""
        For i = 0 To lstEnc.Count - 2
            mystring = lstEnc(i)
            ' Swaps the first and last characters of each full block; the swap is its own inverse,
            ' so Decrypt_Base64 applies the same order.
            outval &= mystring(3) & mystring(1) & mystring(2) & mystring(0)
        Next
        Dim len As Integer
        mystring = lstEnc(lstEnc.Count - 1)
        len = mystring.Length
        ' A 3-character tail ABC becomes CAB and a 2-character tail AB becomes BA; Decrypt_Base64
        ' uses the matching inverses.
        If len > 3 Then
            outval = outval & mystring(3) & mystring(1) & mystring(2) & mystring(0)
        ElseIf len > 2 Then
            outval = outval & mystring(2) & mystring(0) & mystring(1)
        ElseIf len > 1 Then
            outval = outval & mystring(1) & mystring(0)
        ElseIf len > 0 Then
            outval = outval & mystring(0)
        End If

        ' Rotates left by the floor of half the length; Decrypt_Base64 rotates by the ceiling of
        ' half, and the two amounts add up to the full length, which restores the order. With 5
        ' characters the rotations are 2 and 3.
        Dim szx As Integer = Math.Floor(outval.Length / 2)
        Dim lft As String = outval.Substring(szx) & outval.Substring(0, szx)
        Return lft
    End Function

    ''' <summary>
    ''' Reverses Encrypt_Base64: rotate by the ceiling of half the length, undo the block
    ''' reordering, then pad with '=' to a multiple of 4. With the flag off the input comes back
    ''' unchanged. For example "CAEDB" rotates to "DBCAE", unblocks to "ABCDE", and is padded to
    ''' "ABCDE===".
    ''' </summary>
    Private Shared Function Decrypt_Base64(ByVal pEncryptedInput As String) As String
        If IsNothing(pEncryptedInput) OrElse pEncryptedInput = "" Then Return ""
        If Not USE_ENCRYPTION_FOR_BASE64 Then Return pEncryptedInput

        ' The ceiling is the complement of the floor used when scrambling, so odd lengths
        ' round-trip; for 5 characters the rotation is 3.
        Dim MidPoint As Integer = Math.Ceiling(pEncryptedInput.Length / 2)
        Dim FirstHalf As String = pEncryptedInput.Substring(MidPoint) & pEncryptedInput.Substring(0, MidPoint)

        Dim i, Length As Integer
        Dim mystring As String
        Length = FirstHalf.Length
        Dim IndexRun As Integer = 0
        Const Skip As Integer = 4
        Dim EndIndex As Integer = 0

        Dim mylist As New List(Of String)
        While IndexRun < Length
            EndIndex = IndexRun + Skip
            If EndIndex >= Length Then EndIndex = Length
            mystring = FirstHalf.Substring(IndexRun, EndIndex - IndexRun)
            mylist.Add(mystring)
            IndexRun += Skip
        End While
        Dim outstring As String = ""
        For i = 0 To mylist.Count - 2
            mystring = mylist(i)
            outstring &= CStr(mystring(3)) & mystring(1) & mystring(2) & mystring(0)
        Next
        Dim len As Integer
        mystring = mylist(mylist.Count - 1)
        len = mystring.Length
        ' Full blocks reuse the self-inverse swap, while a 3-character tail CAB is restored to ABC
        ' by taking positions 1, 2, 0.
        If len > 3 Then
            outstring = outstring & mystring(3) & mystring(1) & mystring(2) & mystring(0)
        ElseIf len > 2 Then
            outstring = outstring & mystring(1) & mystring(2) & mystring(0)
        ElseIf len > 1 Then
            outstring = outstring & mystring(1) & mystring(0)
        ElseIf len > 0 Then
            outstring = outstring & mystring(0)
        End If

        ' When the length is already a multiple of 4, TotalLen is 4 and no padding is added;
        ' otherwise one to three '=' are added.
        Dim TotalLen As Integer = 4 - (outstring.Length Mod 4)
        If TotalLen < 4 Then
            For i = 0 To TotalLen - 1
                outstring &= "="
            Next
        End If

        Return outstring
    End Function

    ''' <summary>
    ''' UTF-8 bytes, then Base64, then scrambling when the flag is on and not suppressed, then an
    ''' optional "value=" prefix. Nothing is treated as "". Decode and DecodeQueryString read this
    ''' form when called with the same pNoEncryption.
    ''' </summary>
    Public Shared Function EncodeQueryString(ByVal str As String, Optional appendValueKeyword As Boolean = True, _
                                             Optional ByVal pNoEncryption As Boolean = False) As String
        If IsNothing(str) Then str = ""
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(str)

        Dim xEncoded As String = Convert.ToBase64String(bytes)
        If USE_ENCRYPTION_FOR_BASE64 AndAlso Not pNoEncryption Then xEncoded = Encrypt_Base64(xEncoded)
        If appendValueKeyword Then xEncoded = "value=" & xEncoded

        Return xEncoded

    End Function

    ''' <summary>
    ''' Decodes text made by EncodeQueryString, keeping any "&amp;..." tail unchanged, and returns
    ''' the decoded text with that tail appended. When unscrambling is on and decoding fails, it
    ''' retries once with the original input treated as plain Base64, provided
    ''' ALLOW_NON_ENCRYPTED_ENCODINGS permits. Any remaining failure gives "".
    ''' </summary>
    Public Shared Function Decode(ByVal strToDecode As String, Optional ByVal pNoEncryption As Boolean = False) As String
        If strToDecode = "" Then Return ""
        Dim xOriginalInput As String

        xOriginalInput = strToDecode
        Dim restofQuery As String = ""
        ' Only the part before the first '&' is decoded; the rest, from the '&' on, is reattached
        ' to the decoded text at the end.
        If strToDecode.Contains("&") Then
            Dim ampLoc As Integer = strToDecode.IndexOf("&")
            restofQuery = strToDecode.Substring(ampLoc)
            strToDecode = strToDecode.Substring(0, ampLoc)
        End If

        ' Percent-escapes are undone only inside a web request; elsewhere a percent-encoded value
        ' is passed to the Base64 step as is.
        If strToDecode.Contains("%") Then
            If Not IsNothing(System.Web.HttpContext.Current) Then strToDecode = System.Web.HttpContext.Current.Server.UrlDecode(strToDecode)
        End If

        If USE_ENCRYPTION_FOR_BASE64 AndAlso Not pNoEncryption Then strToDecode = Decrypt_Base64(strToDecode)

        Dim bytesinput() As Byte = System.Text.Encoding.UTF8.GetBytes(strToDecode)
        ' FromBase64Transform built with the default constructor skips whitespace, so spaces that
        ' replaced '+' during URL handling are dropped, not treated as errors.
        Dim t As New System.Security.Cryptography.FromBase64Transform


        Dim bytes As Byte() = Nothing
        Try
            bytes = t.TransformFinalBlock(bytesinput, 0, bytesinput.GetLength(0))
        Catch ex As Exception
            ' The retry passes True for pNoEncryption, which makes this condition false in the
            ' nested call, so there is at most one retry.
            If USE_ENCRYPTION_FOR_BASE64 AndAlso ALLOW_NON_ENCRYPTED_ENCODINGS AndAlso Not pNoEncryption Then Return Decode(xOriginalInput, True)
            Return ""
        End Try
        Dim streamSource As String
        streamSource = Encoding.UTF8.GetString(bytes)
        ' Bytes that are not valid UTF-8 decode to the replacement character U+FFFD; its presence
        ' is treated as a failed decode, which usually means the input was scrambled differently.
        If streamSource.Contains("�") Then
            If USE_ENCRYPTION_FOR_BASE64 AndAlso ALLOW_NON_ENCRYPTED_ENCODINGS AndAlso Not pNoEncryption Then Return Decode(xOriginalInput, True)
            Return ""
        Else
            Return streamSource & restofQuery
        End If
    End Function

    'http://www.codeproject.com/KB/aspnet/QueryStringModule.aspx
    Public Shared Function DecodeQueryString(ByVal strToDecode As String, ByVal id As String, Optional ByVal pNoEncryption As Boolean = False) As String
        ' Decodes a whole query string made by EncodeQueryString and returns the value of
        ' parameter id, matched without regard to case, or "" when it is missing or decoding
        ' fails. Anything after '#' is ignored, and a failed decode is retried once as plain
        ' Base64 under the same flags as Decode.
        If IsNothing(strToDecode) Then Return ""
        Dim xOriginalInput As String
        Dim index As Integer = 0
        xOriginalInput = strToDecode

        ' A URL fragment is cut off before decoding so it cannot break the Base64.
        index = strToDecode.IndexOf("#")
        If index >= 0 Then strToDecode = strToDecode.Substring(0, index)
        index = 0

        If strToDecode = "" Then Return ""
        If USE_ENCRYPTION_FOR_BASE64 AndAlso Not pNoEncryption Then strToDecode = Decrypt_Base64(strToDecode)


        Dim valueStr As String = ""

        Try
            Dim bytesinput() As Byte = System.Text.Encoding.UTF8.GetBytes(strToDecode)
            Dim t As New System.Security.Cryptography.FromBase64Transform
            Dim bytes As Byte() = Nothing
            Try
                bytes = t.TransformFinalBlock(bytesinput, 0, bytesinput.GetLength(0))
            Catch ex As Exception
                If USE_ENCRYPTION_FOR_BASE64 AndAlso ALLOW_NON_ENCRYPTED_ENCODINGS AndAlso Not pNoEncryption Then Return DecodeQueryString(xOriginalInput, id, True)
                Return ""
            End Try
            Dim streamSource As String
            streamSource = Encoding.UTF8.GetString(bytes)
            If streamSource.Contains("�") Then
                If USE_ENCRYPTION_FOR_BASE64 AndAlso ALLOW_NON_ENCRYPTED_ENCODINGS AndAlso Not pNoEncryption Then Return DecodeQueryString(xOriginalInput, id, True)
                Return ""
            End If
            ' Pairs are split on '&' and each pair on '='; only the first matching name is used.
            Dim pairs As String() = streamSource.Split("&"c)
            Dim found As Boolean = False
            While (Not found And index < pairs.GetLength(0))
                Dim words As String() = pairs(index).Split("="c)
                ' Both sides are upper-cased with the en-US culture so that Turkish casing rules
                ' for 'i' do not stop a match such as "id" against "ID".
                If (words(0).ToUpper(New System.Globalization.CultureInfo("en-US", False)) = id.ToUpper(New System.Globalization.CultureInfo("en-US", False))) Then
                    found = True
                    Dim i As Integer
                    ' Values containing '=' are rebuilt by joining the remaining pieces with '='
                    ' and removing one trailing '='. For "t=a=b" the pieces "a" and "b" give
                    ' "a=b=", then "a=b"; a value ending in '=' keeps it, since "x=" gives "x=="
                    ' and then "x=".
                    For i = 1 To UBound(words)
                        valueStr &= words(i) & "="
                    Next

                    If Right(valueStr, 1) = "=" Then valueStr = Left(valueStr, valueStr.Length - 1)
                End If
                index += 1
            End While
        Catch ex As Exception
        End Try
        Return valueStr
    End Function

#End Region

#Region "Image"

#Region "Resize Image"

    ''' <summary>
    ''' Keeps the aspect ratio for a target height: 800x600 resized to height 300 gives width
    ''' 800*300/600 = 400. The callback is required by GetThumbnailImage and never aborts.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal img As System.Drawing.Image, ByVal newHeight As Integer) As System.Drawing.Image
        Dim myCallback As New System.Drawing.Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        Return img.GetThumbnailImage(CInt((img.Width * newHeight) / img.Height), newHeight, myCallback, IntPtr.Zero)
    End Function


    ''' <summary>
    ''' Keeps the aspect ratio for a target width: 800x600 resized to width 400 gives height
    ''' 600*400/800 = 300.
    ''' </summary>
    Public Shared Function ResizeImage_Width_Based(ByVal img As System.Drawing.Image, ByVal newWidth As Integer) As System.Drawing.Image
        Dim myCallback As New System.Drawing.Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        Return img.GetThumbnailImage(newWidth, CInt((img.Height * newWidth) / img.Width), myCallback, IntPtr.Zero)
    End Function


#End Region

#End Region

#Region "iTextSharp"

    ''' <summary>
    ''' Builds the style words iTextSharp accepts from the font's flags, separated by spaces and
    ''' each followed by a space, for example "bold italic "; a plain font gives "normal", and
    ''' strikeout is not reported.
    ''' </summary>
    Friend Shared Function Get_ItextSharpFontStyleString(ByVal fnt As System.Drawing.Font) As String
        Dim xRes As String = ""
        If fnt.Bold Then xRes &= "bold "
        If fnt.Italic Then xRes &= "italic "
        If fnt.Underline Then xRes &= "underline "

        If xRes = "" Then xRes = "normal"
        Return xRes
    End Function

#End Region


#Region "Delegates"

    ''' <summary>
    ''' GetThumbnailImage requires this abort delegate; returning False lets the resize always run
    ''' to completion.
    ''' </summary>
    Private Shared Function ThumbnailCallback() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors of any kind.
    ''' </summary>
    Private Shared Function ValidateRemoteCertificate( _
    ByVal sender As Object, _
    ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
    ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
    ByVal policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

#End Region


    ''' <summary>
    ''' Sends e-mail.
    ''' Important Note:
    ''' 1) If both of pSMTPAuthMailAddress and pSMTPAuthPassword is null, the code assumes that you do not need authentication. 
    ''' 2) If you specify smtp user info for authentication AND if your pSMTPServer expects Secure Socket Layer (SSL) connection
    '''    for e-mail sending, set the parameter pForceSSL = True.
    ''' </summary>
    ''' <param name="pFrom_Address">Required</param>
    ''' <param name="pTo_Address">Optional if pCC_Addresses or pBCC_Addresses is specified</param>
    ''' <param name="pCC_Addresses">Optional if pTo_Address or pBCC_Addresses is specified</param>
    ''' <param name="pSubject">Optional</param>
    ''' <param name="pMail_Body">Optional</param>
    ''' <param name="pSMTPServer">Required</param>
    ''' <param name="pSMTPPort">Required</param>
    ''' <param name="pSMTPAuthMailAddress">Read Important Note</param>
    ''' <param name="pSMTPAuthPassword">Read Important Note</param>
    ''' <param name="pForceSSL">Read Important Note</param>
    ''' <param name="pBCC_Addresses">Optional if pTo_Address or pCC_Addresses is specified</param>
    ''' <param name="pAttachment_Path">Optional</param>
    ''' <param name="pInsert_SMTP">Unused: Use pSMTPServer, pSMTPPort, pSMTPAuthMailAddress, pSMTPAuthPassword, pForceSSL to send smtp settings</param>
    ''' <param name="pIs_Body_Html">Optional, defaults to True</param>
    ''' <param name="pReply_To_Address">Optional</param>
    ''' <param name="pPriority">Optional</param>
    ''' <param name="prefErrorMessage">Optional, returns realized exception if any</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SendMail(ByVal pFrom_Address As String, ByVal pTo_Address As String, _
                              ByVal pCC_Addresses As String, ByVal pSubject As String, ByVal pMail_Body As String, _
                              ByVal pSMTPServer As String, ByVal pSMTPPort As Integer, _
                              ByVal pSMTPAuthMailAddress As String, _
                              ByVal pSMTPAuthPassword As String, ByVal pForceSSL As String, _
                              ByVal pDummy As Boolean, _
                              Optional ByVal pBCC_Addresses As String = "", _
                              Optional ByVal pAttachment_Path As String = "", _
                              Optional ByVal pInsert_SMTP As Boolean = False, _
                              Optional ByVal pIs_Body_Html As Boolean = True, _
                              Optional ByVal pReply_To_Address As String = "", _
                              Optional ByVal pPriority As System.Net.Mail.MailPriority = System.Net.Mail.MailPriority.Normal, _
                              Optional ByRef prefErrorMessage As String = "", Optional ByVal pFrom_AddressFriendlyName As String = "", _
                              Optional ByVal pAttachment_Path2 As String = "") As Boolean

        ' Sends one message and reports failure through the return value and prefErrorMessage
        ' instead of throwing. It returns False at once when there is no To, CC or BCC address at
        ' all, or no sender.
        prefErrorMessage = ""
        ' SpaceIfNull makes Nothing and blank strings count as missing alike.
        If SpaceIfNull(pTo_Address).Trim = "" AndAlso SpaceIfNull(pCC_Addresses).Trim = "" AndAlso SpaceIfNull(pBCC_Addresses).Trim = "" Then Return False
        If SpaceIfNull(pFrom_Address).Trim = "" Then Return False

        Dim message As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage

        Dim sm As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient(pSMTPServer, pSMTPPort)
        ' SSL is forced by pForceSSL "1" or "true", or by port 465. Port 587 also turns SSL on,
        ' unless the server name contains one of the three listed host names or pForceSSL is
        ' "false" or "0"; every other case sends without SSL. The flag values are compared
        ' case-sensitively.
        If pForceSSL = "1" OrElse pForceSSL = "true" OrElse (pSMTPPort = 465) Then
            sm.EnableSsl = True
        ElseIf (pSMTPPort = 587) AndAlso _
               (Not pSMTPServer.ToLower.Contains("mailhost-one.example")) AndAlso _
               (Not pSMTPServer.ToLower.Contains("mailhost-two.example")) AndAlso _
               (Not pSMTPServer.ToLower.Contains("mailhost-three.example")) AndAlso _
                pForceSSL <> "false" AndAlso pForceSSL <> "0" Then
            sm.EnableSsl = True
        Else
            sm.EnableSsl = False
        End If
        ' In Visual Basic a Nothing string compares equal to "", so credentials are attached only
        ' when an auth address is actually given; otherwise the client sends without
        ' authentication.
        If pSMTPAuthMailAddress <> "" AndAlso pSMTPAuthMailAddress <> "" Then
            sm.Credentials = (New System.Net.NetworkCredential(pSMTPAuthMailAddress, pSMTPAuthPassword))
        End If

        ' This replaces the certificate validation callback for the whole process, so every later
        ' TLS connection made through ServicePointManager uses ValidateRemoteCertificate, not just
        ' this mail.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate

        Dim attachment1 As System.Net.Mail.Attachment = Nothing
        Dim attachment2 As System.Net.Mail.Attachment = Nothing

        Try
            If Not String.IsNullOrEmpty(pTo_Address) Then
                ' Lists are split on ';' and blank entries skipped, so "a@x; ;b@x;" adds two
                ' recipients; an address MailAddress cannot parse throws and ends the send with
                ' False.
                If pTo_Address.IndexOf(";") > -1 Then
                    Dim strings As String() = pTo_Address.Split(";"c)
                    For Each stringitem As String In strings
                        If stringitem.Trim <> "" Then message.[To].Add(New System.Net.Mail.MailAddress(stringitem))

                    Next
                Else
                    message.[To].Add(New System.Net.Mail.MailAddress(pTo_Address))
                End If
            End If

            If Not IsNothing(pCC_Addresses) Then

                If pCC_Addresses.IndexOf(";") > -1 Then
                    Dim strings As String() = pCC_Addresses.Split(";"c)
                    For Each stringitem As String In strings
                        If stringitem.Trim <> "" Then message.CC.Add(New System.Net.Mail.MailAddress(stringitem))
                    Next
                Else
                    If SpaceIfNull(pCC_Addresses) <> "" Then
                        message.CC.Add(New System.Net.Mail.MailAddress(pCC_Addresses))
                    End If
                End If

            End If

            If Not IsNothing(pBCC_Addresses) Then

                If pBCC_Addresses.IndexOf(";") > -1 Then
                    Dim strings As String() = pBCC_Addresses.Split(";"c)
                    For Each stringitem As String In strings
                        If stringitem.Trim <> "" Then message.Bcc.Add(New System.Net.Mail.MailAddress(stringitem))
                    Next
                Else
                    If SpaceIfNull(pBCC_Addresses) <> "" Then
                        message.Bcc.Add(New System.Net.Mail.MailAddress(pBCC_Addresses))
                    End If
                End If

            End If

            ' The friendly name is encoded as UTF-8 so non-ASCII display names survive in the
            ' header.
            If pFrom_AddressFriendlyName <> "" Then
                message.From = New System.Net.Mail.MailAddress(pFrom_Address, pFrom_AddressFriendlyName, New System.Text.UTF8Encoding())
            Else
                message.From = New System.Net.Mail.MailAddress(pFrom_Address)
            End If



            message.Subject = pSubject
            message.Priority = pPriority
            message.IsBodyHtml = pIs_Body_Html
            message.Body = pMail_Body

            If pReply_To_Address <> "" Then
                message.ReplyToList.Add(pReply_To_Address)
            End If

            'Attachment sections goes here
            If pAttachment_Path <> "" Then
                attachment1 = New System.Net.Mail.Attachment(pAttachment_Path)
                message.Attachments.Add(attachment1)
            End If

            If pAttachment_Path2 <> "" Then
                attachment2 = New System.Net.Mail.Attachment(pAttachment_Path2)
                message.Attachments.Add(attachment2)
            End If

            ' Attachments hold their files open until disposed, which both paths below do so the
            ' files are released after sending or on failure.
            sm.Send(message)

            'remove from memory
            If Not IsNothing(attachment1) Then attachment1.Dispose()
            If Not IsNothing(attachment2) Then attachment2.Dispose()

            Return True
        Catch ex As Exception
            prefErrorMessage = ex.Message
            If Not IsNothing(attachment1) Then attachment1.Dispose()
            If Not IsNothing(attachment2) Then attachment2.Dispose()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' ASCII decoding turns every byte above 127 into '?'.
    ''' </summary>
    Public Shared Function ByteArray2String(ByVal arr() As Byte) As String
        Dim s As New ASCIIEncoding()
        Return s.GetString(arr)
    End Function

#Region "Null Values Function"
    ''' <summary>
    ''' Turns Nothing into ""; any other string, blank ones included, is returned unchanged.
    ''' </summary>
    Public Shared Function SpaceIfNull(ByVal val As String) As String
        If IsNothing(val) Then Return ""
        Return val
    End Function
    ''' <summary>
    ''' Nothing and DBNull both become ""; Int32 takes a direct path and every other value uses
    ''' ToString, so database fields can be read without null checks.
    ''' </summary>
    Public Shared Function SpaceIfNull(ByVal val As Object) As String
        If IsNothing(val) Then Return ""
        If TypeOf val Is Int32 Then
            Return CInt(val).ToString
        End If
        If val.GetType Is GetType(DBNull) OrElse TypeOf val Is DBNull Then
            Return ""
        End If
        Return val.ToString
    End Function
    ''' <summary>
    ''' Returns "0" for Nothing, DBNull or any value whose text is not numeric; numeric values keep
    ''' their own text, for example "3.5" stays "3.5".
    ''' </summary>
    Public Shared Function ZeroIfNull(ByVal val As Object) As String
        If IsNothing(val) Then Return "0"
        If TypeOf val Is Int32 Then
            Return CInt(val).ToString
        End If
        If Not IsNumeric(val.ToString) OrElse val.GetType Is GetType(DBNull) OrElse TypeOf val Is DBNull Then
            Return "0"
        End If
        Return val.ToString
    End Function

    ''' <summary>
    ''' Returns -1 for Nothing, DBNull, non-numeric text and numbers that Integer.Parse rejects,
    ''' such as "3.5" or values beyond Int32 range.
    ''' </summary>
    Public Shared Function MinusOneIfNull(ByVal val As Object) As Integer
        If IsNothing(val) OrElse Not IsNumeric(val.ToString) OrElse val.GetType Is GetType(DBNull) OrElse TypeOf val Is DBNull Then
            Return -1
        End If
        Dim i As Integer
        Try
            i = Integer.Parse(val.ToString)
        Catch ex As Exception
            i = -1
        End Try
        Return i
    End Function
#End Region

    ''' <summary>
    ''' Reads an appSettings key from the main configuration; when it is missing or empty, the file
    ''' named by the TELRATEC_Secondary_Config_File key is loaded once, kept in shared fields, and
    ''' used as a fallback. A failed load is remembered, so the file is not retried for the rest of
    ''' the process.
    ''' </summary>
    Public Shared Function _GetSetting(ByVal SettingName As String) As String
        Dim appSetting As String = System.Configuration.ConfigurationManager.AppSettings(SettingName)
        If appSetting Is Nothing Then appSetting = ""
        If appSetting = "" Then
            'Try secondary
            'if gSecondarySetting is not nothing return its value
            'if gSecondarySetting is nothing then try to create 
            'if created return its value
            'if even not created return ""
            If gSecondaryConfigFile = "NOTSET" Then
                ' This key is itself read from the main configuration only, on the first missing
                ' setting.
                gSecondaryConfigFile = System.Configuration.ConfigurationManager.AppSettings("TELRATEC_Secondary_Config_File")
                If Not (gSecondaryConfigFile Is Nothing OrElse gSecondaryConfigFile = "") Then
                    Dim xFile As String
                    ' A name with no backslash after its first character is taken as an executable
                    ' beside the application, and ".exe" is added because OpenExeConfiguration
                    ' expects the executable's path and finds the ".config" file next to it.
                    If gSecondaryConfigFile.IndexOf("\") <= 0 Then
                        xFile = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, gSecondaryConfigFile & ".exe")
                    Else
                        xFile = gSecondaryConfigFile
                    End If
                    Try
                        gSecondarySetting = System.Configuration.ConfigurationManager.OpenExeConfiguration(xFile)
                    Catch ex As Exception
                        gSecondarySetting = Nothing
                        gSecondaryConfigFile = ""
                    End Try
                Else
                    gSecondaryConfigFile = ""
                End If
            End If
            ' With no secondary file, the empty value from the main configuration is returned.
            If gSecondaryConfigFile = "" Then
                Return appSetting
            Else
                ' A key missing from the secondary file gives "".
                If gSecondarySetting.AppSettings.Settings(SettingName) Is Nothing Then
                    Return ""
                Else
                    appSetting = gSecondarySetting.AppSettings.Settings(SettingName).Value
                End If
            End If
        End If
        Return appSetting
    End Function


#Region "DB_ID Related"

    ''' <summary>
    ''' Returns a signature of the active databases encrypted with the built-in key. An external id
    ''' is instead decrypted and re-encrypted, so a malformed id comes back as "" and a valid one
    ''' comes back in this process's own encrypted form.
    ''' </summary>
    Public Shared Function Get_Active_DB_Identifier(Optional ByVal pExternalID As String = Nothing) As String
        If Not IsNothing(pExternalID) Then
            Dim xExtID As String
            Try
                ' Decrypt_Global_Key returns "" for bad input and Encrypt_Global_Key returns ""
                ' for blank input, so a bad id flows through both steps to "" without reaching the
                ' Catch.
                xExtID = Encrypt_Global_Key(Decrypt_Global_Key(pExternalID))
                Return xExtID
            Catch ex As Exception
                Return ""
            End Try
        End If

        Dim xConnectionConfig As System.Configuration.ConnectionStringSettings
        Dim xRes As String = ""
        Dim s As String = ""
        For Each xConnectionConfig In System.Configuration.ConfigurationManager.ConnectionStrings
            ' Connection strings pointing at aspnetdb.mdf are skipped so the signature only
            ' reflects application databases.
            If xConnectionConfig.ConnectionString.ToLower.Contains("aspnetdb.mdf") Then Continue For
            s = Parse_DB_Name_From_ConnectionString(xConnectionConfig.ConnectionString, xConnectionConfig.ProviderName)
            If s <> "" Then xRes &= s & "|"
        Next
        ' Entries are joined as "server:db|server:db"; with no usable connection string the
        ' machine name is used, so there is always some value to encrypt.
        If xRes = "" Then xRes = My.Computer.Name Else xRes = xRes.Substring(0, xRes.Length - 1)

        Dim xEnc As String = Encrypt_Global_Key(xRes)
        Return xEnc
    End Function

    ''' <summary>
    ''' From database connection string, this function parses
    ''' 1) DATA_SOURCE OR SERVER NAME
    ''' 2) DB_NAME
    ''' and returns them
    ''' </summary>
    ''' <param name="pConnectionString"></param>
    ''' <param name="pProviderName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function Parse_DB_Name_From_ConnectionString(ByVal pConnectionString As String, ByVal pProviderName As String) As String
        ' Extracts server and database from a connection string and returns them as "server:db" in
        ' lower case, or "" when neither is found. For example "Data Source=SRV1;Initial
        ' Catalog=Sales" gives "srv1:sales". For providers whose name contains "oracle" the User
        ' Id stands in for the database name.
        pConnectionString = pConnectionString.Trim
        If pConnectionString = "" Then Return ""

        Dim dname As String = ""
        Dim sname As String = ""
        Dim arr As String() = pConnectionString.Split(";".ToCharArray, _
                StringSplitOptions.RemoveEmptyEntries)
        Dim s As String
        Dim y() As String
        For Each s In arr
            y = s.Split("=".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            If y.Length >= 1 Then
                ' Only the Oracle branch trims the key before comparing it, so with other
                ' providers a key written with a leading space, such as " Initial Catalog", is not
                ' recognised.
                If pProviderName.ToLower.Contains("oracle") Then
                    If y(0).ToLower.Trim = "Data Source".ToLower Then
                        sname = y(1).Trim.ToLower(New System.Globalization.CultureInfo("en-US"))
                    ElseIf y(0).ToLower.Trim = "User Id".ToLower Then
                        dname = y(1).Trim.ToLower(New System.Globalization.CultureInfo("en-US"))
                    End If
                Else
                    If y(0).ToLower = "Initial Catalog".ToLower Then
                        dname = y(1).Trim.ToLower(New System.Globalization.CultureInfo("en-US"))
                    ElseIf y(0).ToLower = "Data Source".ToLower Then
                        sname = y(1).Trim.ToLower(New System.Globalization.CultureInfo("en-US"))
                    End If
                End If
            End If
        Next

        ' If only one part is found the other side stays empty, as in "srv1:".
        If dname = "" AndAlso sname = "" Then
            Return ""
        Else
            Return sname & ":" & dname
        End If
    End Function

#End Region

    ''' <summary>
    ''' Copies the given arguments into a new object array.
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateObjectArray(ByVal ParamArray Args() As Object) As Object()
        ' An empty argument list gives Nothing, not an empty array.
        If Args.Length <= 0 Then Return Nothing
        Dim xRes(Args.Length - 1) As Object
        For i As Integer = 0 To Args.Length - 1
            xRes(i) = Args(i)
        Next
        Return xRes
    End Function


#Region "File Operations"

    ''' <summary>
    ''' Reads file contents into a string
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadFile(ByVal fileName As String) As String

        ' First we will read the file in as bytes: use a filestream
        Dim fs As IO.FileStream = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)

        ' Reads the whole file as ISO-8859-9 (Turkish Latin) text; WriteFile writes the same
        ' encoding, so the two round-trip Turkish characters.
        Dim numBytesToRead As Integer = fs.Length()
        ' Create an array to receive the raw bytes of the file
        Dim bytes(numBytesToRead - 1) As Byte

        ' Create an encoding object
        Dim encodingObj As System.Text.Encoding = Encoding.GetEncoding("iso-8859-9")

        bytes.Initialize()

        ' Read the file into the byte array
        Dim numBytesRead As Long = fs.Read(bytes, 0, numBytesToRead)
        ' Close the file
        fs.Close()

        ' Characters outside ISO-8859-9 cannot come from this decode; each byte maps to exactly
        ' one character.
        Return encodingObj.GetString(bytes)

    End Function
    ''' <summary>
    ''' FileMode.Create replaces an existing file; the file is closed on both success and failure,
    ''' and only failures during writing return False.
    ''' </summary>
    Public Shared Function WriteFile(ByVal fileName As String, ByVal FileContents As String) As Boolean
        Dim fs As IO.FileStream = New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
        Try
            Dim encodingObj As System.Text.Encoding = Encoding.GetEncoding("iso-8859-9")
            fs.Write(encodingObj.GetBytes(FileContents), 0, encodingObj.GetBytes(FileContents).Length)
            fs.Close()
            Return True
        Catch ex As Exception
            fs.Close()
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Replaces the text between the first tagStart and the first tagEnd, keeping both tags;
    ''' "x&lt;a&gt;old&lt;/a&gt;y" with "new" gives "x&lt;a&gt;new&lt;/a&gt;y". Both tags must be
    ''' present with the end after the start, or Substring throws.
    ''' </summary>
    Public Shared Function ReplaceTagValue(ByVal str As String, ByVal newTagValue As String, ByVal tagStart As String, ByVal tagEnd As String) As String
        Dim touchedAreaStartIndex As Integer = str.IndexOf(tagStart)
        Dim touchedAreaEndIndex As Integer = str.IndexOf(tagEnd)
        str = str.Substring(0, touchedAreaStartIndex) & tagStart & newTagValue & tagEnd & str.Substring(touchedAreaEndIndex + tagEnd.Length)
        Return str
    End Function

    ''' <summary>
    ''' One '*' per character, so the masked text keeps the original's length.
    ''' </summary>
    Public Shared Function Mask(ByVal str As String) As String
        Dim xRes As String = ""
        For i As Integer = 1 To str.Length
            xRes &= "*"
        Next
        Return xRes
    End Function

#Region "Colors"

    ''' <summary>
    ''' Accepts "RRGGBB" with or without a leading '#'; fewer than six characters after that give
    ''' white (255, 255, 255) rather than an error.
    ''' </summary>
    Public Shared Sub HexColorToRGB(ByVal hexColor As String, ByRef R As Integer, ByRef G As Integer, ByRef B As Integer)
        If hexColor.Substring(0, 1) = "#" Then hexColor = hexColor.Substring(1)

        If hexColor.Length < 6 Then
            R = 255
            G = 255
            B = 255
            Exit Sub
        End If

        Dim Rstr As String = hexColor.Substring(0, 2)
        Dim Gstr As String = hexColor.Substring(2, 2)
        Dim Bstr As String = hexColor.Substring(4, 2)

        R = Hex2Int(Rstr)
        G = Hex2Int(Gstr)
        B = Hex2Int(Bstr)
    End Sub

    ''' <summary>
    ''' Inverts each channel: "#FF8000" gives 255, 128, 0, which become 0, 127, 255 and so
    ''' "#007FFF".
    ''' </summary>
    Public Shared Function Color2OppositeColor(ByVal hexColor As String) As String
        Dim r, g, b As Integer
        HexColorToRGB(hexColor, r, g, b)
        r = 255 - r
        g = 255 - g
        b = 255 - b
        Return "#" & r.ToString("X2") & g.ToString("X2") & b.ToString("X2")
    End Function
    ''' <summary>
    ''' Subtracts by from every channel and takes the absolute value, so dark channels reflect
    ''' upward instead of clamping at zero: a channel of 10 lowered by 30 becomes 20.
    ''' </summary>
    Public Shared Function ColorDecrease(ByVal hexColor As String, ByVal by As Short) As String
        Dim r, g, b As Integer
        HexColorToRGB(hexColor, r, g, b)
        r = Math.Abs(r - by)
        g = Math.Abs(g - by)
        b = Math.Abs(b - by)
        Return "#" & r.ToString("X2") & g.ToString("X2") & b.ToString("X2")
    End Function

    ''' <summary>
    ''' Adds each digit's value times its power of 16 from the left, for example "1A" gives 1*16 +
    ''' 10 = 26; input is upper-cased first, so case does not matter.
    ''' </summary>
    Public Shared Function Hex2Int(ByVal hexValue As String) As Integer
        Dim hexDigit As String
        Dim valof As Short
        Dim i As Integer

        Dim total As Integer = 0

        hexValue = hexValue.ToUpper
        For i = 0 To hexValue.Length - 1
            hexDigit = hexValue.Substring(i, 1)
            Select Case hexDigit
                Case "0" : valof = 0
                Case "1" : valof = 1
                Case "2" : valof = 2
                Case "3" : valof = 3
                Case "4" : valof = 4
                Case "5" : valof = 5
                Case "6" : valof = 6
                Case "7" : valof = 7
                Case "8" : valof = 8
                Case "9" : valof = 9
                Case "A" : valof = 10
                Case "B" : valof = 11
                Case "C" : valof = 12
                Case "D" : valof = 13
                Case "E" : valof = 14
                Case "F" : valof = 15
            End Select
            ' 16 ^ n is a Double in Visual Basic, and the sum is converted back to Integer on
            ' assignment.
            total += (16 ^ (hexValue.Length - 1 - i)) * valof
        Next
        Return total
    End Function

    ''' <summary>
    ''' Converts a color object to hex (rgb) string
    ''' </summary>
    ''' <param name="mycolor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ColorToRGB(ByVal mycolor As System.Drawing.Color) As String
        ' Builds "#RRGGBB" from the colour's channels, padding single hex digits with a zero;
        ' alpha is ignored.
        Dim red As String
        Dim green As String
        Dim blue As String
        red = Hex(mycolor.R)
        green = Hex(mycolor.G)
        blue = Hex(mycolor.B)
        ' Hex gives "A" for 10, so the zero keeps every channel at exactly two characters.
        If Len(red) = 1 Then red = "0" & red
        If Len(green) = 1 Then green = "0" & green
        If Len(blue) = 1 Then blue = "0" & blue
        ColorToRGB = "#" & red & green & blue
    End Function

    ''' <summary>
    ''' Converts a hex (rbg) string to color object
    ''' </summary>
    ''' <param name="hex_code"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HexToColor(ByVal hex_code As String) As System.Drawing.Color
        ' Expects "#RRGGBB": Mid starts at position 2, so the '#' must be present or every channel
        ' is read one character off.
        Dim red As String
        Dim green As String
        Dim blue As String

        ' Each channel goes through HexToDec, which reads exactly two characters.
        red = Utilities.HexToDec(Mid(hex_code, 2, 2)).ToString
        green = Utilities.HexToDec(Mid(hex_code, 4, 2)).ToString
        blue = Utilities.HexToDec(Mid(hex_code, 6, 2)).ToString

        HexToColor = System.Drawing.Color.FromArgb(Integer.Parse(red), Integer.Parse(green), Integer.Parse(blue))
    End Function


    ''' <summary>
    ''' Repeats a string number of time passed in
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="numberofTimes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Repeat(ByVal str As String, ByVal numberofTimes As Integer) As String
        ' A count of zero or less gives "".
        Dim myString As String = ""
        For x As Integer = 1 To numberofTimes
            myString = myString & str
        Next
        Repeat = myString
    End Function

    ''' <summary>
    ''' Coverts hexcode to decimal value
    ''' </summary>
    ''' <param name="hex_val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HexToDec(ByVal hex_val As String) As Integer
        ' Reads exactly two hex characters as one byte value, without regard to case; "ff" gives
        ' 255 and "1a" gives 26.
        Dim sFirstVal As String
        Dim sSecondVal As String
        Dim iFirstVal As Integer
        Dim iSecondVal As Integer

        'A 2 character hex value is checked 1 character at a time

        sFirstVal = LCase(Mid(hex_val, 1, 1))
        sSecondVal = LCase(Mid(hex_val, 2, 1))

        If Not IsNumeric(sFirstVal) Then
            Select Case sFirstVal
                Case "a"
                    iFirstVal = 10
                Case "b"
                    iFirstVal = 11
                Case "c"
                    iFirstVal = 12
                Case "d"
                    iFirstVal = 13
                Case "e"
                    iFirstVal = 14
                Case "f"
                    iFirstVal = 15
                ' Any character that is neither a digit nor a-f counts as 15, so bad input gives a
                ' value instead of an error.
                Case Else
                    iFirstVal = 15
            End Select
        Else
            iFirstVal = Integer.Parse(sFirstVal)
        End If

        If Not IsNumeric(sSecondVal) Then
            Select Case sSecondVal
                Case "a"
                    iSecondVal = 10
                Case "b"
                    iSecondVal = 11
                Case "c"
                    iSecondVal = 12
                Case "d"
                    iSecondVal = 13
                Case "e"
                    iSecondVal = 14
                Case "f"
                    iSecondVal = 15
                Case Else
                    iSecondVal = 15
            End Select
        Else
            iSecondVal = Integer.Parse(sSecondVal)
        End If

        Return ((iFirstVal * 16) + iSecondVal)
    End Function

#End Region

#Region "String helpers"

    ''' <summary>
    ''' Lower-cases the whole string and upper-cases its first letter, using the current culture;
    ''' one leading space is kept and the letter after it is capitalised, as " hello" gives "
    ''' Hello". Nothing or blank text gives "".
    ''' </summary>
    Public Shared Function ToSentenceCase(ByVal str As String) As String
        If IsNothing(str) Then Return ""
        If String.IsNullOrEmpty(str.Trim) Then Return ""
        Dim rStr As String = Nothing
        rStr = str.ToLower()

        ' Only a single leading space is handled; with two spaces the uppercase step lands on a
        ' space and the first letter stays lower case.
        If rStr.Chars(0) = " "c Then
            Return rStr.Substring(0, 2).ToUpper() & rStr.Substring(2)
        Else
            Return rStr.Substring(0, 1).ToUpper() & rStr.Substring(1)
        End If
    End Function

    ''' <summary>
    ''' Same as the single-argument version but with an explicit culture, which matters for Turkish
    ''' where 'i' upper-cases to 'İ'.
    ''' </summary>
    Public Shared Function ToSentenceCase(ByVal str As String, ByVal pCulture As System.Globalization.CultureInfo) As String
        If IsNothing(str) Then Return ""
        If String.IsNullOrEmpty(str.Trim) Then Return ""
        Dim rStr As String = Nothing
        rStr = str.ToLower(pCulture)
        If rStr.Chars(0) = " "c Then
            Return rStr.Substring(0, 2).ToUpper(pCulture) & rStr.Substring(2)
        Else
            Return rStr.Substring(0, 1).ToUpper(pCulture) & rStr.Substring(1)
        End If
    End Function

    ''' <summary>
    ''' NumberStyles.Any with the current culture accepts thousands separators, currency symbols,
    ''' exponents and parentheses for negatives, so "(1,200.50)" can parse as -1200.5 under a
    ''' culture with those separators.
    ''' </summary>
    Public Shared Function IsNumber(ByVal str As String, ByRef result As Double) As Boolean
        Return Double.TryParse(str, Globalization.NumberStyles.Any, Threading.Thread.CurrentThread.CurrentCulture.NumberFormat, result)
    End Function

    ''' <summary>
    ''' Copies every remaining row of the reader into a new DataTable with the reader's column names
    ''' and types and wraps it in a DataView; the reader is read to its end but not closed.
    ''' </summary>
    Public Shared Function ToDataView(ByVal myReader As System.Data.IDataReader) As DataView
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim i As Integer
        For i = 0 To myReader.FieldCount - 1
            dt.Columns.Add(myReader.GetName(i), myReader.GetFieldType(i))
        Next
        While myReader.Read()
            dr = dt.NewRow()
            For i = 0 To myReader.FieldCount - 1
                ' Null fields are skipped, leaving the new row's default DBNull in that column.
                If Not myReader.IsDBNull(i) Then
                    dr(myReader.GetName(i)) = myReader.GetValue(i)
                End If
            Next
            dt.Rows.Add(dr)
        End While
        Return New DataView(dt)
    End Function

    ''' <summary>
    ''' Capitalises each word split on spaces and common punctuation, keeping the original
    ''' separators, then lower-cases " Ve " and trims the result. For example "KIRMIZI VE MAVI"
    ''' becomes "Kirmizi Ve Mavi" and then "Kirmizi ve Mavi".
    ''' </summary>
    Public Shared Function ToProperCase(ByVal s As String) As String
        If IsNothing(s) Then Return ""
        If s.Trim = "" Then Return ""

        Dim xOriginal As String = s
        Dim myarr As String() = xOriginal.Split(" /(),.;!?:&+-#[]{}\".ToCharArray)
        Dim bnd As Integer = UBound(myarr)
        Dim i As Integer
        Dim loc As Integer = 0
        s = ""
        loc = 0
        For i = 0 To bnd
            ' loc walks along the original text: it passes the word's length, copies the one
            ' separator character found there, then steps over it, so multiple separators and
            ' punctuation survive unchanged.
            loc += myarr(i).Length
            If myarr(i).Length > 0 Then s = s & myarr(i).Substring(0, 1).ToUpper & myarr(i).Substring(1).ToLower
            If xOriginal.Length > loc Then s = s & xOriginal.Substring(loc, 1)
            loc += 1
        Next
        Return Handle_Special_Words_For_Title_Casing(s)
    End Function

    ''' <summary>
    ''' Trims the text and lower-cases the Turkish conjunction "Ve" only where it stands between
    ''' spaces; Nothing or "" is returned as given.
    ''' </summary>
    Public Shared Function Handle_Special_Words_For_Title_Casing(ByVal pFormattedVal As String) As String
        If IsNothing(pFormattedVal) OrElse pFormattedVal = "" Then Return pFormattedVal
        pFormattedVal = pFormattedVal.Trim
        Return pFormattedVal.Replace(" Ve ", " ve ")
    End Function

    ''' <summary>
    ''' Same as ToProperCase with an explicit culture for the casing of each word.
    ''' </summary>
    Public Shared Function ToProperCase(ByVal s As String, ByVal pCulture As System.Globalization.CultureInfo) As String
        If IsNothing(s) Then Return ""
        If s.Trim = "" Then Return ""

        Dim xOriginal As String = s
        Dim myarr As String() = xOriginal.Split(" /(),.;!?:&+-#[]{}\".ToCharArray)
        Dim bnd As Integer = UBound(myarr)
        Dim i As Integer
        Dim loc As Integer = 0
        s = ""
        loc = 0
        For i = 0 To bnd
            loc += myarr(i).Length
            If myarr(i).Length > 0 Then s = s & myarr(i).Substring(0, 1).ToUpper(pCulture) & myarr(i).Substring(1).ToLower(pCulture)
            If xOriginal.Length > loc Then s = s & xOriginal.Substring(loc, 1)
            loc += 1
        Next
        Return Handle_Special_Words_For_Title_Casing(s)
    End Function

#End Region

#Region "Date and Time Functions"

    ''' <summary>
    ''' Ticks are 100-nanosecond units, so the divisor 10,000,000 gives seconds. For example
    ''' 37,230,500,000 ticks is 3723.05 s, shown as 1 hours 2 mins 3.0500 secs with the raw seconds
    ''' appended.
    ''' </summary>
    Public Shared Function Format_Duration_Ticks(ByVal ticks As Long) As String
        Dim xSeconds As Decimal = Decimal.Divide(CDec(ticks), 10000000)
        Dim xRawSecs As Decimal = xSeconds
        Dim xHours As Integer = Math.Floor(Decimal.Divide(xSeconds, 3600))
        xSeconds = xSeconds - (xHours * 60 * 60)
        Dim xMins As Integer = Math.Floor(Decimal.Divide(xSeconds, 60))
        xSeconds = xSeconds - (xMins * 60)
        Return xHours.ToString("#,##0") & " hours " & xMins.ToString("#,##0") & " mins " & xSeconds.ToString("#,##0.0000") & " secs [raw:" & xRawSecs.ToString & "]"
    End Function

    ''' <summary>
    ''' Same split into hours, minutes and seconds but with Turkish labels, leaving out leading zero
    ''' units; 125 seconds gives "2 dakika 5 saniye".
    ''' </summary>
    Public Shared Function Format_Duration_Seconds(ByVal seconds As Long) As String
        Dim xSeconds As Decimal = seconds
        Dim xRawSecs As Decimal = xSeconds
        Dim xHours As Integer = Math.Floor(Decimal.Divide(xSeconds, 3600))
        xSeconds = xSeconds - (xHours * 60 * 60)
        Dim xMins As Integer = Math.Floor(Decimal.Divide(xSeconds, 60))
        xSeconds = xSeconds - (xMins * 60)
        If xHours > 0 Then
            Return xHours.ToString("#,##0") & " saat " & xMins.ToString("#,##0") & " dakika " & xSeconds.ToString("#,##0") & " saniye"
        ElseIf xMins > 0 Then
            Return xMins.ToString("#,##0") & " dakika " & xSeconds.ToString("#,##0") & " saniye"
        Else
            Return xSeconds.ToString("#,##0") & " saniye"
        End If
    End Function

#End Region

#Region "Padding Functions"

    ''' <summary>
    ''' Pads with spaces to length or cuts to length, so the result is always exactly length
    ''' characters for a non-negative length.
    ''' </summary>
    Public Shared Function PadSpaceAtEnd(ByVal str As String, ByVal length As Integer) As String
        If str.Length >= length Then Return str.Substring(0, length)
        Return str & Repeat(" ", length - str.Length)
    End Function

    ''' <summary>
    ''' Uses only the first character of char_to_pad and a space when it is Nothing or ""; longer
    ''' input is cut to length.
    ''' </summary>
    Public Shared Function PadCharAtEnd(ByVal str As String, ByVal length As Integer, ByVal char_to_pad As String) As String
        If str.Length >= length Then Return str.Substring(0, length)
        If IsNothing(char_to_pad) OrElse char_to_pad = "" Then char_to_pad = " " Else If char_to_pad.Length > 1 Then char_to_pad = char_to_pad.Substring(0, 1)
        Return str & Repeat(char_to_pad, length - str.Length)
    End Function

    ''' <summary>
    ''' Like PadCharAtEnd but pads on the left, as in right-aligned fixed-width fields.
    ''' </summary>
    Public Shared Function PadCharInFront(ByVal str As String, ByVal length As Integer, ByVal char_to_pad As String) As String
        If str.Length >= length Then Return str.Substring(0, length)
        If IsNothing(char_to_pad) OrElse char_to_pad = "" Then char_to_pad = " " Else If char_to_pad.Length > 1 Then char_to_pad = char_to_pad.Substring(0, 1)
        Return Repeat(char_to_pad, length - str.Length) & str
    End Function

    ''' <summary>
    ''' Used to fit caller keys to the key size before encryption: "ab" padded to 5 gives "ab000",
    ''' and longer text is cut.
    ''' </summary>
    Public Shared Function PadZeroAtEnd(ByVal str As String, ByVal length As Integer) As String
        If str.Length >= length Then Return str.Substring(0, length)
        Return str & Repeat("0", length - str.Length)
    End Function

    ''' <summary>
    ''' "42" padded to 5 gives "00042"; longer text keeps its first length characters, not its last.
    ''' </summary>
    Public Shared Function PadZeroInFront(ByVal str As String, ByVal length As Integer) As String
        If str.Length >= length Then Return str.Substring(0, length)
        Return Repeat("0", length - str.Length) & str
    End Function
#End Region

    ''' <summary>
    ''' Replaces every match of oldValue regardless of case. Where newValue contains oldValue
    ''' literally, that part takes the matched text's own casing, so replacing "world" with
    ''' "&lt;b&gt;world&lt;/b&gt;" in "Hello WORLD" gives "Hello &lt;b&gt;WORLD&lt;/b&gt;".
    ''' </summary>
    Public Shared Function ReplaceCaseInsensitive(ByVal str As String, ByVal oldValue As String, ByVal newValue As String) As String
        Dim last_id As Integer
        last_id = str.ToLower.IndexOf(oldValue.ToLower)
        Do While last_id >= 0
            Dim newstr As String
            If last_id > 0 Then
                newstr = str.Substring(0, last_id)
            Else
                newstr = ""
            End If
            ' This substitution is what carries over the matched text's casing into the inserted
            ' value.
            newstr &= newValue.Replace(oldValue, str.Substring(last_id, oldValue.Length))
            newstr &= str.Substring(last_id + oldValue.Length)
            str = newstr
            ' The next search starts after the inserted text, so a newValue that contains oldValue
            ' is not matched again and the loop ends.
            last_id = str.ToLower.IndexOf(oldValue.ToLower, last_id + newValue.Length)
        Loop
        Return str
    End Function


#Region "Files"

    ''' <summary>
    ''' Returns file extension in all lowercase
    ''' </summary>
    ''' <param name="filepath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileExtension(ByVal filepath As String) As String
        ' Returns the text after the last dot in lower case and trimmed, or "unknown" for blank
        ' input or a name with no dot.
        If IsNothing(filepath) OrElse filepath.Trim = "" Then Return "unknown"
        Dim loc As Integer = filepath.LastIndexOf(".")
        If loc > -1 Then
            Return filepath.Substring(loc + 1).Trim.ToLower
        Else
            Return "unknown"
        End If
    End Function

    ''' <summary>
    ''' Checks both names, then delegates to Zip_Files with a one-item list; errors come back in
    ''' prefError with a False result.
    ''' </summary>
    Public Shared Function Zip_File(ByVal pInputFileName As String, ByVal pOutputFileName As String, ByRef prefError As String, _
                                    Optional ByVal pCompressionLevel As Integer = 6, _
                                    Optional ByVal pEmbedOriginalFilePath As Boolean = False, _
                                    Optional ByVal pZipFileComment As String = "") As Boolean
        If pInputFileName.Trim = "" Then
            prefError = "TELRATEC: Input File Name cannot be empty."
            Return False
        End If
        If pOutputFileName.Trim = "" Then
            prefError = "TELRATEC: Output File Name cannot be empty."
            Return False
        End If
        Dim lst As New List(Of String)
        lst.Add(pInputFileName)
        Return Zip_Files(lst, pOutputFileName, prefError, pCompressionLevel, pEmbedOriginalFilePath, pZipFileComment)
    End Function

    ''' <summary>
    ''' Creates a new archive at pOutputFileName from the listed files; failures are reported in
    ''' prefError and the archive object is disposed in every case.
    ''' </summary>
    Public Shared Function Zip_Files(ByVal pInputFileNamesList As List(Of String), ByVal pOutputFileName As String, ByRef prefError As String, _
                                    Optional ByVal pCompressionLevel As Integer = 6, _
                                    Optional ByVal pEmbedOriginalFilePath As Boolean = False, _
                                    Optional ByVal pZipFileComment As String = "") As Boolean
        If pInputFileNamesList.Count = 0 Then
            prefError = "TELRATEC: At least one file should be specified."
            Return False
        End If
        If pOutputFileName.Trim = "" Then
            prefError = "TELRATEC: Output File Name cannot be empty."
            Return False
        End If
        ' A directory with the same name as the output file is deleted with all its contents
        ' before the archive is written, so the file can take its place.
        If System.IO.Directory.Exists(pOutputFileName) Then
            System.IO.Directory.Delete(pOutputFileName, True)
        End If
        Dim xZip As New Ionic.Zip.ZipFile
        ' Zip64 extensions are used only when sizes or counts need them, keeping small archives
        ' readable by older tools.
        xZip.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
        xZip.Comment = pZipFileComment
        xZip.CompressionLevel = Int_to_Compression_Level(pCompressionLevel)
        Try
            For Each s In pInputFileNamesList
                If pEmbedOriginalFilePath Then
                    xZip.AddFile(s)
                Else
                    ' An empty directory path in the archive stores each file at the archive root;
                    ' two inputs with the same file name would then clash.
                    xZip.AddFile(s, "")
                End If
            Next
            xZip.Save(pOutputFileName)
            Return True
        Catch ex As Exception
            prefError = ex.Message
            Return False
        Finally
            If Not IsNothing(xZip) Then
                xZip.Dispose()
                xZip = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Archives a whole folder with AddDirectory; the same directory deletion, compression mapping
    ''' and error reporting as Zip_Files apply.
    ''' </summary>
    Public Shared Function Zip_Folder(ByVal pInputFolder As String, ByVal pOutputFileName As String, ByRef prefError As String, _
                                    Optional ByVal pCompressionLevel As Integer = 6, _
                                    Optional ByVal pEmbedOriginalFilePath As Boolean = False, _
                                    Optional ByVal pZipFileComment As String = "") As Boolean
        If SpaceIfNull(pInputFolder).Trim = "" Then
            prefError = "TELRATEC: Folder should be specified."
            Return False
        End If
        If pOutputFileName.Trim = "" Then
            prefError = "TELRATEC: Output File Name cannot be empty."
            Return False
        End If
        If System.IO.Directory.Exists(pOutputFileName) Then
            System.IO.Directory.Delete(pOutputFileName, True)
        End If
        Dim xZip As New Ionic.Zip.ZipFile
        xZip.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
        xZip.Comment = pZipFileComment
        xZip.CompressionLevel = Int_to_Compression_Level(pCompressionLevel)
        Try
            xZip.AddDirectory(pInputFolder)
            xZip.Save(pOutputFileName)
            Return True
        Catch ex As Exception
            prefError = ex.Message
            Return False
        Finally
            If Not IsNothing(xZip) Then
                xZip.Dispose()
                xZip = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Extracts every entry under pOutputPath and overwrites existing files without asking; any
    ''' failure, such as a missing or damaged archive, gives False.
    ''' </summary>
    Public Shared Function Unzip(ByVal pZipFilePath As String, ByVal pOutputPath As String) As Boolean
        Try
            If SpaceIfNull(pZipFilePath).Trim = "" Then Return False
            If SpaceIfNull(pOutputPath).Trim = "" Then Return False

            Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(pZipFilePath)
                Dim xEnt As Ionic.Zip.ZipEntry
                For Each xEnt In zip1
                    xEnt.Extract(pOutputPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same extraction from an archive held in memory; Nothing or an empty output path gives False.
    ''' </summary>
    Public Shared Function Unzip(ByVal pZipFileContent As Byte(), ByVal pOutputPath As String) As Boolean
        Try
            If IsNothing(pZipFileContent) Then Return False
            If SpaceIfNull(pOutputPath).Trim = "" Then Return False

            Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New MemoryStream(pZipFileContent))
                Dim xEnt As Ionic.Zip.ZipEntry
                For Each xEnt In zip1
                    xEnt.Extract(pOutputPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds files to an existing archive, or creates one if none exists, and saves it in place; the
    ''' archive comment and compression level are replaced by the given values.
    ''' </summary>
    Public Shared Function Add_Files_To_Zip_File(ByVal pInputFileNamesList As List(Of String), ByVal pOutputFileName As String, ByRef prefError As String, _
                                    Optional ByVal pCompressionLevel As Integer = 6, _
                                    Optional ByVal pEmbedOriginalFilePath As Boolean = False, _
                                    Optional ByVal pZipFileComment As String = "") As Boolean
        If pInputFileNamesList.Count = 0 Then
            prefError = "TELRATEC: At least one file should be specified."
            Return False
        End If
        If pOutputFileName.Trim = "" Then
            prefError = "TELRATEC: Output File Name cannot be empty."
            Return False
        End If
        Dim xZip As Ionic.Zip.ZipFile
        ' An existing output file is opened as an archive; if that fails the error is thrown to
        ' the caller, since this happens before the Try.
        If System.IO.File.Exists(pOutputFileName) Then
            xZip = Ionic.Zip.ZipFile.Read(pOutputFileName)
        Else
            xZip = New Ionic.Zip.ZipFile
        End If
        xZip.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
        xZip.Comment = pZipFileComment
        xZip.CompressionLevel = Int_to_Compression_Level(pCompressionLevel)
        Try
            For Each s In pInputFileNamesList
                If pEmbedOriginalFilePath Then
                    xZip.AddFile(s)
                Else
                    xZip.AddFile(s, "")
                End If
            Next
            xZip.Save(pOutputFileName)
            Return True
        Catch ex As Exception
            prefError = ex.Message
            Return False
        Finally
            If Not IsNothing(xZip) Then
                xZip.Dispose()
                xZip = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Maps 0-9 to the matching compression level, with 1 as fastest and 9 as best compression; any
    ''' other number falls back to level 6.
    ''' </summary>
    Private Shared Function Int_to_Compression_Level(ByVal val As Integer) As Ionic.Zlib.CompressionLevel
        If val = 0 Then
            Return Ionic.Zlib.CompressionLevel.None
        ElseIf val = 1 Then
            Return Ionic.Zlib.CompressionLevel.BestSpeed
        ElseIf val = 2 Then
            Return Ionic.Zlib.CompressionLevel.Level2
        ElseIf val = 3 Then
            Return Ionic.Zlib.CompressionLevel.Level3
        ElseIf val = 4 Then
            Return Ionic.Zlib.CompressionLevel.Level4
        ElseIf val = 5 Then
            Return Ionic.Zlib.CompressionLevel.Level5
        ElseIf val = 6 Then
            Return Ionic.Zlib.CompressionLevel.Level6
        ElseIf val = 7 Then
            Return Ionic.Zlib.CompressionLevel.Level7
        ElseIf val = 8 Then
            Return Ionic.Zlib.CompressionLevel.Level8
        ElseIf val = 9 Then
            Return Ionic.Zlib.CompressionLevel.BestCompression
        Else
            Return Ionic.Zlib.CompressionLevel.Level6
        End If
    End Function
#End Region

#Region "DB_TELRATEC_Related"

    Private Const DEFAULT_DONGLE_HOST As String = "localhost"
    Private Const DEFAULT_DONGLE_HOST_PORT As Integer = 19810

    ''' <summary>
    ''' Queries server for the valid licensing information.
    ''' </summary>
    ''' <param name="pExternalID"></param>
    ''' <returns>If result contains exception, it returns empty license info</returns>
    ''' <remarks></remarks>
    Public Shared Function Get_Licence_Info(Optional ByVal pExternalID As String = Nothing) As clsLicenseInfo
        ' Asks the licence server for this installation's licence and always returns an object,
        ' never Nothing: on failure it carries empty ids and the error text. Calls are serialised
        ' on objLock so only one request runs at a time.
        Dim resLic As clsLicenseInfo = Nothing
        If IsNothing(objLock) Then objLock = New Object()
        ' Requests are serialised so concurrent callers do not query the server at the same
        ' moment.
        SyncLock (objLock)
            Dim m As TELRATECDongleClient
            Try
                m = New TELRATECDongleClient

                ' A fresh random GUID encrypted with the built-in key goes along with each
                ' request.
                Dim xEncKey As String = Encrypt_Global_Key(Utilities.CreateGUID)

                Dim xDBSignature As String = Get_Active_DB_Identifier(pExternalID)
                Dim xExceptionMessage As String = ""

                resLic = m.Get_License_From_Server(xDBSignature, xEncKey, xExceptionMessage)

                ' A Nothing reply becomes an empty licence with ValuesReady False and is logged. A
                ' non-Nothing reply is marked ready only when no exception message came back with
                ' it.
                If IsNothing(resLic) Then
                    resLic = New clsLicenseInfo
                    resLic.ClientID = ""
                    resLic.ClientName = ""
                    resLic.KeyValue = ""
                    resLic.ValuesReady = False
                    resLic.ExceptionMessage = xExceptionMessage
                    Utilities.Log("TELRATEC.Utilities 2005", "505 - " & xExceptionMessage)
                    Return resLic
                Else
                    '***************************************
                    '* DO NOT LOG PASSWORD AND PARAMETERS! *
                    '***************************************

                    resLic.ValuesReady = (xExceptionMessage = "")
                    Return resLic
                End If
            Catch ex As Exception
                ' An exception yields an empty licence with ExceptionOccured set and the full
                ' exception text, and the message is logged; the exception itself is not rethrown.
                resLic = New clsLicenseInfo
                resLic.ClientID = ""
                resLic.ClientName = ""
                resLic.KeyValue = ""
                Utilities.Log("TELRATEC.Utilities 2005", "103 - Exception in TELRATECDongle->Get_Licence_Info: " & ex.Message)
                resLic.ExceptionOccured = True
                resLic.ExceptionMessage = ex.ToString
                Return resLic
            End Try
        End SyncLock

    End Function

#End Region

#Region "Misc"

    ''' <summary>
    ''' Lists the calling frames, one per line, as class, tab, colon, tab, return type and method
    ''' with its parameter types and names. Classes in the skip list are left out, and the list
    ''' stops at the first class in the stop list. Names are compared in lower case and trimmed, and
    ''' any failure returns an error text instead of throwing.
    ''' </summary>
    Public Shared Function Get_Stack_Trace_Info(Optional pListClasses2Skip As List(Of String) = Nothing,
                                                Optional pListClasses2StopAt As List(Of String) = Nothing) As String

        Dim xRes As StringBuilder
        Dim stackFrames As StackFrame()
        Dim i As Integer
        Dim classname As String
        Dim stackFrame As StackFrame
        Dim j As Integer
        Dim methodBase As MethodBase
        Dim parameters As ParameterInfo()
        Dim returntype As String
        Try


            xRes = New StringBuilder

            stackFrames = (New StackTrace).GetFrames
            ' Starting at index 1 leaves out this method's own frame.
            i = 1
            ' The caller's lists are normalised in place, so their entries are lower-cased and
            ' trimmed after the call.
            If Not IsNothing(pListClasses2Skip) Then
                For j = 0 To pListClasses2Skip.Count - 1
                    pListClasses2Skip(j) = pListClasses2Skip(j).ToLower.Trim
                Next
            End If

            If Not IsNothing(pListClasses2StopAt) Then
                For j = 0 To pListClasses2StopAt.Count - 1
                    pListClasses2StopAt(j) = pListClasses2StopAt(j).ToLower.Trim
                Next
            End If

            While i < stackFrames.Length
                stackFrame = stackFrames(i)
                methodBase = stackFrame.GetMethod
                returntype = "?"
                If TypeOf methodBase Is MethodInfo Then returntype = CType(methodBase, MethodInfo).ReturnType.Name
                classname = If(methodBase.ReflectedType IsNot Nothing, methodBase.ReflectedType.Name, String.Empty)
                ' Skipped classes are passed over but the walk continues, whereas a stop-list
                ' match ends it; a class in both lists is skipped.
                If Not IsNothing(pListClasses2Skip) AndAlso pListClasses2Skip.Contains(classname.ToLower.Trim) Then
                    i += 1
                    Continue While
                Else
                    If Not IsNothing(pListClasses2StopAt) AndAlso pListClasses2StopAt.Contains(classname.ToLower.Trim) Then
                        Exit While
                    End If
                End If

                ' Format arguments are placed out of order so the line reads class, then return
                ' type, then method name.
                xRes.Append(String.Format("{0}" & vbTab & ":" & vbTab & "{2} {1}", classname, methodBase.Name, returntype))

                parameters = methodBase.GetParameters()
                xRes.Append("(")
                j = 0
                While j < parameters.Length
                    xRes.Append(parameters(j).ParameterType.Name & " " & parameters(j).Name)
                    If j < parameters.Length - 1 Then
                        xRes.Append(", ")
                    End If
                    j += 1
                End While

                xRes.Append(")")
                xRes.Append(vbCrLf)
                i += 1
            End While
            Return xRes.ToString.TrimEnd(vbCrLf.ToCharArray)
        Catch ex As Exception
            Return "Get_Stack_Trace_Info failed. Ex : " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Stores the current ticks under the STOPWATCH session key, replacing any earlier start;
    ''' outside a web request or without a session it does nothing.
    ''' </summary>
    Public Shared Sub Stopwatch_Start()
        If IsNothing(System.Web.HttpContext.Current) Then Exit Sub
        If IsNothing(System.Web.HttpContext.Current.Session) Then Exit Sub
        Dim xSession As System.Web.SessionState.HttpSessionState = System.Web.HttpContext.Current.Session
        If IsNothing(xSession) Then Exit Sub
        If Not IsNothing(xSession.Item("STOPWATCH")) Then xSession.Remove("STOPWATCH")
        xSession.Add("STOPWATCH", Now.Ticks.ToString)
    End Sub

    ''' <summary>
    ''' Retuns difference in seconds. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Stopwatch_Stop() As String
        ' Returns elapsed seconds since Stopwatch_Start as text rounded to two decimals, such as
        ' "1.25 secs". The start value is kept, so repeated calls keep measuring from the same
        ' start.
        If IsNothing(System.Web.HttpContext.Current) Then Return "No sessions found"
        If IsNothing(System.Web.HttpContext.Current.Session) Then Return "No sessions found"
        Dim xSession As System.Web.SessionState.HttpSessionState = System.Web.HttpContext.Current.Session
        If IsNothing(xSession) Then Return "No sessions found"
        If IsNothing(xSession.Item("STOPWATCH")) Then Return "No value, use Stopwatch_Start first!"
        Try
            Dim xRes As Long
            Dim xTicksNow As Long
            Dim xTicksThen As Long


            xTicksNow = DateTime.Now.Ticks
            xTicksThen = Convert.ToInt64(xSession.Item("STOPWATCH"))
            xRes = xTicksNow - xTicksThen

            ' 10,000,000 ticks make one second.
            Return (Math.Round(Decimal.Divide(CDec(xRes), 10000000), 2)).ToString("#,##0.00") & " secs"
        Catch ex As Exception
            Return "Error : " & ex.Message
        End Try
    End Function


#End Region

#Region "ASCII"

    ''' <summary>
    ''' Replaces every character that Char.IsDigit accepts with the Eastern Arabic numeral of the
    ''' same value and copies all other characters unchanged; a Nothing input throws.
    ''' </summary>
    Public Shared Function ConvertToEasternArabicNumerals(ByVal input As String) As String
        Dim utf8 As New System.Text.UTF8Encoding()
        Dim decoder As System.Text.Decoder = utf8.GetDecoder()

        Dim xOutput As New StringBuilder()

        Dim charBuffer As Char() = New Char(0) {}
        Dim c As Char
        Dim bytes As [Byte]() = New [Byte](1) {&HD9, &HA0}
        Dim chars As Char() = input.ToCharArray()

        For Each c In chars
            ' A digit is converted to an Eastern Arabic numeral: its UTF-8 encoding
            ' is &HD9 followed by &HA0 (160) plus the value of the digit.
            If [Char].IsDigit(c) Then
                ' For '7' the second byte becomes 160 + 7 = 167; Char.IsDigit also accepts other
                ' Unicode decimal digits, which are mapped by their numeric value as well.
                bytes(1) = Convert.ToByte((160 + [Char].GetNumericValue(c)))

                ' The decoder returns the Unicode character for the two bytes.
                decoder.GetChars(bytes, 0, 2, charBuffer, 0)

                xOutput.Append(charBuffer(0))
            Else
                xOutput.Append(c)
            End If

        Next

        Return xOutput.ToString()
    End Function

    'Tag image name to deal with name collision!
    Private Const TAG_PREFIX As String = "_@"

    ''' <summary>
    ''' Tags use base 36, written with digits 0-9 and upper-case letters A-Z.
    ''' </summary>
    Private Const TAG_BASE As Integer = 36

    ''' <summary>
    ''' chk if image name is tagged
    ''' </summary>
    ''' <param name="pFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Is_Filename_Tagged(ByVal pFilename As String) As Boolean
        ' Only checks for the "_@" marker; it does not check that a valid tag follows it.
        If pFilename = Nothing OrElse pFilename.Trim = "" Then Return False
        If pFilename.Contains(TAG_PREFIX) = False Then Return False
        Return True
    End Function


    ''' <summary>
    ''' returns image name with tag.
    ''' </summary>
    ''' <param name="pFilename"></param>
    ''' <param name="pDocID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Add_Filename_Tag(ByVal pFilename As String, ByVal pDocID As Integer) As String
        'Example of a valid (generated) file name : ABCD_@DefghiJklmNoPqr.jpg
        If pFilename = Nothing OrElse pFilename.Trim = "" Then Return ""

        Dim xExt As String = Path.GetExtension(pFilename)
        If xExt = "" Then Return pFilename

        ' String.Replace changes every occurrence of the extension text, so the tag appears
        ' wherever that text occurs in the name, not only at the end.
        Dim xTag As String = Convert_Decimal_To_Any_Base(pDocID, TAG_BASE)
        Return pFilename.Replace(xExt, TAG_PREFIX & xTag & xExt)
    End Function


    ''' <summary>
    ''' chk if if image name is tagged and returns a valid file name back.
    ''' </summary>
    ''' <param name="pFilename"></param>
    ''' <param name="prefDocID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Remove_Filename_Tag(ByVal pFilename As String, ByRef prefDocID As Integer) As String
        'Example of a valid (generated) file name : ABCD_@DefghiJklmNoPqr.jpg
        prefDocID = -1
        ' prefDocID is -1 unless a tag is read successfully; untagged names and names without an
        ' extension come back unchanged.
        If pFilename = Nothing OrElse pFilename.Trim = "" Then Return ""

        If pFilename.Contains(TAG_PREFIX) = False Then Return pFilename

        Dim xExt As String = Path.GetExtension(pFilename)
        If xExt = "" Then Return pFilename

        '# Look for tag start sign ("_@")
        '# Cut all characters after tag start sign and before extension
        '# The remaining is tag characters
        '# Any unexpected, unknown or illegal characters in tag characters (with prep){(,[ etc.
        '#   does not represent a tag]} etc.
        '# Translate tag characters to generate docId

        Dim xPureFilename As String
        Dim xTagStartLast As Integer
        Dim xTagString As String
        Dim xTagCleanLoc As Integer

        ' The last "_@" is used, so a name tagged more than once keeps its earlier tags in the
        ' returned name.
        xTagStartLast = pFilename.LastIndexOf(TAG_PREFIX)
        If xTagStartLast = -1 Then Return pFilename

        xPureFilename = pFilename.Substring(0, xTagStartLast)
        xTagString = pFilename.Substring(xTagStartLast + TAG_PREFIX.Length).Replace(xExt, "")


        ' Text added after the tag by copying or renaming, such as " (1)" or "[2]", is cut at the
        ' first '(', '[', space or '{' and trimmed; "photo_@2S (1).jpg" gives the tag "2S", the id
        ' 100 and the name "photo.jpg".
        xTagCleanLoc = xTagString.IndexOf("(")
        If xTagCleanLoc = -1 Then
            xTagCleanLoc = xTagString.IndexOf("[")
            If xTagCleanLoc = -1 Then
                xTagCleanLoc = xTagString.IndexOf(" ")
                If xTagCleanLoc = -1 Then
                    xTagCleanLoc = xTagString.IndexOf("{")
                End If
            End If
        End If
        If xTagCleanLoc > -1 Then
            xTagString = xTagString.Substring(0, xTagCleanLoc).Trim
        End If

        ' If the tag cannot be converted the name is returned untouched, tag included, with
        ' prefDocID -1.
        Try
            prefDocID = Convert_to_Decimal_Base(xTagString, TAG_BASE)
            Return xPureFilename & xExt
        Catch ex As Exception
            prefDocID = -1
            Return pFilename
        End Try

    End Function

#End Region

#Region "Numbers"
    ''' <summary>
    ''' Converts a non-negative Integer to text in pBase, for example 100 in base 36 gives "2S"; the
    ''' first step only parses the decimal text back.
    ''' </summary>
    Public Shared Function Convert_Decimal_To_Any_Base(ByVal pVal As Integer, ByVal pBase As Integer) As String
        Dim xBase10Val As Integer = ToBase10(pVal.ToString, 10)
        Dim xAnyBaseVal As String = FromBase10(xBase10Val, pBase)
        Return xAnyBaseVal
    End Function

    ''' <summary>
    ''' Reads text in pFromBase and returns its decimal value, for example "2S" in base 36 gives
    ''' 100.
    ''' </summary>
    Public Shared Function Convert_to_Decimal_Base(ByVal pVal As String, ByVal pFromBase As Integer) As Integer
        Dim xBase10Val As Integer = ToBase10(pVal, pFromBase)
        Dim xAnyBaseVal As String = FromBase10(xBase10Val, 10)
        Return Convert.ToInt32(xAnyBaseVal)
    End Function


    'http://www.devx.com/vb2themax/Tip/18709
    'Function takes any base value and converts to any other base    
    Private Shared Function ToBase(ByVal number As String, ByVal start_base As Integer, ByVal target_base As Integer) As String
        ' Goes through base 10 between any two bases.
        Dim b10 As Integer = ToBase10(number, start_base)

        Return FromBase10(b10, target_base)
    End Function

    ''' <summary>
    ''' Returns 0 for bases outside 2-144. Each character's value is multiplied by base to the power
    ''' of its position, counting down from the left. Base 10 goes straight to Convert.ToInt32,
    ''' which throws on non-digits.
    ''' </summary>
    Private Shared Function ToBase10(ByVal number As String, ByVal start_base As Integer) As Integer
        'valid bases
        If start_base < 2 OrElse start_base > 144 Then Return 0

        'look for quick route (already base 10)
        If start_base = 10 Then Return Convert.ToInt32(number)

        Dim nums() As Char = number.ToCharArray()
        Dim power As Integer = nums.Length - 1
        Dim base As Integer = start_base
        Dim b10 As Integer = 0
        Dim tmp As Integer
        For Each c As Char In nums
            ' Char.IsNumber also accepts non-ASCII digits, but Integer.Parse of those may throw,
            ' which ends in the caller's Catch.
            If Char.IsNumber(c) Then
                tmp = Integer.Parse(c.ToString)
            Else
                ' Letters count as their code minus 55, so 'A' is 10 and 'Z' is 35; lower-case
                ' letters give values above 35 instead of raising an error.
                tmp = Convert.ToInt32(c) - 55
            End If
            b10 += tmp * Convert.ToInt32(Math.Pow(base, power))
            power -= 1
        Next
        Return b10
    End Function


    ''' <summary>
    ''' Repeated division collects the remainders from least to most significant and prepends each
    ''' one, writing values from 10 up as letters by adding 55 to the code; 100 in base 36 gives
    ''' remainder 28 ('S') and quotient 2, so "2S". Bases outside 2-144 give "".
    ''' </summary>
    Private Shared Function FromBase10(ByVal number As Integer, ByVal target_base As Integer) As String
        'valid bases
        If target_base < 2 OrElse target_base > 144 Then Return ""

        'look for quick route (already base 10)
        If target_base = 10 Then Return number.ToString()

        Dim base As Integer = target_base
        Dim num As Integer = number
        Dim remainder As Integer
        Dim res As String = ""
        ' The loop stops once the quotient is below the base; that last quotient becomes the
        ' leading digit below.
        While num >= base
            remainder = (num Mod base)            'find remainder
            num = num \ base                      'set with quotient. if < than base, will exit
            'add remainder to result string. if remainder is > 10, convert to letter
            If remainder < 10 Then
                res = remainder.ToString & res
            Else
                res = Convert.ToChar(remainder + 55).ToString & res
            End If
        End While

        'last quotient
        If num < 10 Then
            res = num.ToString & res
        Else
            res = Convert.ToChar(num + 55).ToString & res
        End If
        Return res
    End Function

#End Region

End Class
