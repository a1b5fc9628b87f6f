Imports System.IO

''' <summary>
''' Checks the main window as it opens, along with its database controls. These are the title and
''' status rows, the path box or label chosen by Capture.ChooseDataBase, and the group box colour
''' that marks a missing database. The database chooser, Exit, and the scan button that starts the
''' configured utility are also covered.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Opens_with_title_status_rows_and_the_path_box()
        Dim ws As New Workspace
        Using form As GUI.mainform = Workspace.Start()
            Assert.Equal("Capture System - Planning Department - Operator", form.Text)
            ' Row 0 of flxstatus is the header; row 1 repeats the title and row 2 starts with the
            ' code version.
            Assert.Equal(form.Text, form.flxstatus(1, 2))
            Assert.StartsWith("Code Version", CStr(form.flxstatus(2, 2)))
            Assert.True(form.txtDBlocation.Visible AndAlso form.BtnChooseDB.Visible)
            Assert.False(form.lblDBlocation.Visible)
            Assert.Equal(ws.Archive, form.txtDBlocation.Text)
            Assert.Equal(Color.White, form.GroupBox3.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub A_missing_database_turns_the_box_coral()
        Dim ws As New Workspace
        Dim missing As String = Path.Combine(ws.Root, "none.mdb")
        ' With choosing turned off and the configured file absent, only the label is shown and the
        ' box turns coral.
        Workspace.Configure("Capture.DefaultDatabaseLocation", missing, "Capture.ChooseDataBase", "false")
        Using form As GUI.mainform = Workspace.Start()
            Assert.Equal(Color.Coral, form.GroupBox3.BackColor)
            Assert.True(form.lblDBlocation.Visible)
            Assert.False(form.txtDBlocation.Visible OrElse form.BtnChooseDB.Visible)
            Dim rows As New List(Of String)
            For r As Integer = 1 To form.flxstatus.Rows.Count - 1
                rows.Add(CStr(form.flxstatus(r, 2)))
            Next
            Assert.Contains("Default database in configuration does not exist", rows)
            Assert.Contains("Selected database " & missing & " does not exist", rows)
        End Using
    End Sub

    <Fact>
    Public Sub The_chooser_takes_the_picked_database()
        Dim ws As New Workspace
        Dim other As String = Path.Combine(ws.Root, "other.mdb")
        ' The copy of the schema-built archive means the chosen file exists.
        File.Copy(ws.Archive, other)
        Using form As GUI.mainform = Workspace.Start()
            form.OpenFileDialog1.FileName = other
            form.BtnChooseDB.PerformClick()
            Assert.Equal("MS Access Databases|*.mdb", form.OpenFileDialog1.Filter)
            Assert.Equal(other, form.txtDBlocation.Text)
            Assert.Equal(Color.White, form.GroupBox3.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub Exit_closes_the_program()
        Dim ws As New Workspace
        ' The form is not in a Using block because Exit itself closes it, and DoEvents lets the
        ' close run before the check.
        Dim form As GUI.mainform = Workspace.Start()
        form.RibbonButton2.PerformClick()
        Application.DoEvents()
        Assert.True(form.IsDisposed OrElse Not form.Visible)
    End Sub

    <Fact>
    Public Sub Scanning_runs_the_utility_with_the_database_path()
        Dim ws As New Workspace
        ' The record sits beside the executable configured for scanning. It is deleted first
        ' because each run appends a line to it.
        Dim record As String = Path.Combine(Path.GetDirectoryName(Configuration.ConfigurationManager.AppSettings("Capture.Pro.StartInfo.FileName")), "pro.args.txt")
        File.Delete(record)
        Using form As GUI.mainform = Workspace.Start()
            form.RibbonButton1.PerformClick()
            form.RibbonButton1.PerformClick()
        End Using
        ' Two clicks give two runs, each passed the archive path.
        Assert.Equal({ws.Archive, ws.Archive}, File.ReadAllLines(record))
    End Sub
End Class
