Imports System.Windows.Forms

' More of the main window's jobs: zooming out to the least zoom and the version check.
Partial Public Class ViewerJobsTests

    <Fact>
    Public Sub ZoomOutStopsAtTheLeastZoom()
        Open()
        For i As Integer = 1 To 5
            Click("btnZoomOut")
        Next
        Assert.Equal(10, View.Zoom)
    End Sub

    <Fact>
    Public Sub VersionsCompareSegmentBySegmentWithoutTheBuildNumber()
        v = New ViewerHarness With {.Answer = DialogResult.No}
        Assert.True(v.Call("Get_Numeric_Version_Info", "2.1.0") < v.Call("Get_Numeric_Version_Info", "2.10.0"))
        Assert.True(v.Call("Get_Numeric_Version_Info", "2.10.0") < v.Call("Get_Numeric_Version_Info", "2.100.0"))
        ' a newer version with its build number, as the server writes it, is offered
        Assert.True(v.Call("Validate_Version", "999.0.0.14470|999.0.0.14470|2012.11.15|setup^|||", False))
        Assert.Single(v.Messages)
    End Sub

End Class
