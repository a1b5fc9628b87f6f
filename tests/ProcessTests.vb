Imports System.IO
Imports System.Xml

''' <summary>
''' Drives the processing run: RibbonButton3 lists unprocessed applications and RibbonButton4
''' processes the ticked ones. Processing writes proposal XML and CAB files under the storage
''' folder, sends a mail and marks archive rows processed. Version 1.3, the Workspace default,
''' writes FullplanningProposal.XML and Planning.XML, while version 1.2 writes one submission XML
''' named after the UID. A failure must leave the pages unprocessed and a line in the error log;
''' under 1.2, a CAB failure must not stop the next application.
''' </summary>
Public Class ProcessTests
    ''' <summary>
    ''' Serials range from 100000 to 999998. The mail log is shared between runs, so a random serial
    ''' keeps this run's subject apart.
    ''' </summary>
    Private Shared Function Serial() As String
        Return CStr(New Random().Next(100000, 999999))
    End Function

    <Fact>
    Public Sub Processes_a_ticked_application_end_to_end()
        Dim ws As New Workspace
        Dim number As String = Serial()
        ws.Householder(number, "Smith")
        ' A day-first machine: the dates it stores must still be today's.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' CurrentCulture belongs to the thread and outlives the test, so the Finally puts the
        ' previous culture back even if processing throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Using form As GUI.mainform = Workspace.Start()
                form.RibbonButton3.PerformClick()
                form.RibbonButton4.PerformClick()
                ' Only the header row is left, because the processed application drops out of the
                ' list.
                Assert.Equal(1, form.DataGrid1.Rows.Count)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Counts pages of this serial whose three dates are not all today in SQLite's
        ' year-month-day form; none should be.
        Assert.Equal(0L, Workspace.Execute(ws.Archive, "SELECT count(*) FROM archive WHERE SerialNumber = @p0 AND NOT (date(SAS_ToProcess) = @p1 AND date(ProcessedWhen) = @p1 AND date(Created) = @p1)", number, Date.Today.ToString("yyyy-MM-dd")))
        Dim output As String = Path.Combine(ws.Folder("storage"), "GeneratedOutput", number)
        Dim proposal As New XmlDocument
        proposal.Load(Path.Combine(output, "FullplanningProposal.XML"))
        Assert.Equal("Smith", proposal.SelectSingleNode("/Proposal/Contacts/Applicant/PersonSurname").InnerText)
        Assert.Equal(number, proposal.SelectSingleNode("/Proposal/RefNum").InnerText)
        ' For a six-digit serial such as 123456, this expects DC-00123456.
        Assert.Equal("DC-00" & number, proposal.SelectSingleNode("/Proposal/FormattedRefNum").InnerText)
        ' The first CABFilename is skipped; the rest must name the form page's CAB and the
        ' drawing's CAB, in that order.
        Assert.Equal({number & "p1.CAB", number & "d1.CAB"}, proposal.SelectNodes("//FileAttachment/CABFilename").Cast(Of XmlNode).Skip(1).Select(Function(n) n.InnerText))
        Dim wrapper As New XmlDocument
        wrapper.Load(Path.Combine(output, "Planning.XML"))
        Assert.Equal("FullplanningProposal.XML", wrapper.SelectSingleNode("//Householder/FileAttachment/FileName").InnerText)
        Dim drawing As XmlNode = wrapper.SelectSingleNode("/*/FileAttachments/FileAttachment")
        ' Each field of the drawing attachment comes from the d1 page's columns as Householder
        ' wrote them.
        Assert.Equal({number & "d1.tif", "Site plan", "D-12", "b", "2"}, {"FileName", "Description", "DrawingNumber", "RevisionNumber", "SheetNumber"}.Select(Function(n) drawing(n).InnerText))
        Assert.True(File.Exists(Path.Combine(output, "FullplanningProposal.CAB")))
        Assert.True(File.Exists(Path.Combine(ws.Folder("images"), number & "p1.CAB")))
        Assert.Equal(0L, Workspace.Execute(ws.Archive, "SELECT count(*) FROM archive WHERE SerialNumber = @p0 AND (Processed <> -1 OR SAS_Status <> 1)", number))
        Dim mail As String = File.ReadAllText(Workspace.MailLog)
        ' The subject holds the UID in braces, and the substring runs from this message to the end
        ' of the shared log.
        Dim message As String = mail.Substring(mail.IndexOf("Subject: {123-999-" & number & "}"))
        Assert.Contains("filename=""" & number & "d1.CAB""", message)
        Assert.Contains("filename=""Planning.XML""", message)
        ' An empty string also covers an Error.Log that was never created.
        Assert.Equal("", ws.ErrorLog)
        ' Every archive connection is closed again: the last one to close removes the WAL file.
        Assert.False(File.Exists(ws.Archive & "-wal"))
    End Sub

    <Fact>
    Public Sub A_submission_that_fails_leaves_the_application_unprocessed()
        ' There are two ways to fail: a mail server address where nothing listens, and a page
        ' whose template makes it page 2 of a form that has no page 1 in the archive.
        Dim cases As New Dictionary(Of String, Action(Of Workspace)) From {
            {"401", Sub(ws)
                        ws.Householder("401", "Smith")
                        ' Nothing listens on this loopback address.
                        Workspace.Configure("Capture.smtpserver", "127.0.0.2")
                    End Sub},
            {"402", Sub(ws)
                        ' Page 2 of the householder form, scanned without its page 1.
                        Workspace.Execute(ws.Metadata, "INSERT INTO AppFormPages VALUES (8, 2, '1001', '2')")
                        ' templateid 1001 ties the page to the AppFormPages row just added.
                        ws.Page("402", "402p2.tif", "templateid", "1001")
                    End Sub}}
        For Each failing As KeyValuePair(Of String, Action(Of Workspace)) In cases
            Dim ws As New Workspace
            failing.Value.Invoke(ws)
            Try
                Using form As GUI.mainform = Workspace.Start()
                    form.RibbonButton3.PerformClick()
                    form.RibbonButton4.PerformClick()
                End Using
            Finally
                ' The Workspace constructor never sets Capture.smtpserver, so without this reset
                ' the unreachable address would stay in the config for later tests.
                Workspace.Configure("Capture.smtpserver", "127.0.0.1")
            End Try
            ' The scanned pages only: the mail case has already recorded its proposal as processed.
            Assert.Equal(0L, Workspace.Execute(ws.Archive, "SELECT count(*) FROM archive WHERE imagereference LIKE @p0 AND Processed = -1", failing.Key & "p%"))
            ' The UID in the message is the serial after the fixed 123-999- prefix.
            Assert.Contains("Failed to Process application for UID = 123-999-" & failing.Key, ws.ErrorLog)
        Next
    End Sub

    <Fact>
    Public Sub The_database_chosen_after_a_run_is_the_one_processed_next()
        Dim ws As New Workspace
        ws.Householder("411", "Smith")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()
            ' Creating another Workspace also rewrites the shared config to its own folders and
            ' archive. The file dialog's name is set before the chooser runs.
            Dim other As New Workspace
            other.Householder("412", "Brown")
            form.OpenFileDialog1.FileName = other.Archive
            form.BtnChooseDB.PerformClick()
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()
            ' Every row of the second archive, 412's form page and its drawing, must be processed.
            Assert.Equal(0L, Workspace.Execute(other.Archive, "SELECT count(*) FROM archive WHERE Processed <> -1"))
        End Using
    End Sub

    <Fact>
    Public Sub An_unticked_application_is_left_alone()
        Dim ws As New Workspace
        Dim first As String = Serial()
        ' The test unticks grid row 2 and expects second to be the one left, so the list must put
        ' first above it.
        Dim second As String = CStr(CInt(first) + 1)
        ws.Householder(first, "Smith")
        ws.Householder(second, "Brown")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            form.DataGrid1.SetCellCheck(2, 1, C1.Win.C1FlexGrid.CheckEnum.Unchecked)
            form.RibbonButton4.PerformClick()
            Assert.Equal(2, form.DataGrid1.Rows.Count)
            Assert.Equal(second, form.DataGrid1(1, 2))
            ' Status rows start at 1, below the header. Two records match first's two pages, and
            ' one ignored matches the unticked application.
            Assert.Contains(Enumerable.Range(1, form.flxstatus.Rows.Count - 1), Function(r) CStr(form.flxstatus(r, 2)) = "successfully processed 2 records. 1 ignored.")
        End Using
        Assert.Equal(0L, Workspace.Execute(ws.Archive, "SELECT count(*) FROM archive WHERE SerialNumber = @p0 AND Processed = -1", second))
        ' The unticked application gets no output folder.
        Assert.False(Directory.Exists(Path.Combine(ws.Folder("storage"), "GeneratedOutput", second)))
    End Sub

    <Fact>
    Public Sub Version_1_2_writes_a_full_plans_submission_with_a_document_per_page()
        Dim ws As New Workspace("1.2")
        ws.Page("601", "601p1.tif", "is_fullplans", -1, "APP_SURNAME", "Smith", "age_add1", "1 Agent Row",
                "loc_add1", "9 Site Rd", "proposeduse", "Dwelling", "drawingnumber", "A1", "revisionnumber", "c", "sheetnumber", "1", "description", "Form")
        ' Page 2 carries only drawing fields, yet the submission still lists it as a Document
        ' after page 1.
        ws.Page("601", "601p2.tif", "drawingnumber", "A2", "revisionnumber", "d", "sheetnumber", "2", "description", "Plans")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            Assert.Equal("Full Plans Submission", form.DataGrid1(1, 3))
            form.RibbonButton4.PerformClick()
        End Using
        Dim submission As New XmlDocument
        submission.Load(Path.Combine(ws.Folder("storage"), "generatedoutput", "601", "{123-999-601}.xml"))
        Assert.Equal("Smith", submission.SelectSingleNode("//Details/APP_SURNAME").InnerText)
        Assert.Equal("1 Agent Row", submission.SelectSingleNode("//Details/age_add1").InnerText)
        ' The proposeduse column appears under Details as use.
        Assert.Equal("Dwelling", submission.SelectSingleNode("//Details/use").InnerText)
        Dim documents As XmlNodeList = submission.SelectNodes("//Document")
        Assert.Equal({"601p1.tif|A1|c|1|Form", "601p2.tif|A2|d|2|Plans"},
                     documents.Cast(Of XmlNode).Select(Function(d) String.Join("|", {"FileName", "DrawingNumber", "RevisionNumber", "SheetNumber", "Description"}.Select(Function(n) d(n).InnerText))))
        Assert.True(File.Exists(Path.Combine(ws.Folder("images"), "601p2.CAB")))
        Assert.Equal(0L, Workspace.Execute(ws.Archive, "SELECT count(*) FROM archive WHERE Processed <> -1"))
        ' With no failure, no dialog opens during the run.
        Assert.Empty(Workspace.Shown)
    End Sub

    <Fact>
    Public Sub Version_1_2_goes_on_to_the_next_application_after_a_CAB_failure()
        Dim ws As New Workspace("1.2")
        ws.Page("621", "621p1.tif", "is_fullplans", -1)
        ' Removing 621's image leaves nothing to pack, so its CAB step fails.
        File.Delete(Path.Combine(ws.Folder("images"), "621p1.tif"))
        ws.Page("622", "622p1.tif", "is_fullplans", -1)
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()
        End Using
        ' The CAB error's message box alone: no processing error follows it.
        Assert.Single(Workspace.Shown)
        ' group_concat over the processed rows yields only 622: 621 stays unprocessed while the
        ' next application is still handled.
        Assert.Equal("622", Workspace.Execute(ws.Archive, "SELECT group_concat(SerialNumber) FROM archive WHERE Processed = -1"))
    End Sub

    <Fact>
    Public Sub Version_1_2_reports_a_page_of_no_supported_type()
        Dim ws As New Workspace("1.2")
        ' The page carries only a template id, with none of the is_ columns set.
        ws.Page("611", "611p1.tif", "templateid", "20001")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
            form.RibbonButton4.PerformClick()
        End Using
        Assert.Contains("Application type not currently supported", ws.ErrorLog)
    End Sub
End Class
