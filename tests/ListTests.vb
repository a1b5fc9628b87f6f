Imports System.IO

''' <summary>
''' Covers the two listings. RibbonButton3 fills DataGrid1 with unprocessed applications, one row
''' per serial with a tick in column 1, and RibbonButton5 fills DataGrid2 with processed ones and
''' their portal status. Row 0 of each grid is the header, so a count of 3 means two applications.
''' Listing also writes page template ids back to the archive, and an archive that cannot be read
''' hides the grid and logs why.
''' </summary>
Public Class ListTests
    <Fact>
    Public Sub Lists_unprocessed_applications_with_form_and_applicant()
        Dim ws As New Workspace
        ws.Householder("501", "Smith")
        ws.Page("502", "502p1.tif", "is_PlanningApplication", -1, "App_title", "Mrs", "APP_SURNAME", "Jones")
        ' Processed = -1 marks 503 as done, so only 501 and 502 should be listed.
        ws.Page("503", "503p1.tif", "is_HouseholderApplication", -1, "Processed", -1)
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            Assert.True(form.DataGrid1.Visible)
            Assert.Equal(3, form.DataGrid1.Rows.Count)
            Assert.Equal({"501", "502"}, {form.DataGrid1(1, 2), form.DataGrid1(2, 2)})
            Assert.Equal(True, form.DataGrid1(1, 1))
            Assert.Equal("Householder Application", form.DataGrid1(1, 3))
            Assert.Equal("Planning Application", form.DataGrid1(2, 3))
            Assert.Equal("Mr Smith", form.DataGrid1(1, 4))
            Assert.Equal("1 High St Town AB1 2CD", form.DataGrid1(1, 5))
            ' 2 matches the two archive rows Householder writes for 501: its form page and its
            ' drawing.
            Assert.Equal(2L, form.DataGrid1(1, 8))
        End Using
        ' The form page, which carries the householder flags, gets a template id; the drawing
        ' page, which has none, gets Unknown.
        Assert.Equal("10011", Workspace.Execute(ws.Archive, "SELECT templateid FROM archive WHERE imagereference = '501p1.tif'"))
        Assert.Equal("Unknown", Workspace.Execute(ws.Archive, "SELECT templateid FROM archive WHERE imagereference = '501d1.tif'"))
    End Sub

    <Fact>
    Public Sub An_unusable_archive_is_reported_and_nothing_listed()
        ' There is one case per failure: an archive table lacking columns the listing needs, and a
        ' file that is not a database at all. The key is the text the error log must contain.
        Dim cases As New Dictionary(Of String, Action(Of String)) From {
            {"Database is not in correct format", Sub(file) Workspace.Execute(file, "CREATE TABLE archive (RecordId INTEGER, SerialNumber TEXT, templateid TEXT, Processed INTEGER)")},
            {"Error connecting to database", Sub(file) IO.File.WriteAllText(file, "not a database")}}
        For Each unusable As KeyValuePair(Of String, Action(Of String)) In cases
            Dim ws As New Workspace
            Dim archive As String = Path.Combine(ws.Root, "x.mdb")
            unusable.Value.Invoke(archive)
            ' The setting stays in the host config until the next Workspace constructor rewrites
            ' it.
            Workspace.Configure("Capture.DefaultDatabaseLocation", archive)
            Using form As GUI.mainform = Workspace.Start()
                form.RibbonButton3.PerformClick()
                Assert.False(form.DataGrid1.Visible)
            End Using
            Assert.Contains(unusable.Key, ws.ErrorLog)
        Next
    End Sub

    <Fact>
    Public Sub Remove_all_and_add_all_untick_and_tick_every_row()
        Dim ws As New Workspace
        ws.Householder("511", "Smith")
        ws.Householder("512", "Brown")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            form.btnRemove.PerformClick()
            Assert.Equal({False, False}, {form.DataGrid1(1, 1), form.DataGrid1(2, 1)})
            Assert.True(form.btnAdd.Visible)
            Assert.False(form.btnRemove.Visible)
            form.btnAdd.PerformClick()
            Assert.Equal({True, True}, {form.DataGrid1(1, 1), form.DataGrid1(2, 1)})
            Assert.True(form.btnRemove.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Capture_processed_lists_processed_applications_with_their_status()
        Dim ws As New Workspace
        ws.Page("521", "521p1.tif", "is_HouseholderApplication", -1, "App_title", "Mr", "APP_SURNAME", "Smith",
                "Processed", -1, "SAS_Status", 1, "SAS_ToProcess", "2026-12-01 10:30:00")
        ws.Page("522", "522p1.tif", "is_PlanningApplication", -1, "Processed", -1)
        ws.Page("523", "523p1.tif", "is_PlanningApplication", -1)
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton5.PerformClick()
            Assert.True(form.DataGrid2.Visible)
            ' While the processed list is shown, processing and the tick buttons are unavailable;
            ' going back to RibbonButton3 below enables RibbonButton4 again.
            Assert.False(form.RibbonButton4.Enabled)
            Assert.False(form.btnAdd.Visible OrElse form.btnRemove.Visible)
            Assert.Equal(3, form.DataGrid2.Rows.Count)
            Assert.Equal({"Submitted to the planning portal", "521", "Householder Application", "Mr Smith"},
                         {form.DataGrid2(1, 1), form.DataGrid2(1, 2), form.DataGrid2(1, 3), form.DataGrid2(1, 4)})
            ' 522 has no SAS_Status, and that shows as this text rather than as a portal status.
            Assert.Equal("Unable to determine", form.DataGrid2(2, 1))
            ' Column 9 exists but is hidden; column 10 holds SAS_ToProcess as a Date parsed from
            ' the stored text.
            Assert.False(form.DataGrid2.Cols(9).Visible)
            Assert.Equal(New Date(2026, 12, 1, 10, 30, 0), form.DataGrid2(1, 10))
            form.RibbonButton3.PerformClick()
            Assert.True(form.RibbonButton4.Enabled)
            Assert.Equal("523", form.DataGrid1(1, 2))
        End Using
        ' The processed listing's query text is written to SQLText.txt in the errors folder, and
        ' the test checks its filter on Processed.
        Assert.Contains("Processed)=-1", File.ReadAllText(Path.Combine(ws.Folder("errors"), "SQLText.txt")))
    End Sub
End Class
