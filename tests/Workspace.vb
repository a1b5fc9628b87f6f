Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports Mono.Data.Sqlite

''' <summary>
''' A test's own archive and metadata databases, made from the shipped scripts, with image,
''' storage and error folders, in a new temporary folder; the test host's config points at them.
''' </summary>
Public Class Workspace
    Public Const MailLog As String = "/tmp/capture/mail.log"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "gui-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal version As String = "1.3", Optional ByVal verbose As Boolean = False)
        For Each folder As String In {"images", "storage", "errors"}
            Directory.CreateDirectory(Path.Combine(Root, folder))
        Next
        Execute(Archive, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", "archive.sql")))
        Execute(Metadata, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", "metadata.sql")))
        Configure("Capture.Version", version, "Resolution.Verbose", verbose.ToString(),
                  "Capture.DefaultDatabaseLocation", Archive, "Capture.MetaDataBase.Location", Metadata,
                  "Capture.FileLocation", Folder("images") & "/", "Capture.Storage.Location", Folder("storage"),
                  "ErrorFileLocation", Folder("errors") & "/", "Capture.ChooseDataBase", "true")
    End Sub

    Public ReadOnly Property Archive As String
        Get
            Return Path.Combine(Root, "archive.mdb")
        End Get
    End Property

    Public ReadOnly Property Metadata As String
        Get
            Return Path.Combine(Root, "metadata.mdb")
        End Get
    End Property

    Public Function Folder(ByVal name As String) As String
        Return Path.Combine(Root, name)
    End Function

    Public ReadOnly Property ErrorLog As String
        Get
            Dim log As String = Path.Combine(Folder("errors"), "Error.Log")
            Return If(File.Exists(log), File.ReadAllText(log), "")
        End Get
    End Property

    ''' <summary>Sets keys of the test host's appSettings, given as key, value, key, value...</summary>
    Public Shared Sub Configure(ByVal ParamArray pairs() As String)
        Dim file As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Dim doc As New XmlDocument
        doc.Load(file)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            CType(doc.SelectSingleNode("//appSettings/add[@key='" & pairs(i) & "']"), XmlElement).SetAttribute("value", pairs(i + 1))
        Next
        doc.Save(file)
        ' Mono's RefreshSection keeps the settings it read; a new configuration system reads the file again.
        Dim system As Reflection.FieldInfo = GetType(ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        system.SetValue(Nothing, Activator.CreateInstance(system.GetValue(Nothing).GetType(), True))
    End Sub

    ''' <summary>Runs one statement with values @p0, @p1...; returns its first value.</summary>
    Public Shared Function Execute(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqliteConnection("Data Source=" & database & ";Journal Mode=Wal")
            connection.Open()
            Using command As New SqliteCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>One scanned page with its image file; columns given as name, value, name, value...</summary>
    Public Sub Page(ByVal serial As String, ByVal image As String, ByVal ParamArray columns() As Object)
        File.WriteAllText(Path.Combine(Folder("images"), image), "scanned page " & image)
        Dim names As String = "SerialNumber, imagereference"
        Dim marks As String = "@p0, @p1"
        Dim values As New List(Of Object) From {serial, image}
        For i As Integer = 0 To columns.Length - 1 Step 2
            names &= ", " & CStr(columns(i))
            marks &= ", @p" & values.Count
            values.Add(columns(i + 1))
        Next
        Execute(Archive, "INSERT INTO archive (" & names & ") VALUES (" & marks & ")", values.ToArray())
    End Sub

    ''' <summary>A householder application: page 1 with its answers, and one drawing.</summary>
    Public Sub Householder(ByVal serial As String, ByVal surname As String)
        Page(serial, serial & "p1.tif", "is_HouseholderApplication", -1, "is_householder", -1, "App_title", "Mr",
             "APP_SURNAME", surname, "loc_add1", "1 High St", "loc_add2", "Town", "loc_postcode", "AB1 2CD", "work_desc", "Rear extension")
        Page(serial, serial & "d1.tif", "description", "Site plan", "drawingnumber", "D-12", "revisionnumber", "b", "sheetnumber", "2")
    End Sub

    ''' <summary>The texts of the dialogs that opened since the last Start.</summary>
    Public Shared ReadOnly Shown As New List(Of String)

    ''' <summary>The main window, shown, as the program starts it. Each dialog that opens while
    ''' it is open is closed at once and its texts kept in Shown.</summary>
    Public Shared Function Start() As GUI.mainform
        Shown.Clear()
        Dim form As New GUI.mainform
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                                        Shown.Add(String.Join("|", open.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                        open.Close()
                                    Next
                                End Sub
        AddHandler form.Disposed, Sub() closer.Dispose()
        closer.Start()
        form.Show()
        Application.DoEvents()
        Return form
    End Function
End Class
