''' <summary>
''' The values Get_Parameters reads from the "value" query parameter of the annotation posting
''' URL; ReplaceParametersXML posts UserID as created_by_id.
''' </summary>
Public Class clsAnnotationViewerParams

    Public SessionID As String
    Public UserID As Integer
    Public DocID As Integer
    Public DocTrID As Integer
    Public PN As Integer

    Public Sub New(pSessionID As String, pUserID As Integer, pDocID As Integer, pDocTrID As Integer, pPN As Integer)
        SessionID = pSessionID
        UserID = pUserID
        DocID = pDocID
        DocTrID = pDocTrID
        PN = pPN
    End Sub

End Class
