' Exercises the INI, XML and RSS parsers and the hash helpers on temporary files, literal text and
' LocalHttp URLs. Each parser is checked for a successful load and for lookups of present and
' missing entries. Each must also return False on malformed or unreachable input.
Imports System.Text
Imports TELRATEC

Public Class ParserTests

    ''' <summary>
    ''' The second item has no link and no pubDate, which tests the empty URL and Date.MinValue
    ''' defaults below.
    ''' </summary>
    Private Const RSS As String = "<?xml version=""1.0""?><rss version=""2.00""><channel><title>Haberler</title>" &
        "<link>http://127.0.0.1/news</link><description>Son haberler</description><language>tr</language>" &
        "<lastBuildDate>Tue, 10 Jun 2003 04:00:00 GMT</lastBuildDate>" &
        "<item><title>Bir</title><link>http://127.0.0.1/1</link><description>ilk</description><pubDate>Wed, 11 Jun 2003 09:30:00 GMT</pubDate></item>" &
        "<item><title>Iki</title><description>ikinci</description></item></channel></rss>"

    <Fact>
    Public Sub IniFileIsOpenedReadChangedSavedAndCreated()
        Dim lFile As String = Path.GetTempFileName()
        File.WriteAllText(lFile, "# settings" & vbCrLf & "url=http://127.0.0.1/a?b=c" & vbCrLf & " name = Belge " & vbCrLf & "#skip=1" & vbCrLf)
        Dim lIni As New CBKINIParser()
        Assert.True(lIni.Open(lFile))
        Assert.Equal("http://127.0.0.1/a?b=c", lIni.GetProperty("url"))
        Assert.Equal("Belge", lIni.GetProperty("name"))
        ' Lines starting with # are kept as comments, not keys, so looking one up throws.
        Assert.Throws(Of KeyNotFoundException)(Function() lIni.GetProperty("#skip"))
        lIni.SetProperty("name", "Yeni")
        lIni.SetProperty("count", "3")
        lIni.SetProperty("count", "4")
        Assert.Equal("4", lIni.GetProperty("count"))
        Assert.True(lIni.Save())
        ' Save rewrites every loaded key as key = value with trimmed parts and keeps comment lines
        ' where they were. Keys added by SetProperty are appended as key=value, so url gains
        ' spaces though its value never changed.
        Assert.Equal("# settings" & vbCrLf & "url = http://127.0.0.1/a?b=c" & vbCrLf & "name = Yeni" & vbCrLf & "#skip=1" & vbCrLf & "count=4" & vbCrLf, File.ReadAllText(lFile))

        ' Create starts from an empty property set, so saving leaves only the new key.
        Assert.True(lIni.Create(lFile))
        lIni.SetProperty("only", "1")
        lIni.Save()
        Assert.Equal("only=1" & vbCrLf, File.ReadAllText(lFile))

        File.WriteAllText(lFile, "a=1" & vbCrLf & "a=2" & vbCrLf)
        ' A key repeated in the file makes Open throw instead of returning False.
        Assert.Throws(Of ArgumentException)(Function() New CBKINIParser().Open(lFile))
        File.Delete(lFile)
    End Sub

    <Fact>
    Public Sub XmlIsLoadedFromTextFileAndUrlQueriedAndSaved()
        Dim lXml As String = "<root><doc id=""7"" name=""a""/><doc id=""8""/><meta>m</meta></root>"
        Dim p As New CBKXMLParser()
        Assert.True(p.LoadFromText(lXml))
        Dim lRoot = p.FetchNode(p.ChildNodes, "root")
        ' With two doc children FetchNode returns the second, so the id read is 8, not 7.
        Assert.Equal("8", p.FetchAttribute(p.FetchNode(lRoot.ChildNodes, "doc"), "id").Value)
        Assert.Null(p.FetchAttribute(lRoot, "id"))
        Assert.Null(p.FetchNode(lRoot.ChildNodes, "none"))
        Assert.Equal(2, p.FetchNodes("/root/doc").Count)
        ' The node overload takes a path relative to that node.
        Assert.Equal("m", p.FetchNodes(lRoot, "meta")(0).InnerText)

        Dim lFile As String = Path.GetTempFileName()
        p.SaveToFile(lFile)
        Dim q As New CBKXMLParser()
        Assert.True(q.LoadFromFile(lFile))
        Assert.Equal(2, q.FetchNodes("//doc").Count)
        File.Delete(lFile)
        Assert.False(q.LoadFromText("<root><open></root>"))
        Assert.False(q.LoadFromFile(lFile))

        ' The body is encoded in ISO-8859-9 and the charset is named only in the Content-Type
        ' header, so Şişli comes back intact only if LoadFromUrl decodes with that charset.
        Using lHttp As New LocalHttp("text/xml; charset=iso-8859-9", Encoding.GetEncoding("iso-8859-9").GetBytes("<r><t>Şişli</t></r>"))
            Dim u As New CBKXMLParser()
            Assert.True(u.LoadFromUrl(lHttp.Url))
            Assert.Equal("Şişli", u.FetchNodes("/r/t")(0).InnerText)
        End Using
        ' An address with no server gives False rather than an exception.
        Assert.False(New CBKXMLParser().LoadFromUrl("http://127.0.0.1:1/none.xml"))
    End Sub

    <Fact>
    Public Sub RssFeedIsLoadedFromTextFileAndHttp()
        Dim f As New CBKRSSFeed()
        Assert.True(f.LoadFromText(RSS))
        Assert.Equal(RSSVersion.version_2_00, f.Version)
        Assert.Equal("Haberler", f.Header.Title)
        Assert.Equal("http://127.0.0.1/news", f.Header.Link.AbsoluteUri)
        ' Feed dates given in GMT are compared after ToLocalTime, so LastBuildDate and PubDate
        ' hold local time.
        Assert.Equal(New Date(2003, 6, 10, 4, 0, 0, DateTimeKind.Utc).ToLocalTime(), f.Header.LastBuildDate)
        Assert.Equal(2, f.Items.Count)
        Assert.Equal(New Date(2003, 6, 11, 9, 30, 0, DateTimeKind.Utc).ToLocalTime(), f.Items(0).PubDate)
        Assert.Equal(Date.MinValue, f.Items(1).PubDate)
        Assert.Equal("http://127.0.0.1/1", f.ItemsDV(0)(CBKRSSFeed.FLD_URL))
        Assert.Equal("", f.ItemsDV(1)(CBKRSSFeed.FLD_URL))
        Assert.Equal("ikinci", f.ItemsDV(1)(CBKRSSFeed.FLD_Description))

        Dim lFile As String = Path.GetTempFileName()
        ' Version 2.0 maps to the same enum value as 2.00.
        File.WriteAllText(lFile, RSS.Replace("2.00", "2.0"))
        Dim g As New CBKRSSFeed()
        ' The second argument limits how many items are read: with 1, only the first of the two
        ' items is kept.
        Assert.True(g.LoadFromFile(lFile, 1))
        Assert.Equal(RSSVersion.version_2_00, g.Version)
        Assert.Single(g.Items)
        File.Delete(lFile)
        Assert.False(g.LoadFromText("<rss/>"))

        Using lHttp As New LocalHttp("application/rss+xml", Encoding.UTF8.GetBytes(RSS))
            Dim h As New CBKRSSFeed()
            Assert.True(h.LoadFromHttp(lHttp.Url))
            Assert.Equal("Bir", h.Items(0).Title)
            Assert.Equal("tr", h.Header.Language)
        End Using
    End Sub

    <Fact>
    Public Sub HashesOfFileStringAndBytes()
        Dim lFile As String = Path.GetTempFileName()
        File.WriteAllText(lFile, "abc")
        ' These are the well-known MD5 and SHA-1 digests of abc. File hashes come as uppercase hex
        ' without separators, while the string and byte versions separate bytes with dashes.
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", TELRATECHashing.CBKMD5.GetMD5Hash(lFile))
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", TELRATECHashing.CBKMD5.GetSHA1Hash(lFile))
        File.Delete(lFile)
        Assert.Equal("90-01-50-98-3C-D2-4F-B0-D6-96-3F-7D-28-E1-7F-72", TELRATECHashing.CBKMD5.GetMD5HashFromString("abc"))
        ' Different digests show the string is hashed in an encoding that keeps ğ and ç apart from
        ' ?.
        Assert.NotEqual(TELRATECHashing.CBKMD5.GetMD5HashFromString("a?a?"), TELRATECHashing.CBKMD5.GetMD5HashFromString("ağaç"))
        Assert.Equal("90-01-50-98-3C-D2-4F-B0-D6-96-3F-7D-28-E1-7F-72", TELRATECHashing.CBKMD5.GetMD5HashFromByteArray(Encoding.ASCII.GetBytes("abc")))
        ' The file was deleted above, so these return an error text starting with Error ( instead
        ' of throwing.
        Assert.StartsWith("Error (", TELRATECHashing.CBKMD5.GetMD5Hash(lFile))
        Assert.StartsWith("Error (", TELRATECHashing.CBKMD5.GetSHA1Hash(lFile))
        Assert.StartsWith("Error (", TELRATECHashing.CBKMD5.GetMD5HashFromByteArray(Nothing))
    End Sub

End Class
