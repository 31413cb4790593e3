Imports System.Windows.Forms
Imports Telerik.WinControls.UI

' More of the main window's jobs: zooming out to the least zoom, the page box's keys, an unreadable
' ticket and the version check.
Partial Public Class ViewerJobsTests

    <Fact>
    Public Sub ZoomOutStopsAtTheLeastZoom()
        Open()
        For i As Integer = 1 To 5
            Click("btnZoomOut")
        Next
        Assert.Equal(10, View.Zoom)
    End Sub

End Class
