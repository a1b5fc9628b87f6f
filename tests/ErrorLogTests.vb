Imports System.IO
Imports System.Xml

''' <summary>
''' Checks that failures reach the XML error log. It covers a database missing its expected columns,
''' the WriteError, WriteInfo and WriteWarning calls on a form, and the results of the mailer's
''' Send. With verbose set, the format error is also shown in a dialog. Workspace.Start's timer
''' closes that dialog and records its texts in Shown before the log is read.
''' </summary>
Public Class ErrorLogTests
    <Fact>
    Public Sub A_verbose_error_shows_the_dialog_then_logs_it()
        Dim ws As New Workspace(verbose:=True)
        ' The schema-built archive is replaced by a file whose archive table has only RecordId, so
        ' the listing finds the table but not its columns.
        File.Delete(ws.Archive)
        Workspace.Execute(ws.Archive, "CREATE TABLE archive (RecordId INTEGER)")
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton3.PerformClick()
        End Using
        ' Contains on a list compares whole entries, so the dialog's control texts, joined with
        ' bars, must be exactly these three.
        Assert.Contains("assessing Database structure|Database is not in correct format|Close", Workspace.Shown)
        Dim log As New XmlDocument
        log.LoadXml(ws.ErrorLog)
        Assert.Equal("Capture", log.DocumentElement.Name)
        Assert.Contains(log.SelectNodes("/Capture/Error/Message").Cast(Of XmlNode), Function(m) m.InnerText.StartsWith("Database is not in correct format"))
    End Sub

    Private Class LoggingForm
        Inherits GUI.RSForm
    End Class

    <Fact>
    Public Sub A_form_writes_error_info_and_warning_entries()
        Using form As New LoggingForm
            Dim file As String = Path.Combine(form.ErrorLogDirectory, form.ErrorLogFileName)
            Dim before As Integer = If(IO.File.Exists(file), IO.File.ReadAllText(file).Length, 0)
            form.WriteError("an error")
            form.WriteInfo("some info")
            form.WriteWarning("a warning")
            Dim log As New XmlDocument
            log.Load(file)
            ' This log is not made per test, so the last element of each kind is the one just
            ' written; its Date must be today's long date in the current culture.
            For Each entry As String() In {({"Error", "an error"}), ({"Info", "some info"}), ({"Warning", "a warning"})}
                Dim node As XmlNode = log.DocumentElement.SelectNodes(entry(0)).Cast(Of XmlNode).Last()
                Assert.Equal(entry(1), node("Message").InnerText)
                Assert.Equal(Date.Now.ToLongDateString(), node("Date").InnerText)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SMTPEMail_Send_mails_files_packed_into_CABs()
        Dim ws As New Workspace
        Dim packed As String = Path.Combine(ws.Root, "packed.txt")
        Dim plain As String = Path.Combine(ws.Root, "plain.txt")
        File.WriteAllText(packed, "packed")
        File.WriteAllText(plain, "plain")
        ' MailLog is one fixed file shared by every test, so a fresh subject lets the substring
        ' below start at this message.
        Dim subject As String = "send " & Guid.NewGuid().ToString("N")
        Dim mailer As New GUI.SMTPEMail(ws.Folder("errors"), "Capture", Configuration.ConfigurationManager.AppSettings("Capture.CABARCDirectory"))
        Assert.Equal(GUI.SMTPEMail.ClassResult.RESULT_SUCESSFUL, mailer.Send("to@example.org", "from@example.org", subject, "body", "127.0.0.1", New ArrayList From {packed}, New ArrayList From {plain}))
        Assert.True(File.Exists(Path.Combine(ws.Root, "packed.CAB")))
        Dim mail As String = File.ReadAllText(Workspace.MailLog)
        Dim message As String = mail.Substring(mail.IndexOf("Subject: " & subject))
        Assert.Contains("filename=""packed.CAB""", message)
        Assert.Contains("filename=""plain.txt""", message)
        Assert.Equal(GUI.SMTPEMail.ClassResult.RESULT_ERROR_MESSAGE_TO_NOT_SET, mailer.Send("", "from@example.org", subject, "", "127.0.0.1", Nothing, Nothing))
    End Sub
End Class
