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

    <Fact>
    Public Sub PageBoxTakesBackspaceAndGoesToThePageOnEnter()
        Open()
        Dim lPageNo As RadTextBoxElement = v.Get("txtPageNo")
        Dim lBackspace As New KeyPressEventArgs(ChrW(8))
        v.Call("txtPageNo_KeyPress", lPageNo, lBackspace)
        Assert.False(lBackspace.Handled)
        lPageNo.Text = "2"
        v.Call("txtPageNo_KeyPress", lPageNo, New KeyPressEventArgs(ChrW(13)))
        Assert.Equal(1, View.PageNumber)
    End Sub

End Class
