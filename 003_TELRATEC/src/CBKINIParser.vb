Imports System.Text
Imports System.IO

''' <summary>
''' Keeps every kept line under its original line index so that Save writes lines back in file
''' order. Properties absent from the file are appended at the end on Save.
''' </summary>
Public Class CBKINIParser
	Private filename As String
	Private fileSize As Integer
	Private location As String
	Private propertyCollection As Dictionary(Of String, String)
	Private lineCollection As Dictionary(Of String, String)
	Private newPropertiesCollection As Dictionary(Of String, String)
	Public Function Open(ByVal file As String) As Boolean

		Dim iNameValSep As Integer
		Dim sProperty, sValue As String

		'Instantiate the collections
		propertyCollection = New Dictionary(Of String, String)
		newPropertiesCollection = New Dictionary(Of String, String)
		lineCollection = New Dictionary(Of String, String)

		'Set the working file property of the object
		filename = file

		'Initiate index variable
		Dim iLines As Integer


		'Load the file into a string
		Dim sFileContents As String = ReadFile(file)

		'Assign the filesize property
		fileSize = sFileContents.Length

		'Split the file into lines
		Dim linesArr As String() = sFileContents.Split(Chr(10))

		Dim s As String

		'Assign the line number keys to the line collection dictionary
		iLines = 0
		' Entries are added in file order, and Save rebuilds the file by walking these keys.
		For Each s In linesArr
			' Replace any Returns (Chr(13)) and New Lines (Chr(10)) in the line of data
			s = s.Replace(vbLf, "")
			s = s.Replace(vbCr, "")

			' Lines of zero or one character are not stored, so Save does not write them back.
			If s.Length > 1 Then
				lineCollection.Add(iLines.ToString(), s)
			End If
			iLines += 1
		Next


		For Each s In linesArr
			If s.IndexOf("#") <> 0 And s.Length > 1 Then
				'Return the position of the first equals sign
				' - Any further = are a part of the VALUE
				iNameValSep = s.IndexOf("=")

				' A repeated property name makes Add throw. Open has no handler, so the exception
				' reaches the caller.
				If iNameValSep <> -1 Then

					' Get the Name
					sProperty = s.Substring(0, iNameValSep)

					' Get the value from the INI
					sValue = s.Substring(iNameValSep + 1)

					' Add the name sand values to the property collection dictionary
					propertyCollection.Add(sProperty.Trim(), sValue.Trim())


				End If
			End If
		Next

		Return True

	End Function

	''' <summary>
	''' An unknown key throws KeyNotFoundException rather than returning Nothing.
	''' </summary>
	Public Function GetProperty(ByVal key As String) As String

		Return propertyCollection(key)

	End Function

	Private Function WriteFile(ByVal fileName As String, _
 ByVal FileContents As String) As Boolean
		Dim iStream As System.IO.StreamWriter = File.CreateText(fileName)
		Try
			iStream.Write(FileContents)
			iStream.Close()
			Return True
		Catch e As Exception
			iStream.Close()
			Return False
		End Try
	End Function

	''' <summary>
	''' A key not already known is also recorded as new so Save appends it with the last value set.
	''' </summary>
	Public Function SetProperty(ByVal key As String, ByVal value As String) As Boolean

		If Not propertyCollection.ContainsKey(key) Or newPropertiesCollection.ContainsKey(key) Then
			newPropertiesCollection(key) = value
		End If
		propertyCollection(key) = value

		Return True

	End Function
	''' <summary>
	''' Property lines are rewritten with their current values. Lines with '#' at index 0 or 1, and
	''' any other short lines, are written back trimmed. New properties follow as "key=value".
	''' </summary>
	Public Function Save() As Boolean
		Dim lineKey As String
		Dim strFileContents As String = ""

		Dim iter As IDictionaryEnumerator

		For Each lineKey In lineCollection.Keys
			Dim lineString As String = lineCollection(lineKey)

			If lineString.Length > 1 And _
				lineString.IndexOf("#") <> 0 And _
				lineString.IndexOf("#") <> 1 And _
				lineString <> vbCrLf Then

				lineString = RefreshLine(lineString)
				strFileContents += lineString
				strFileContents += vbCrLf
			Else
				strFileContents += lineString.Trim() + vbCrLf
			End If
		Next

		' Iterate through the new properties and add these to the end of the file!
		iter = newPropertiesCollection.GetEnumerator()

		While iter.MoveNext()
			strFileContents += iter.Key.ToString()
			strFileContents += "="
			strFileContents += iter.Value.ToString()
			strFileContents += vbCrLf
		End While

		File.Delete(filename)
		Return WriteFile(filename, strFileContents)

	End Function
	''' <summary>
	''' Decoded as ASCII, so bytes above 127 do not keep their original characters. Convert.ToInt32
	''' throws for files longer than Int32.MaxValue.
	''' </summary>
	Private Function ReadFile(ByVal fileName As String) As String
		Dim enc As System.Text.ASCIIEncoding
		Dim iStream As System.IO.FileStream

		'Open the file for reading
		iStream = New System.IO.FileStream(fileName, System.IO.FileMode.Open, IO.FileAccess.Read)

		'Create a byte array large enough to hold the data
		Dim bytesToRead As Integer = Convert.ToInt32(iStream.Length)
		Dim bytes_array(bytesToRead - 1) As Byte


		'Declare two objects
		Dim bytes_read As Long
		Dim TheFileContents As String

		enc = New System.Text.ASCIIEncoding()
		bytes_array.Initialize()

		'Read data into the array
		bytes_read = iStream.Read(bytes_array, 0, bytesToRead)

		iStream.Close()

		'Convert the byte array into a string
		TheFileContents = enc.GetString(bytes_array)
		Return TheFileContents


	End Function
	Private Function RefreshLine(ByVal lineString As String) As String
		Dim iNameValSep As Integer
		Dim sProperty, sValue As String

		iNameValSep = lineString.IndexOf("=")

		' If the line is part of a property
		If iNameValSep <> -1 Then
			sProperty = lineString.Substring(0, iNameValSep)
			sProperty = sProperty.Trim
			' Get the value from the INI
			sValue = propertyCollection(sProperty)

			' Always written as "name = value", whatever spacing the original line had.
			Return sProperty + " = " + sValue.Trim()
		Else
			Return lineString
		End If


	End Function
	''' <summary>
	''' Resets all three collections, so a later Save writes only properties set after this call.
	''' </summary>
	Public Function Create(ByVal file As String) As Boolean

		'Instantiate the collections
		propertyCollection = New Dictionary(Of String, String)
		newPropertiesCollection = New Dictionary(Of String, String)
		lineCollection = New Dictionary(Of String, String)

		'Set the working file property of the object
		filename = file
		Return Utilities.WriteFile(filename, "")

	End Function

End Class
