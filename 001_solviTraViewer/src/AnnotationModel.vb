''' <summary>
''' One annotation element of the server's annotation XML: AnnotationParamaters fills it,
''' DrawRedactions and DrawAnnotations draw it, and the reverse calculation fills its position
''' for posting. Positions are percentages of the page.
''' </summary>
Public Class AnnotationModel

    ''' <summary>
    ''' The type attribute's values, parsed case-sensitively by name.
    ''' </summary>
    Public Enum enumType
        none
        circle
        highlight
        marker
        redaction
        note
        stamp
    End Enum

    Public Class clsPosition
        Public x As Double
        Public y As Double
        Public w As Double
        Public h As Double
    End Class

    Public Class clsVisuality
        Public color As String
        Public border_color As String
        Public text_color As String
        Public transparency_percent As String
    End Class

    Public id As String
    Public typeString As String
    Public typeEnum As enumType
    Public userid As String
    Public usernamesurname As String
    Public pagenumber As Integer
    Public isRedaction As Boolean
    Public content As String
    Public position As clsPosition
    Public visuality As clsVisuality

    Public Sub New()
        position = New clsPosition
        visuality = New clsVisuality
    End Sub

End Class
