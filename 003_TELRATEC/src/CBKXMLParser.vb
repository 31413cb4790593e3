' Wraps one XmlDocument that can be filled from a string, a file or an HTTP(S) URL, and then
' written to a file or stream. The load methods catch every exception and report only True or
' False, so callers must check the result before using Document. Document and DocumentRoot are
' protected so derived classes can walk the loaded tree, and nothing in this class sets
' DocumentRoot. FetchNode and FetchAttribute search by exact name, while FetchNodes uses XPath.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class CBKXMLParser
	Protected Document As XmlDocument
	Protected DocumentRoot As XmlNode

	Public Sub New()
		Document = New XmlDocument()
	End Sub

	Public ReadOnly Property ChildNodes() As XmlNodeList
		Get
			Return Document.ChildNodes
		End Get
	End Property

	Public Function LoadFromText(ByVal xml As String) As Boolean
		Try
			Document.LoadXml(xml)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function LoadFromFile(ByVal filename As String) As Boolean
		Try
			Document.Load(filename)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function LoadFromUrl(ByVal pUrl As String) As Boolean
		Return LoadFromUrl(pUrl, "utf-8")
	End Function

	Private Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
		Return policyErrors = SslPolicyErrors.None
	End Function

	Public Function LoadFromUrl(ByVal pUrl As String, ByVal pEncoding As String) As Boolean
		Dim MyWebResponse As WebResponse = Nothing
		Try
			Dim strXml As String = ""
			Dim streamResponse As Stream
			Dim MyWebRequest As WebRequest
			Dim streamread As StreamReader

			MyWebRequest = WebRequest.Create(pUrl)
			' Timeout is in milliseconds, so this allows 15 seconds.
			MyWebRequest.Timeout = 15000

			' The callback is set on the process-wide ServicePointManager, so it governs
			' certificate checks for every later HTTPS request in the application; it accepts a
			' certificate only when there are no SSL policy errors.
			ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate

			MyWebResponse = MyWebRequest.GetResponse()
			streamResponse = MyWebResponse.GetResponseStream()

			' A charset named in the response headers overrides pEncoding; an unknown encoding
			' name makes GetEncoding throw and the load return False.
			pEncoding = GetEncodingFromResponse(MyWebResponse, pEncoding)
			streamread = New StreamReader(streamResponse, Text.Encoding.GetEncoding(pEncoding))

			strXml = streamread.ReadToEnd()
			MyWebResponse.Close()
			streamread.Close()

			Document.LoadXml(strXml)

			Return True

		Catch ex As Exception
			' The response can still be open when reading or parsing fails, so it is closed here.
			If Not IsNothing(MyWebResponse) Then MyWebResponse.Close()
			Return False
		End Try
	End Function

	Private Function GetEncodingFromResponse(ByVal MyResponse As WebResponse, ByVal pEncoding As String) As String
		Dim charsetPrefix As String = "charset="
		Dim n As Integer

		' Scans header values in order and takes the first that contains charset=, ignoring case;
		' for "text/xml; charset=ISO-8859-1" it returns "ISO-8859-1", and any text after the name
		' in that header is kept.
		For n = 0 To MyResponse.Headers.Count - 1
			Dim item As String = MyResponse.Headers(n)
			If item.ToLower().IndexOf(charsetPrefix) >= 0 Then
				item = item.Substring(item.ToLower().IndexOf(charsetPrefix) + charsetPrefix.Length)
				Return item
			End If
		Next
		Return pEncoding

	End Function

	Public Sub SaveToFile(ByVal filename As String)
		Document.Save(filename)
	End Sub

	Public Sub SaveToFile(ByVal pOutStream As IO.Stream)
		Document.Save(pOutStream)
	End Sub

	Public Function FetchNode(ByVal list As XmlNodeList, ByVal nodeName As String) As XmlNode
		Dim i As Integer
		Dim node As XmlNode

		' Scans backwards over direct children only, so with duplicate names the last one is
		' returned; no match gives Nothing.
		For i = list.Count - 1 To 0 Step -1
			node = list.Item(i)
			If node.Name = nodeName Then
				Return node
			End If
		Next

		Return Nothing

	End Function

	Public Function FetchNodes(ByVal xpathQuery As String) As XmlNodeList

		Return Document.SelectNodes(xpathQuery)


	End Function
	Public Function FetchNodes(ByVal parentnode As XmlNode, ByVal xpathQuery As String) As XmlNodeList

		Return parentnode.SelectNodes(xpathQuery)


	End Function

	Public Function FetchAttribute(ByVal node As XmlNode, ByVal attributeName As String) As XmlAttribute
		Dim i As Integer

		' Nodes such as text nodes have no attribute collection, and for them this returns Nothing
		' instead of throwing.
		If node.Attributes Is Nothing Then
			Return Nothing
		End If

		For i = 0 To node.Attributes.Count - 1
			If node.Attributes(i).Name = attributeName Then
				Return node.Attributes(i)
			End If
		Next
		Return Nothing
	End Function

	Public Sub SetNode(ByVal node As XmlNode, ByVal nodeName As String)


	End Sub

End Class
