' Covers the general Utilities helpers, one area per test: encryption under caller and global
' keys, and SOAP, ASCII and binary serialization. Further tests cover text, number-to-words,
' colour, font and image helpers, Turkish code-page file I/O and zipping. The rest cover
' configuration settings, filename tags with base 36, durations, the session stopwatch and
' stack-trace text. Tests that change the thread culture or HttpContext.Current put it back in a
' Finally.
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports TELRATEC

Public Class UtilitiesTests

    <Fact>
    Public Sub CallerKeyEncryptionRoundTripsAndRejectsWeakOrWrongKeys()
        ' Encrypt and Decrypt take a key already passed through Encrypt_Global_Key. A raw key, or
        ' one made from a short string, throws, and a wrong key makes Decrypt return an empty
        ' string.
        Dim lKey As String = Utilities.Encrypt_Global_Key("belge-anahtari-2024")
        Dim lCipher As String = Utilities.Encrypt("Gizli içerik", lKey)
        Assert.Equal("Gizli içerik", Utilities.Decrypt(lCipher, lKey))
        Assert.Equal("", Utilities.Decrypt(lCipher, Utilities.Encrypt_Global_Key("baska-anahtar-99")))
        Assert.Throws(Of Exception)(Function() Utilities.Encrypt("x", Utilities.Encrypt_Global_Key("short")))
        Assert.Throws(Of Exception)(Function() Utilities.Encrypt("x", "belge-anahtari-2024"))
        ' An empty input of length 0 gives Nothing rather than an empty array.
        Assert.Null(Utilities.Encrypt(New Byte() {}, 0, lKey))

        Dim lBytes As Byte() = {1, 2, 3, 250}
        Dim lSealed As Byte() = Utilities.Encrypt_Global_Key(lBytes, 4)
        Assert.Equal(lBytes, Utilities.Decrypt_Global_Key(lSealed, lSealed.Length))
        ' Encrypt_Global_Key gives the same text for the same input on each call.
        Assert.Equal(Utilities.Encrypt_Global_Key("sabit"), Utilities.Encrypt_Global_Key("sabit"))
        ' Blank input gives an empty string, and text that is not Base64 decrypts to an empty
        ' string. Eight arbitrary bytes fail to decrypt and give Nothing.
        Assert.Equal("", Utilities.Encrypt_Global_Key("   "))
        Assert.Equal("", Utilities.Decrypt_Global_Key("not-base64!"))
        Assert.Null(Utilities.Decrypt_Global_Key(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, 8))
    End Sub

    <Serializable>
    Public Class Note
        Public Text As String
        Public Page As Integer
    End Class

    <Fact>
    Public Sub ObjectsSurviveSoapAsciiAndBinarySerialization()
        Dim lNote As New Note With {.Text = "plain ascii note", .Page = 3}
        Dim lSoap As Note = Utilities.Deserialize(Utilities.Serialize(lNote))
        Assert.Equal("plain ascii note", lSoap.Text)
        lSoap = Utilities.Deserialize(Utilities.Serialize(New Note With {.Text = "Şişli'de ağaç, İğdır"}))
        Assert.Equal("Şişli'de ağaç, İğdır", lSoap.Text)
        ' A 5000-character text checks the ASCII form for null characters on a large payload.
        Assert.DoesNotContain(vbNullChar, Utilities.SerializeASCII(New Note With {.Text = New String("x"c, 5000)}), StringComparison.Ordinal)
        Dim lAscii As Note = Utilities.DeserializeASCII(Utilities.SerializeASCII(lNote))
        Assert.Equal(3, lAscii.Page)
        Dim lList As New List(Of KeyValuePair(Of String, Integer)) From {New KeyValuePair(Of String, Integer)("not", 2)}
        Dim lBack As List(Of KeyValuePair(Of String, Integer)) = Utilities.DeserializeBinary(Utilities.SerializeBinary(lList))
        Assert.Equal(lList, lBack)
        ' Bytes or XML that are not a serialized object throw rather than returning Nothing.
        Assert.ThrowsAny(Of Exception)(Function() Utilities.DeserializeBinary(New Byte() {1, 2, 3}))
        Assert.ThrowsAny(Of Exception)(Function() Utilities.Deserialize("<not soap/>"))
    End Sub

    <Fact>
    Public Sub TextHelpers()
        Dim tr As New CultureInfo("tr-TR")
        ' Turkish letters map to plain Latin forms: Ç to C, ğ to g, ı to i and Ş to S. The
        ' StringBuilder overload with False also drops the spaces.
        Assert.Equal("Cagri Isik OGUS", Utilities.StripTurkishChars("Çağrı Işık ÖĞÜŞ"))
        Assert.Equal("CagriIsik", Utilities.StripTurkishChars(New StringBuilder("Çağrı Işık"), False).ToString())
        ' Each of :, /, ?, space and * becomes an underscore, while the dot and the extension
        ' stay.
        Assert.Equal("a_b_c_d_e_.pdf", Utilities.Convert2SafeFileName("a:b/c?d e*.pdf"))
        Assert.Equal("pdf", Utilities.GetFileExtension("C:\x\Belge.PDF"))
        Assert.Equal("unknown", Utilities.GetFileExtension("README"))
        ' With tr-TR the dotted İ lower-cases to i and ı upper-cases to I, and a word after / also
        ' gets a capital.
        Assert.Equal("Ali ve Veli/Işık", Utilities.ToProperCase("ALİ VE veli/ışık", tr))
        Assert.Equal("Bu bir cümle", Utilities.ToSentenceCase("BU BİR CÜMLE", tr))
        Assert.Equal("Hello world", Utilities.ToSentenceCase("HELLO WORLD"))
        Assert.Equal("", Utilities.ToProperCase("  "))
        Assert.Equal("ab  ", Utilities.PadSpaceAtEnd("ab", 4))
        ' Only the first character of the pad string is used, and an empty pad string falls back
        ' to a space.
        Assert.Equal("ab**", Utilities.PadCharAtEnd("ab", 4, "*-"))
        Assert.Equal("  ab", Utilities.PadCharInFront("ab", 4, ""))
        Assert.Equal("0042", Utilities.PadZeroInFront("42", 4))
        Assert.Equal("4200", Utilities.PadZeroAtEnd("42", 4))
        ' A value longer than the width is cut to its first characters: abcdef at width 3 gives
        ' abc.
        Assert.Equal("abc", Utilities.PadZeroInFront("abcdef", 3))
        Assert.Equal("****", Utilities.Mask("gizl"))
        Assert.Equal("<b>yeni</b> son", Utilities.ReplaceTagValue("<b>eski</b> son", "yeni", "<b>", "</b>"))
        ' The result keeps the casing of each matched text, so Ab becomes [Ab] and AB becomes
        ' [AB].
        Assert.Equal("[Ab] [AB]", Utilities.ReplaceCaseInsensitive("Ab AB", "ab", "[ab]"))
        ' Only the digits change, each becoming its Eastern Arabic form.
        Assert.Equal("No ٢٠٢٤", Utilities.ConvertToEasternArabicNumerals("No 2024"))
        Assert.Equal(New Object() {1, "a"}, Utilities.CreateObjectArray(1, "a"))
    End Sub

    <Fact>
    Public Sub NumbersAreWrittenOutInWords()
        Dim lCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Pinning the invariant culture keeps the result independent of the machine's culture, and
        ' the original is put back in Finally.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' Turkish output runs the words together with a capital at the start of each group.
            ' 1234.56 gives Bin, Ikiyüzotuzdört, TL and Ellialtı Kuruş, while whole amounts end
            ' with a trailing space and no kuruş part.
            Assert.Equal("BinIkiyüzotuzdört TL Ellialtı Kuruş", Utilities.ConvertToWrittenFormat(1234.56, "TL", "YTL"))
            Assert.Equal("Yüz USD ", Utilities.ConvertToWrittenFormat(100, "USD", "YTL"))
            Assert.Equal("Birmilyon TL ", Utilities.ConvertToWrittenFormat(1000000, "TL", "YTL"))
            Assert.Equal("Ikimilyon TL ", Utilities.ConvertToWrittenFormat(2000000, "TL", "YTL"))
            Assert.Equal("BirmilyonBin TL ", Utilities.ConvertToWrittenFormat(1001000, "TL", "YTL"))
            Assert.Equal("One Thousand Two Hundred Thirty Four DOLLARS and Twenty One Cents", Utilities.ConvertToWrittenFormat(1234.21, "USD", "ENG"))
            ' In English, zero cents is written as No Cents.
            Assert.Equal("One EURO and No Cents", Utilities.ConvertToWrittenFormat(1, "EUR", "ENG"))
            ' French results carry padding, so they are trimmed: 81 becomes Quatre-vingt un and
            ' 2000000000 becomes Deux milliard.
            Assert.Equal("Quatre-vingt un", Utilities.ConvertToWrittenFormat(81, "EUR", "FRN").Trim())
            Assert.Equal("Un", Utilities.ConvertToWrittenFormat(1, "EUR", "FRN").Trim())
            Assert.Equal("Un million", Utilities.ConvertToWrittenFormat(1000000, "EUR", "FRN").Trim())
            Assert.Equal("Deux milliard", Utilities.ConvertToWrittenFormat(2000000000, "EUR", "FRN").Trim())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Public Sub ColoursAndHexValues()
        Dim r, g, b As Integer
        Utilities.HexColorToRGB("#1A2B3C", r, g, b)
        ' #1A2B3C splits into 1A, 2B and 3C, which are 26, 43 and 60. A string too short to hold
        ' three pairs leaves all three at 255.
        Assert.Equal({26, 43, 60}, {r, g, b})
        Utilities.HexColorToRGB("#12", r, g, b)
        Assert.Equal({255, 255, 255}, {r, g, b})
        ' fff is 15×256 + 15×16 + 15 = 4095, and ab is 10×16 + 11 = 171.
        Assert.Equal(4095, Utilities.Hex2Int("fff"))
        Assert.Equal(171, Utilities.HexToDec("ab"))
        Assert.Equal(Color.FromArgb(26, 43, 60), Utilities.HexToColor("#1A2B3C"))
        Assert.Equal("#0A0B0C", Utilities.ColorToRGB(Color.FromArgb(10, 11, 12)))
        ' The opposite colour subtracts each channel from 255: 1A becomes E5, 2B becomes D4 and 3C
        ' becomes C3, and FF8000 gives 00, 7F and FF.
        Assert.Equal("#E5D4C3", Utilities.Color2OppositeColor("#1A2B3C"))
        Assert.Equal("#007FFF", Utilities.Color2OppositeColor("#FF8000"))
        ' ColorDecrease subtracts the amount from each channel: 0x1A minus 16 is 0x0A.
        Assert.Equal("#0A1B2C", Utilities.ColorDecrease("#1A2B3C", 16))
    End Sub

    <Fact>
    Public Sub FontsAndImagesIncludingImageFromUrl()
        Using f As New Font(FontFamily.GenericSansSerif, 10)
            Assert.True(Utilities.MakeFontBold(f).Bold)
            ' MakeFontBigger and MakeFontSmaller add and subtract points: 10 plus 3 is 13, and 10
            ' minus 2 is 8.
            Assert.Equal(13.0F, Utilities.MakeFontBigger(f, 3).Size)
            Assert.Equal(8.0F, Utilities.MakeFontSmaller(f, 2).Size)
        End Using
        Dim lPng As Byte()
        Using bmp As New Bitmap(40, 20), ms As New MemoryStream()
            bmp.SetPixel(0, 0, Color.Red)
            bmp.Save(ms, Imaging.ImageFormat.Png)
            lPng = ms.ToArray()
        End Using
        Using lHttp As New LocalHttp("image/png", lPng)
            Dim img As Image = Utilities.GetImageFromUrl(lHttp.Url)
            Assert.Equal(New Size(40, 20), img.Size)
            ' Both resizes keep the 2:1 aspect. ResizeImage with 10 gives a 10-pixel height and a
            ' 20-pixel width, and ResizeImage_Width_Based gives a 10-pixel width and a 5-pixel
            ' height.
            Assert.Equal(New Size(20, 10), Utilities.ResizeImage(img, 10).Size)
            Assert.Equal(New Size(10, 5), Utilities.ResizeImage_Width_Based(img, 10).Size)
        End Using
        Using lHttp As New LocalHttp("image/png", Encoding.ASCII.GetBytes("no image"))
            ' A body that is not an image, or a string that is not a URL, gives Nothing instead of
            ' throwing.
            Assert.Null(Utilities.GetImageFromUrl(lHttp.Url))
        End Using
        Assert.Null(Utilities.GetImageFromUrl("not a url"))
    End Sub

    <Fact>
    Public Sub FilesAreWrittenAndReadInTurkishCodePage()
        Dim lFile As String = Path.GetTempFileName()
        Assert.True(Utilities.WriteFile(lFile, "Şişli Ağaç"))
        ' Ten characters in ten bytes shows one byte per character; UTF-8 would need 14, since Ş,
        ' ş, ğ and ç take two bytes each.
        Assert.Equal(10, New FileInfo(lFile).Length)
        Assert.Equal("Şişli Ağaç", Utilities.ReadFile(lFile))
        File.Delete(lFile)
        ' Unlike the hash helpers, ReadFile lets the missing file's exception through.
        Assert.Throws(Of FileNotFoundException)(Function() Utilities.ReadFile(lFile))
        Assert.Equal("abc", Utilities.ByteArray2String(Encoding.ASCII.GetBytes("abc")))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreZippedExtendedAndUnzipped()
        Dim lDir As String = Path.Combine(Path.GetTempPath(), "telratec-zip-" & Guid.NewGuid().ToString("N"))
        Dim lIn As String = Path.Combine(lDir, "in")
        Directory.CreateDirectory(lIn)
        File.WriteAllText(Path.Combine(lIn, "a.txt"), "birinci")
        File.WriteAllText(Path.Combine(lIn, "b.txt"), "ikinci")
        Dim lErr As String = ""
        Try
            Dim lZip As String = Path.Combine(lDir, "one.zip")
            ' Zip_File builds the archive and Add_Files_To_Zip_File adds b.txt to that existing
            ' file, so unzipping gives both files.
            Assert.True(Utilities.Zip_File(Path.Combine(lIn, "a.txt"), lZip, lErr, 9, False, "yorum"))
            Assert.True(Utilities.Add_Files_To_Zip_File(New List(Of String) From {Path.Combine(lIn, "b.txt")}, lZip, lErr))
            Assert.True(Utilities.Unzip(lZip, Path.Combine(lDir, "out1")))
            Assert.Equal("ikinci", File.ReadAllText(Path.Combine(lDir, "out1", "b.txt")))
            Assert.Equal("birinci", File.ReadAllText(Path.Combine(lDir, "out1", "a.txt")))

            Dim lZip2 As String = Path.Combine(lDir, "two.zip")
            Assert.True(Utilities.Zip_Files(New List(Of String) From {Path.Combine(lIn, "a.txt"), Path.Combine(lIn, "b.txt")}, lZip2, lErr, 0))
            Assert.True(Utilities.Unzip(File.ReadAllBytes(lZip2), Path.Combine(lDir, "out2")))
            Assert.Equal(2, Directory.GetFiles(Path.Combine(lDir, "out2")).Length)

            Dim lZip3 As String = Path.Combine(lDir, "three.zip")
            Assert.True(Utilities.Zip_Folder(lIn, lZip3, lErr))
            Assert.True(Utilities.Unzip(lZip3, Path.Combine(lDir, "out3")))
            Assert.Equal("birinci", File.ReadAllText(Path.Combine(lDir, "out3", "a.txt")))

            ' Each argument check reports its own message through the ByRef error text, and a
            ' missing input file returns False with a non-empty message.
            Assert.False(Utilities.Zip_Files(New List(Of String), lZip, lErr))
            Assert.Equal("TELRATEC: At least one file should be specified.", lErr)
            Assert.False(Utilities.Zip_File("", lZip, lErr))
            Assert.Equal("TELRATEC: Input File Name cannot be empty.", lErr)
            Assert.False(Utilities.Zip_Folder(lIn, " ", lErr))
            Assert.Equal("TELRATEC: Output File Name cannot be empty.", lErr)
            Assert.False(Utilities.Zip_File(Path.Combine(lIn, "none.txt"), lZip, lErr))
            Assert.NotEqual("", lErr)
            ' Unzip returns False for bytes that are not an archive and for a path that does not
            ' exist.
            Assert.False(Utilities.Unzip(New Byte() {1, 2, 3}, Path.Combine(lDir, "out4")))
            Assert.False(Utilities.Unzip(Path.Combine(lDir, "none.zip"), Path.Combine(lDir, "out4")))
        Finally
            Directory.Delete(lDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAndDatabaseIdentifierComeFromConfiguration()
        ' the secondary configuration is another program's; OpenExeConfiguration needs that program to exist
        File.WriteAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Secondary.exe"), New Byte() {})
        Assert.Equal("http://127.0.0.1/docs", Utilities._GetSetting("DocumentServer"))
        Assert.Equal("http://127.0.0.1/sign", Utilities._GetSetting("SignatureServer"))
        Assert.Equal("", Utilities._GetSetting("NoSuchSetting"))

        ' The active identifier comes back encrypted under the global key, and a value passed in
        ' is returned unchanged.
        Assert.Equal("dbserver:belgeler", Utilities.Decrypt_Global_Key(Utilities.Get_Active_DB_Identifier()))
        Dim lExternal As String = Utilities.Encrypt_Global_Key("harici")
        Assert.Equal(lExternal, Utilities.Get_Active_DB_Identifier(lExternal))

        Dim dt As New DataTable()
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Rows.Add(1, "bir")
        dt.Rows.Add(2, DBNull.Value)
        ' ToDataView copies the reader's rows into a view, keeping DBNull values and each column's
        ' type.
        Dim dv As DataView = Utilities.ToDataView(dt.CreateDataReader())
        Assert.Equal(2, dv.Count)
        Assert.Equal("bir", dv(0)("Name"))
        Assert.Equal(DBNull.Value, dv(1)("Name"))
        Assert.Equal(GetType(Integer), dv.Table.Columns("ID").DataType)
    End Sub

    <Fact>
    Public Sub FilenameTagsAndBaseConversion()
        ' 1234 is 34×36 + 10. In the 0-9, A-Z alphabet digit 34 is Y and digit 10 is A, so 1234
        ' becomes YA.
        Assert.Equal("YA", Utilities.Convert_Decimal_To_Any_Base(1234, 36))
        Assert.Equal(1234, Utilities.Convert_to_Decimal_Base("YA", 36))
        Assert.Equal("11111111", Utilities.Convert_Decimal_To_Any_Base(255, 2))
        Dim lTagged As String = Utilities.Add_Filename_Tag("resim.jpg", 1234)
        ' The tag is _@ plus the base-36 number, inserted before the extension, and a name without
        ' an extension is left untagged.
        Assert.Equal("resim_@YA.jpg", lTagged)
        Assert.True(Utilities.Is_Filename_Tagged(lTagged))
        Assert.False(Utilities.Is_Filename_Tagged("resim.jpg"))
        Dim lDocID As Integer
        ' Removing the tag also drops the (1) copy suffix and returns the number through lDocID,
        ' while an untagged name sets it to -1.
        Assert.Equal("resim.jpg", Utilities.Remove_Filename_Tag("resim_@YA (1).jpg", lDocID))
        Assert.Equal(1234, lDocID)
        Assert.Equal("resim.jpg", Utilities.Remove_Filename_Tag("resim.jpg", lDocID))
        Assert.Equal(-1, lDocID)
        Assert.Equal("noext", Utilities.Add_Filename_Tag("noext", 5))
    End Sub

    <Fact>
    Public Sub DurationsStopwatchAndStackTrace()
        ' There are 10,000,000 ticks in a second, so 36615000000 is 3661.5 seconds: one hour, one
        ' minute and 1.5 seconds, shown with four decimals and the raw seconds.
        Assert.Equal("1 hours 1 mins 1.5000 secs [raw:3661.5]", Utilities.Format_Duration_Ticks(36615000000L))
        ' 3725 seconds is 3600 + 120 + 5, and units that are zero are left out, so 65 has no hours
        ' and 9 has only seconds.
        Assert.Equal("1 saat 2 dakika 5 saniye", Utilities.Format_Duration_Seconds(3725))
        Assert.Equal("1 dakika 5 saniye", Utilities.Format_Duration_Seconds(65))
        Assert.Equal("9 saniye", Utilities.Format_Duration_Seconds(9))
        ' outside an ASP.NET session the stopwatch has nowhere to keep its start
        Utilities.Stopwatch_Start()
        Assert.Equal("No sessions found", Utilities.Stopwatch_Stop())
        ' A request, a response and an in-process session container are built and attached, so
        ' Stopwatch_Start can keep its start time in the session.
        Dim lContext As New System.Web.HttpContext(New System.Web.HttpRequest("", "http://127.0.0.1/", ""), New System.Web.HttpResponse(New StringWriter()))
        System.Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lContext, New System.Web.SessionState.HttpSessionStateContainer("s1",
            New System.Web.SessionState.SessionStateItemCollection(), New System.Web.HttpStaticObjectsCollection(), 20, True,
            System.Web.HttpCookieMode.UseCookies, System.Web.SessionState.SessionStateMode.InProc, False))
        System.Web.HttpContext.Current = lContext
        Try
            ' The earlier Stopwatch_Start had no session, so this session holds no start value
            ' yet.
            Assert.Equal("No value, use Stopwatch_Start first!", Utilities.Stopwatch_Stop())
            Utilities.Stopwatch_Start()
            Threading.Thread.Sleep(20)
            Assert.Matches("^0\.\d\d secs$", Utilities.Stopwatch_Stop())
        Finally
            ' Clearing HttpContext.Current keeps the built session from leaking into other code on
            ' this thread.
            System.Web.HttpContext.Current = Nothing
        End Try
        ' Passing RuntimeMethodInfo in the second list gives this test's class and method joined
        ' by tab, colon, tab. Naming UtilitiesTests in the first list keeps this class out of the
        ' result.
        Assert.Equal("UtilitiesTests" & vbTab & ":" & vbTab & "Void DurationsStopwatchAndStackTrace()",
                     Utilities.Get_Stack_Trace_Info(Nothing, New List(Of String) From {"RuntimeMethodInfo"}))
        Assert.DoesNotContain("UtilitiesTests", Utilities.Get_Stack_Trace_Info(New List(Of String) From {"UtilitiesTests"}))
    End Sub

End Class
