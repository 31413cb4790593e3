' Part of the stand-in for the solviTra document server: writes the small multi-page sample PDF
' it serves when no PDF is given (pages of two sizes, text in the standard Helvetica font).
Public Module SamplePdf

    ''' <summary>
    ''' A PDF of pPageCount pages; every second page is landscape, each page carries its number.
    ''' </summary>
    Public Function Create(Optional pPageCount As Integer = 3) As Byte()
        Dim lObjects As New List(Of String)
        Dim lKids As New List(Of String)
        ' objects 1 catalog, 2 pages, 3 font, then page and content pairs
        For i As Integer = 1 To pPageCount
            Dim lPageObject As Integer = 2 + 2 * i
            Dim lWidth As Integer = If(i Mod 2 = 0, 842, 595)
            Dim lHeight As Integer = If(i Mod 2 = 0, 595, 842)
            Dim lText As String =
                "0.2 0.3 0.6 RG 4 w 36 36 " & (lWidth - 72) & " " & (lHeight - 72) & " re S" & vbLf &
                "BT /F1 40 Tf 72 " & (lHeight - 120) & " Td (Page " & i & " of " & pPageCount & ") Tj ET" & vbLf &
                "BT /F1 16 Tf 72 " & (lHeight - 170) & " Td (Sample document of the solviTra document server stand-in) Tj ET" & vbLf &
                "BT /F1 12 Tf 72 " & (lHeight - 200) & " Td (" & lWidth & " x " & lHeight & " points) Tj ET"
            lKids.Add(lPageObject & " 0 R")
            lObjects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & lWidth & " " & lHeight & "] " &
                         "/Resources << /Font << /F1 3 0 R >> >> /Contents " & (lPageObject + 1) & " 0 R >>")
            lObjects.Add("<< /Length " & lText.Length & " >>" & vbLf & "stream" & vbLf & lText & vbLf & "endstream")
        Next
        lObjects.InsertRange(0, {"<< /Type /Catalog /Pages 2 0 R >>",
                                 "<< /Type /Pages /Kids [" & String.Join(" ", lKids) & "] /Count " & pPageCount & " >>",
                                 "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"})

        Dim lPdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim lOffsets As New List(Of Integer)
        For i As Integer = 0 To lObjects.Count - 1
            lOffsets.Add(lPdf.Length)
            lPdf.Append((i + 1) & " 0 obj" & vbLf & lObjects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim lXref As Integer = lPdf.Length
        lPdf.Append("xref" & vbLf & "0 " & (lObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each lOffset As Integer In lOffsets
            lPdf.Append(lOffset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        lPdf.Append("trailer" & vbLf & "<< /Size " & (lObjects.Count + 1) & " /Root 1 0 R >>" & vbLf &
                    "startxref" & vbLf & lXref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(lPdf.ToString)
    End Function

End Module
