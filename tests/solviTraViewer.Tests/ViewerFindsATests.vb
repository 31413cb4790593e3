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

    <Fact>
    Public Sub MissingTicketIsLoggedWithItsCause()
        Set_Command_Line(Path.Combine(mFolder, "gone.envt"), "Lang=tr")
        v = New ViewerHarness
        v.Form.Show()
        Pump(Function() v.Messages.Any)
        Assert.EndsWith(ViewerHarness.Resource("solviTra_SafeVision_Ticket_dos"), v.Messages.Single)
        ' the log keeps the cause under the generic message
        Assert.Matches("Get_URL_to_Download_File: .*gone\.envt", CType(v.Get("txtLog"), Control).Text)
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
