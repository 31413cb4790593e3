' Reads an RSS document through the CBKXMLParser base, from a file, from text or from a URL. It
' turns the channel into header fields, a list of RSSItem objects and a DataView built from that
' list. Each Load method first fills the inherited Document. PopulateMembers then points
' DocumentRoot at rss/channel, reads the version and header, gathers up to NumberOfItems item
' elements and finally calls CreateDataView. Items, Header, Version and ItemsDV are only current
' after a load returns True; a False result can leave them partly filled or still holding an
' earlier feed.
Imports System.Xml

''' <summary>
''' One feed item whose fields stay unset when the item lacks the matching element, so Title,
''' Description and Link can be Nothing; PubDate is DateTime.MinValue when pubDate is missing or
''' fails to parse.
''' </summary>
Public Class RSSItem
	Public Title As String
	Public Description As String
	Public PubDate As DateTime
	Public Link As System.Uri

End Class

Public Class CBKRSSFeed
	Inherits CBKXMLParser

	Private myRSSVersion As RSSVersion
	Private myRSSItems As List(Of RSSItem)
	Private myRSSHeader As RSSHeader
	Private myRSSItemsDV As DataView
	''' <summary>
	''' Column names of the DataView table; CreateRow fills the columns by position, so the order of
	''' the Columns.Add calls in CreateDataView decides which value lands where, not these names.
	''' </summary>
	Public Const FLD_Title As String = "Title"
	Public Const FLD_Description As String = "Description"
	Public Const FLD_Date As String = "PubDate"
	Public Const FLD_URL As String = "URL"


	Public Property Version() As RSSVersion
		Get
			Return myRSSVersion
		End Get
		Set(ByVal value As RSSVersion)
			myRSSVersion = value
		End Set
	End Property

	Public Property Items() As List(Of RSSItem)
		Get
			Return myRSSItems
		End Get
		Set(ByVal value As List(Of RSSItem))
			myRSSItems = value
		End Set
	End Property

	Public Property ItemsDV() As DataView
		Get
			Return myRSSItemsDV
		End Get
		Set(ByVal value As DataView)
			myRSSItemsDV = value
		End Set
	End Property

	Public Property Header() As RSSHeader
		Get
			Return myRSSHeader
		End Get
		Set(ByVal value As RSSHeader)
			myRSSHeader = value
		End Set
	End Property


	Public Sub New()
		MyBase.New()

		' Items starts empty and Version unknown until a load succeeds; Header is not assigned
		' here.
		myRSSItems = New List(Of RSSItem)
		myRSSVersion = RSSVersion.version_Unknown

	End Sub

	''' <summary>
	''' A NumberOfItems of -1 takes every item and a positive value caps the count; 0 or any other
	''' negative value yields no items.
	''' </summary>
	Public Overloads Function LoadFromFile(ByVal filename As String, Optional ByVal NumberOfItems As Integer = -1) As Boolean
		If MyBase.LoadFromFile(filename) Then
			Return PopulateMembers(NumberOfItems)
		End If
		Return False
	End Function

	Public Overloads Function LoadFromText(ByVal xml As String, Optional ByVal NumberOfItems As Integer = -1) As Boolean
		If MyBase.LoadFromText(xml) Then
			Return PopulateMembers(NumberOfItems)
		End If
		Return False
	End Function

	Public Function LoadFromHttp(ByVal Url As String, Optional ByVal NumberOfItems As Integer = -1) As Boolean

		' Uses the base single-argument LoadFromUrl, so the body is decoded as UTF-8 unless the
		' response headers name a charset.
		If LoadFromUrl(Url) Then
			Return PopulateMembers(NumberOfItems)
		End If
		Return False

	End Function

	Private Function getRSSVersion() As RSSVersion

		' Only the exact strings "0.91", "0.92", "2.00" and "2.0" are recognised; any other version text,
		' or a missing attribute, gives version_Unknown.
		Dim myVersion As RSSVersion = RSSVersion.version_Unknown
		' Looks only at the document's top-level nodes, so rss must be the root element; with
		' duplicates FetchNode returns the last match.
		Dim rssNode As XmlNode = FetchNode(Document.ChildNodes, "rss")
		Dim versionAttr As XmlAttribute = FetchAttribute(rssNode, "version")

		If versionAttr Is Nothing Then
			Return RSSVersion.version_Unknown
		End If

		Dim ver As String = versionAttr.Value

		If ver = "0.91" Then
			myVersion = RSSVersion.version_0_91
		ElseIf ver = "0.92" Then
			myVersion = RSSVersion.version_0_92
		ElseIf ver = "2.00" Or ver = "2.0" Then
			myVersion = RSSVersion.version_2_00
		End If


		Return myVersion


	End Function
	Private Function PopulateMembers(ByVal NumberOfItems As Integer) As Boolean
		Try

			' The header is reset first so that values from an earlier load do not survive when
			' the new channel lacks an element.
			myRSSHeader.Copyright = ""
			myRSSHeader.Link = Nothing
			myRSSHeader.Description = ""
			myRSSHeader.Language = ""
			myRSSHeader.Title = ""
			myRSSHeader.WebMaster = ""
			myRSSHeader.ManagingEditor = ""
			myRSSHeader.LastBuildDate = New DateTime()


			' make DocumentRoot point to the channel node
			DocumentRoot = FetchNode(Document.ChildNodes, "rss")
			' If rss or channel is missing, FetchNode returns Nothing and the next ChildNodes
			' access throws, which the Catch turns into False.
			DocumentRoot = FetchNode(DocumentRoot.ChildNodes, "channel")

			myRSSVersion = getRSSVersion()

			'Save the header infor
			Dim tempNode As XmlNode


			' Each header lookup takes the last direct child of channel with that exact,
			' case-sensitive name, because FetchNode scans from the end.
			tempNode = FetchNode(DocumentRoot.ChildNodes, "title")
			If Not IsNothing(tempNode) Then
				myRSSHeader.Title = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "link")
			If Not IsNothing(tempNode) Then
				' New Uri needs an absolute URI; a relative or malformed link throws and makes the
				' whole load return False.
				myRSSHeader.Link = New Uri(tempNode.InnerText)
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "description")
			If Not IsNothing(tempNode) Then
				myRSSHeader.Description = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "language")
			If Not IsNothing(tempNode) Then
				myRSSHeader.Language = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "copyright")
			If Not IsNothing(tempNode) Then
				myRSSHeader.Copyright = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "managingEditor")
			If Not IsNothing(tempNode) Then
				myRSSHeader.ManagingEditor = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "webMaster")
			If Not IsNothing(tempNode) Then
				myRSSHeader.WebMaster = tempNode.InnerText
			End If

			tempNode = FetchNode(DocumentRoot.ChildNodes, "lastBuildDate")
			If Not IsNothing(tempNode) Then
				myRSSHeader.LastBuildDate = FormatDateTime(tempNode.InnerText)
			End If

			' The list is cleared before refilling so repeated loads on one instance do not
			' accumulate items.
			myRSSItems.Clear()

			Dim i As Integer
			Dim itemNode As XmlNode

			For i = 0 To DocumentRoot.ChildNodes.Count - 1
				' Only direct children of channel named item count. With NumberOfItems = 3 the
				' test passes while Count is 0, 1 or 2, so three items are taken and later ones
				' are skipped; -1 lifts the cap.
				If (myRSSItems.Count < NumberOfItems Or NumberOfItems = -1) AndAlso DocumentRoot.ChildNodes(i).Name = "item" Then
					itemNode = DocumentRoot.ChildNodes(i)

					Dim rssItem As New RSSItem

					rssItem.PubDate = New DateTime()
					tempNode = FetchNode(itemNode.ChildNodes, "description")
					If Not IsNothing(tempNode) Then
						rssItem.Description = tempNode.InnerText
					End If

					tempNode = FetchNode(itemNode.ChildNodes, "title")
					If Not IsNothing(tempNode) Then
						rssItem.Title = tempNode.InnerText
					End If

					tempNode = FetchNode(itemNode.ChildNodes, "link")
					If Not IsNothing(tempNode) Then
						' As with the header link, a non-absolute item link throws and fails the
						' load.
						rssItem.Link = New Uri(tempNode.InnerText)
					End If

					tempNode = FetchNode(itemNode.ChildNodes, "pubDate")
					If Not IsNothing(tempNode) Then
						rssItem.PubDate = FormatDateTime(tempNode.InnerText)
					End If


					Select Case myRSSVersion
						Case RSSVersion.version_0_91

						Case RSSVersion.version_0_92

						Case RSSVersion.version_2_00


					End Select

					myRSSItems.Add(rssItem)

				End If

			Next
			'Populate the DataView
			Return CreateDataView()
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Function CreateDataView() As Boolean
		Try
			Dim dt As DataTable = New DataTable
			dt.Columns.Add(New DataColumn(FLD_Title, GetType(System.String)))
			dt.Columns.Add(New DataColumn(FLD_Description, GetType(System.String)))
			dt.Columns.Add(New DataColumn(FLD_URL, GetType(System.String)))
			dt.Columns.Add(New DataColumn(FLD_Date, GetType(System.String)))

			Dim i As Integer
			Dim URL As String
			For i = 0 To myRSSItems.Count - 1
				If myRSSItems(i).Link Is Nothing Then
					URL = ""
				Else
					URL = myRSSItems(i).Link.AbsoluteUri
				End If
				' PubDate is stored as text through DateTime.ToString, so the column follows the
				' current culture's format and shows the MinValue date for items without a usable
				' pubDate.
				dt.Rows.Add(CreateRow(myRSSItems(i).Title, myRSSItems(i).Description, URL, _
									   myRSSItems(i).PubDate.ToString, dt))
			Next
			myRSSItemsDV = New DataView(dt)
			Return True
		Catch ex As Exception
			' On failure ItemsDV is cleared rather than left pointing at an earlier feed's view.
			myRSSItemsDV = Nothing
			Return False
		End Try

	End Function

	Private Function CreateRow(ByVal Title As String, ByVal Description As String, ByVal URL As String, ByVal PubDate As String, ByVal dt As DataTable) As DataRow
		Dim dr As DataRow = dt.NewRow()

		' Positions 0 to 3 match the Title, Description, URL and Date order of the Columns.Add
		' calls.
		dr.Item(0) = Title
		dr.Item(1) = Description
		dr.Item(2) = URL
		dr.Item(3) = PubDate

		Return dr
	End Function
	''' <summary>
	''' Example: "Tue, 10 Jun 2003 04:00:00 GMT" loses "Tue,", and "10 Jun 2003 04:00:00 GMT" is
	''' parsed into local time. Any other three-letter zone is taken out and the time read as local.
	''' Numeric offsets such as "+0000" are not three characters long and are left in. Any failure
	''' returns DateTime.MinValue.
	''' </summary>
	Private Function FormatDateTime(ByVal strDate As String) As DateTime
		Try
			' take out everything up to and including the first comma (the day name)
			Dim iLoc As Integer = strDate.IndexOf(",")
			If iLoc >= 0 Then
				strDate = strDate.Substring(iLoc + 1)
				strDate = strDate.Trim()
			End If
			' take out the time zone at end (if any)
			iLoc = strDate.LastIndexOf(" ")
			' When the text has no space, LastIndexOf gives -1, Substring(-1) throws and the Catch
			' returns MinValue.
			Dim strEnd As String = strDate.Substring(iLoc)
			strEnd = strEnd.Trim()
			' GMT is kept because DateTime.Parse recognises it and converts the time from UTC to
			' local.
			If strEnd.Length = 3 And strEnd <> "GMT" Then
				strDate = strDate.Replace(strEnd, "")
				strDate = strDate.Trim()
			End If
			Return DateTime.Parse(strDate)
		Catch ex As Exception

			Return New DateTime()
		End Try

	End Function

End Class
