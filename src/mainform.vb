' Lists archive records from a chosen Jet (.mdb) database, lets the user tick which serial numbers
' to process, processes them, and lists the ones already processed. The constructor reads
' configuration and prepares the status grid. Each listing first runs DBValid, which sets
' m_strConnection and clears m_isDatabaseCorrect if a check fails. It then binds a grouped query
' on the archive table to DataGrid1 (Processed = 0) or DataGrid2 (Processed = -1).
' BtnProcess_Click walks the ticked DataGrid1 rows and uses the shared m_objConnection,
' m_objSAPApplication and updateDb. It branches on Capture.Version, calling ProcessBCApplication
' for "1.2", then marks each handled serial number processed and reloads the list, so a listing
' must run before processing.
Imports C1.Win.C1FlexGrid
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports mRibbon
Imports System.Windows.Forms.GroupBox
Imports System.Windows.Forms.Label
Imports System.IO.File
Imports System.IO.Directory

Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Const m_IsiFormsUsed As Boolean = False
    ''' <summary>
    ''' Jet OLE DB connection string. DBValid and both listing methods rebuild it from
    ''' txtDBlocation, and ConsolidateField and BtnProcess_Click read it, so it always names the
    ''' database of the latest listing.
    ''' </summary>
    Private m_strConnection As String
    Private m_strToAddress As String
    ''' <summary>
    ''' Prefix joined directly to each archive row's imagereference in ProcessBCApplication, so it
    ''' must end with whatever separator those references lack.
    ''' </summary>
    Private m_strFileLocation As String = ConfigurationManager.AppSettings("Capture.FileLocation")
    ''' <summary>
    ''' The listing methods set this to True before calling DBValid. DBValid and fieldexists only
    ''' ever set it to False, so one failed check anywhere in the run is enough to block the
    ''' listing.
    ''' </summary>
    Private m_isDatabaseCorrect As Boolean = True
    ''' <summary>
    ''' Assigned only in the "1.2" branch of BtnProcess_Click and then filled and written out by
    ''' ProcessBCApplication. When no archive row sets it, it keeps the object from the previous
    ''' serial number, or Nothing.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    ''' <summary>
    ''' Decides whether BtnProcess_Click marks a serial number processed. It starts True and is
    ''' never reset per serial number, so it carries the last result over when nothing assigns it.
    ''' </summary>
    Private updateDb As Boolean = True
    Private m_strWORKING_FOLDER As String = ConfigurationManager.AppSettings("Capture.WorkingFolder")
    Private m_strversion As String = ConfigurationManager.AppSettings("Capture.Version")
    ''' <summary>
    ''' Regular-weight style that addStatusRow applies to both visible cells of every status row.
    ''' </summary>
    Private m_RowStyle As CellStyle
    ''' <summary>
    ''' Shared by BtnProcess_Click and ProcessBCApplication. BtnProcess_Click closes it when it ends,
    ''' so each click opens it on the database chosen then.
    ''' </summary>
    Private m_objConnection As New OleDbConnection

    ''' <summary>
    ''' The style must exist and setupgrid must run before the first addStatusRow call, because
    ''' addStatusRow writes to columns 1 and 2 and applies m_RowStyle.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        'setup Capture Pro Utility
        Me.Process1.StartInfo.FileName = System.Configuration.ConfigurationManager.AppSettings("Capture.Pro.StartInfo.FileName")
        ' The default database path is passed as the command-line argument, so the launched
        ' program starts on the same database this form shows by default.
        Me.Process1.StartInfo.Arguments = System.Configuration.ConfigurationManager.AppSettings("capture.DefaultDatabaseLocation")

        ' sort out the default status grid.

        Me.m_RowStyle = Me.flxstatus.Styles.Add("rowStyle")
        ' Builds a new font with the same family and size but FontStyle.Regular, which clears any
        ' bold or italic the new style inherited.
        Me.m_RowStyle.Font = New System.Drawing.Font(m_RowStyle.Font.FontFamily.Name, Me.m_RowStyle.Font.Size, FontStyle.Regular)

        setupgrid()
        ' A missing configuration key makes its ToString call throw, and the Catch below then
        ' skips every later line, including the window title.
        Try
            'display version

            Me.lblVersion.Text = "Code Version " + Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString + " (" + Me.m_strversion + ")"
            ' addStatusRow inserts below the header, so the version line ends up at the bottom as
            ' later messages are added above it.
            addStatusRow(Me.lblVersion.Text)
            Me.lblAppConfigDate.Text = "App Config : " + System.Configuration.ConfigurationManager.AppSettings("Capture.AppConfigDate").ToString()

            'display Default Databae source
            txtDBlocation.Text = System.Configuration.ConfigurationManager.AppSettings("Capture.DefaultDatabaseLocation").ToString()
            lblDBlocation.Text = txtDBlocation.Text
            ' Assigning txtDBlocation.Text above has already fired its TextChanged handler, so a
            ' missing default file is reported in the status grid before this point.
            DatabaseDisplayBoxes(System.Configuration.ConfigurationManager.AppSettings("Capture.ChooseDataBase"))
            Me.Text = "Capture System - " + System.Configuration.ConfigurationManager.AppSettings("Capture.Department").ToString() + " Department - " + System.Configuration.ConfigurationManager.AppSettings("Capture.RegisteredUser").ToString()
            addStatusRow(Me.Text)
        Catch ex As Exception
            ResolutionError.detailedError("Error initialising", "Selecting Database", False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows either the editable path box with its chooser button, or the read-only label, never
    ''' both. Example: "true" or "TRUE" shows the box and button and hides the label; any other
    ''' value, including "yes", shows only the label.
    ''' </summary>
    Private Sub DatabaseDisplayBoxes(ByVal v_configsetting As String)
        'this sub sets display boxes which are either all visible or just one
        ' enables supportability of having the database which is connected to visible (in case someone is trying to enable scanning in 
        'the field or when a database has been lost)
        Dim v_visible As Boolean
        Dim v_visibleToChoose As Boolean
        Dim v_VisibleToDisplay As Boolean

        If UCase(v_configsetting) = "TRUE" Then
            v_visible = True
            v_visibleToChoose = True
            v_VisibleToDisplay = False

        Else
            v_visible = False
            v_visibleToChoose = False
            v_VisibleToDisplay = True
        End If
        txtDBlocation.Visible = v_visible
        BtnChooseDB.Visible = v_visibleToChoose
        lblDBlocation.Visible = v_VisibleToDisplay

    End Sub

    ''' <summary>
    ''' Checks that the database file exists, opens it through ADO and probes the archive columns.
    ''' The outcome goes into m_isDatabaseCorrect, because callers ignore the return value. Both
    ''' callers pass txtDBlocation.Text, so the existence check and the connection string name the
    ''' same file.
    ''' </summary>
    Private Function DBValid(ByRef r_selectedDB As String)
        Dim connection As New ADODB.Connection
        ' On a missing file it exits before m_strConnection is rebuilt, so that field keeps its
        ' previous value.
        If Not System.IO.File.Exists(r_selectedDB) Then
            ResolutionError.detailedError("Database " & r_selectedDB & " does not exist", "Selecting Database", False)
            m_isDatabaseCorrect = False
            Exit Function
        End If

        ' This same string is later used by the OLE DB code in the listing and processing methods.
        m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4" _
         & ";Data Source=" & Me.txtDBlocation.Text

        Try
            connection.Open(m_strConnection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Error connecting to database" & m_strConnection, False)
            m_isDatabaseCorrect = False
            Return False
        End Try

        Try
            ' Each call clears m_isDatabaseCorrect itself when the archive table or the column is
            ' absent, and swallows that error. The Catch below therefore only sees other failures.
            fieldexists("processed", connection)
            fieldexists("templateid", connection)
            fieldexists("serialnumber", connection)
            fieldexists("imagereference", connection)
            fieldexists("recordid", connection)
            fieldexists("created", connection)
            fieldexists("description", connection)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Processing Display of Data in Database", False)
            m_isDatabaseCorrect = False
        Finally
            ' The ADO connection is closed whether or not the checks passed. It is used only for
            ' this validation.
            connection.Close()
            connection = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Binds an ADOX catalog to the open connection and looks up the named column of the archive
    ''' table. The lookup throws when the table or column is missing, and the catch turns that into
    ''' m_isDatabaseCorrect = False. Nothing useful is returned; the flag is the only effect.
    ''' </summary>
    Private Function fieldexists(ByVal v_fieldname As String, ByVal v_adoconnection As ADODB.Connection)
        Dim m_objCatalog As New ADOX.Catalog
        Dim m_Column As ADOX.Column

        ' Open the catalog
        Try
            m_objCatalog.ActiveConnection = v_adoconnection
            ' Get back information about the archive table
            Dim myTbl As ADOX.Table = m_objCatalog.Tables("archive")
            m_Column = myTbl.Columns(v_fieldname)
        Catch ex As Exception
            m_isDatabaseCorrect = False
        End Try

    End Function
    ''' <summary>
    ''' Lists serial numbers whose archive rows are not yet processed, so the user can tick them.
    ''' RibbonButton3_Click calls it, and so does BtnProcess_Click after processing. It also
    ''' refreshes m_strConnection, which BtnProcess_Click relies on.
    ''' </summary>
    Private Sub BtnDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DataGrid2.Visible = False
        Me.DataGrid1.Visible = False
        Me.PleaseWait.Visible = True
        ' create a new DataSet object to hold the data in it
        Dim dataSet As DataSet = New DataSet()
        Dim dataAdapter As OleDbDataAdapter
        Dim myConnection As OleDbConnection
        Try
            ' Reset before validation, so only this run's checks decide whether the listing goes
            ' ahead.
            m_isDatabaseCorrect = True
            Me.RibbonButton4.Enabled = True
            addStatusRow("Retrieving information about records yet to be processed")
            Me.Update()
            Me.DBValid(txtDBlocation.Text)

            If m_isDatabaseCorrect Then

                ' create a new OleDbConnection object

                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4" _
                 & ";Data Source=" & Me.txtDBlocation.Text
                Dim SQLText As String

                Try
                    myConnection = Nothing
                    myConnection = New OleDbConnection(m_strConnection)
                    Dim Handler As New functions
                    ' Errors while creating the connection or populating template IDs are reported
                    ' here, but the listing continues. A connection that could not be built makes
                    ' Fill below fail and land in the outer Catch.
                    Handler.PopulateTemplateIDs(m_strConnection)
                Catch ex As Exception
                    ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Processing Display of Data in Database", False)
                End Try

                ' These configured column names are pasted into the SQL below to form the
                ' Applicant, Location and Work to be done expressions. The query joins archive to
                ' itself on SerialNumber and keeps groups with Processed = 0 whose templateid
                ' occurs as a substring of Capture.templateIDs. Example: with "BC1,BC2", InStr(1,
                ' "BC1,BC2", "BC2") is 5, so the group is kept.
                Dim applicant1 As String = ConfigurationManager.AppSettings("Capture.Display.applicant1fld")
                Dim applicant2 As String = ConfigurationManager.AppSettings("Capture.Display.applicant2fld")
                Dim location1 As String = ConfigurationManager.AppSettings("Capture.Display.location1fld")
                Dim location2 As String = ConfigurationManager.AppSettings("Capture.Display.location2fld")
                Dim location3 As String = ConfigurationManager.AppSettings("Capture.Display.location3fld")
                Dim worktodo As String = ConfigurationManager.AppSettings("Capture.Display.worktodofield")

                ' create a SQL query statement that retrieves the contents of the Archive table
                SQLText = "SELECT archive.SerialNumber,archive.templateID as [Application type], archive." _
                    + applicant1 + " + ' ' + archive." + applicant2 + " as Applicant, archive." _
                    + location1 + "  + ' ' + archive." + location2 + " + ' ' + archive." + location3 _
                    + " as Location, left(archive." + worktodo + ",15) as [Work to be done], archive." _
                    + "Created as [Entered Date],Count(Archive_1.RecordId) AS [# Documents]  FROM Archive INNER JOIN Archive AS Archive_1 ON Archive.SerialNumber = Archive_1.SerialNumber GROUP BY Archive.SerialNumber, Archive.templateid, [archive].[" _
                    + applicant1 + "]+' '+[archive].[" + applicant2 + "], Archive." + location1 + "+' '+archive." _
                    + location2 + "+' '+archive." + location3 + ", left(Archive." + worktodo + ",15), Archive." _
                    + "Created, InStr(1,""" _
                    + ConfigurationManager.AppSettings("Capture.templateIDs") _
                    + """,archive.[templateid]), Archive.Processed HAVING (((InStr(1,""" _
                    + ConfigurationManager.AppSettings("Capture.templateIDs") _
                    + """,archive.[templateid]))>0) AND ((Archive.Processed)=0));"

                ' create a the dataset command object and assign it the query for execution
                dataAdapter = New OleDbDataAdapter(SQLText, myConnection)
                ' create a new dataadapter
                dataAdapter.Fill(dataSet, "ApplicationsReady") ' fill the dataset
                ' Records whether the "Process ?" column was added, so the column is moved below
                ' only when it exists.
                Dim booleanflag As Boolean = True
                Dim v_colname As String
                Dim newCol As System.Data.DataColumn
                Try
                    v_colname = "Process ?"
                    ' Grid column 0 is the grid's own leading column, not data, and is hidden.
                    Me.DataGrid1.Cols(0).Visible = False
                    newCol = New DataColumn()
                    newCol.DataType = System.Type.GetType("System.Boolean")
                    newCol.ColumnName = v_colname
                    ' The default of True makes every listed row start ticked for processing.
                    newCol.DefaultValue = True
                    dataSet.Tables("ApplicationsReady").Columns.Add(newCol)
                Catch ex As Exception
                    booleanflag = False
                End Try

                Me.DataGrid1.SetDataBinding(dataSet, "ApplicationsReady")

                If booleanflag Then

                    ' The query yields seven data columns in grid columns 1 to 7, and "Process ?"
                    ' lands at 8. Moving it to 1 gives: 1 Process ?, 2 SerialNumber, 3 Application
                    ' type, 4 Applicant, 5 Location, 6 Work to be done, 7 Entered Date, 8 #
                    ' Documents. BtnProcess_Click and the loop below index by these positions.
                    Me.DataGrid1.Cols.Move(8, 1)
                End If

                Dim v_functions As New functions
                Dim v_comms As New Common

                ' Metadata connection from Common, used only by the version 1.3 applicant lookup.
                Dim v_connection As OleDbConnection = v_comms.MakeMetaDataConnection
                Dim currentRowStyle As CellStyle = Me.DataGrid1.Styles.Add("DateStyle")
                currentRowStyle.Format = "dd-MM-yyyy HH:mm"
                ' Row 0 is the header, so data rows run from 1 to Rows.Count - 1.
                For i As Integer = 1 To Me.DataGrid1.Rows.Count - 1

                    If System.Configuration.ConfigurationManager.AppSettings("Capture.Version") = "1.3" Then


                        ' This must run before the next line, because getapplicantInfo needs the
                        ' raw templateid in column 3, which the next line overwrites with
                        ' getTemplateType's result.
                        Me.DataGrid1.Rows(i)(4) = v_functions.getapplicantInfo(Me.DataGrid1.Rows(i)(3), Me.DataGrid1.Rows(i)(2), m_strConnection, v_connection)
                    End If
                    Me.DataGrid1.Rows(i)(3) = v_functions.getTemplateType(Me.DataGrid1.Rows(i)(3))
                    Me.DataGrid1.SetCellStyle(i, 7, currentRowStyle)
                Next

                Me.DataGrid1.Visible = True
                ' With eight data columns, Columns.Count is 8, so grid columns 2 to 8 are locked
                ' and only the column 1 checkbox stays editable.
                For i As Integer = 2 To dataSet.Tables(0).Columns.Count
                    'Disallow editing of all but "Process?" column
                    Me.DataGrid1.Cols(i).AllowEditing = False
                Next
                Me.DataGrid1.Cols(1).Visible = True

                Me.DataGrid1.AutoSizeCols()
                ' Rows.Count - 1 leaves out the header row. Example: 6 rows means 5 serial numbers
                ' awaiting processing.
                addStatusRow("Retrieved " & CType((Me.DataGrid1.Rows.Count - 1), String) & " records awaiting processing")
                Me.RibbonButton4.Enabled = True
                Me.DataGrid1.Visible = True
                Me.PleaseWait.Visible = False
                Me.Update()

            Else
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Processing Display of Data in Database", False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the value of r_fieldname from the first archive row with the given templateid and
    ''' serial number onto the row with r_recordid. When v_boolean is True, the text is converted
    ''' with CBool first, so "True" or "-1" becomes True and "0" becomes False.
    ''' </summary>
    Private Sub ConsolidateField(ByRef r_fieldname As String, ByRef r_Serialnumber As String, ByRef r_templateid As String, ByRef r_recordid As Integer, ByVal v_boolean As Boolean)
        Dim objConnection As New OleDbConnection(m_strConnection)
        Dim dataAdapter As OleDbDataAdapter
        Dim dataSet As New DataSet

        Try

            ' OLE DB binds "?" placeholders by position, not by name, so parameters must be added
            ' in the same order as the placeholders appear.
            Dim SQLText As String = "select " + r_fieldname + " from archive where templateid = ? and serialnumber = ?"
            dataAdapter = New OleDbDataAdapter(SQLText, objConnection)
            ' If(x, "") sends an empty string instead of Nothing when an argument is missing.
            dataAdapter.SelectCommand.Parameters.AddWithValue("@templateid", If(r_templateid, ""))
            dataAdapter.SelectCommand.Parameters.AddWithValue("@serialnumber", If(r_Serialnumber, ""))
            ' create a new dataadapter
            dataAdapter.Fill(dataSet, "ApplicationsReady") ' fill the dataset
            ' When no row matches, Rows(0) throws and the Catch reports it. A NULL source value is
            ' skipped, so the target row is left unchanged.
            If Not IsDBNull(dataSet.Tables(0).Rows(0).Item(0)) Then
                Dim r_value As String = CType(dataSet.Tables(0).Rows(0).Item(0), String)
                SQLText = "update archive set " + r_fieldname + " = ? where recordid = ?"
                Dim myCommand As OleDbCommand = New OleDbCommand(SQLText)
                If v_boolean = True Then
                    myCommand.Parameters.AddWithValue("@value", CBool(r_value))
                Else
                    myCommand.Parameters.AddWithValue("@value", r_value)
                End If
                myCommand.Parameters.AddWithValue("@recordid", r_recordid)
                myCommand.Connection = objConnection
                ' Fill opens and closes a closed connection by itself, so the connection is
                ' normally closed again here and must be opened for ExecuteNonQuery.
                If objConnection.State = ConnectionState.Closed Then
                    objConnection.Open()
                End If
                myCommand.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ResolutionError.detailedError(Err.Description, "Consolidating data for " + r_fieldname + " on application " + r_Serialnumber, False)
        Finally
            objConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' For each ticked row of DataGrid1, reads that serial number's archive rows and processes them
    ''' according to Capture.Version, then marks them processed. It depends on m_strConnection
    ''' having been set by an earlier listing.
    ''' </summary>
    Private Sub BtnProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim v_serialnumber As String = ""
        Dim objDataSet As New DataSet
        Dim v_UID As String
        Dim i As Integer = 0
        Dim intProcessed As Integer = 0
        Dim intNonProcessed As Integer = 0


        Try
            Me.RibbonButton4.Enabled = False
            Me.RibbonButton4.Text = "Processing..."
            addStatusRow("Processing applications...")
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Setting up buttons and labels", False)

        End Try

        ' ConnectionString can only be changed on a closed connection, which is why it is assigned
        ' only in that state.
        Try
            'Create SQL connection to SAS database, call Exec() for each Selected row in DataGrid1

            If m_objConnection.State = ConnectionState.Closed Then
                m_objConnection.ConnectionString = m_strConnection
                m_objConnection.Open()
            End If

            ' i counts data rows from 0, and the grid row is i + 1 because row 0 is the header.
            ' Example: Rows.Count = 4 gives i = 0, 1, 2, which is grid rows 1 to 3.
            While i < DataGrid1.Rows.Count - 1

                ' Column 1 is the "Process ?" checkbox and column 2 the serial number, after the
                ' move done in BtnDisplay_Click.
                If CBool(DataGrid1.Cols(1).Item(i + 1)) Then

                    v_serialnumber = DataGrid1.Cols(2).Item(i + 1)
                    Me.addStatusRow("Processing application: " & v_serialnumber)
                    Dim SQLText As String
                    ' Rows whose templateid is the literal 'unknown' are never read for
                    ' processing.
                    SQLText = "select * from archive where [serialnumber] = ? and templateid <> 'unknown' "

                    Dim MyCommand1 As OleDbCommand = New OleDbCommand(SQLText, m_objConnection)
                    MyCommand1.CommandType = CommandType.Text
                    MyCommand1.Parameters.AddWithValue("@serialnumber", v_serialnumber.ToString())
                    ' ProcessBCApplication's reader closes the connection, also when it stops early.
                    If m_objConnection.State = ConnectionState.Closed Then m_objConnection.Open()
                    Dim DR As OleDbDataReader = MyCommand1.ExecuteReader()
                    ' Example: CouncilID "X" and serial number "123" give "X-999-123". The same
                    ' value names the XML file in ProcessBCApplication.
                    v_UID = ConfigurationManager.AppSettings("Capture.CouncilID") + "-999-" + v_serialnumber


                    While DR.Read()
                        ' Runs once per archive row. Under "1.3", every row with a listed
                        ' templateid overwrites updateDb, so the last such row decides the
                        ' marking. Under "1.2", every matched row replaces m_objSAPApplication, so
                        ' the last row's object is the one ProcessBCApplication fills. Any other
                        ' version value does nothing here.
                        Select Case ConfigurationManager.AppSettings("Capture.Version")
                            Case "1.3"
                                If InStr(ConfigurationManager.AppSettings("Capture.templateIDs"), DR("templateid")) > 0 Then
                                    Dim doctoprocess As New functions
                                    updateDb = doctoprocess.ProcessApplication(DR("templateid"), DR, m_strConnection, v_UID)
                                    doctoprocess.UpdateSASField(v_serialnumber, m_strConnection)


                                End If
                            Case "1.2"
                                Dim Processor As New functions
                                ' The flags are tested in order and the first one equal to -1
                                ' (Jet's True) wins. A row with both is_fullplans and
                                ' is_buildingnotice set is treated as full plans.
                                If DR("is_fullplans") = -1 Then
                                    m_objSAPApplication = Processor.FullPlansSubmission(DR)
                                ElseIf DR("is_buildingnotice") = -1 Then
                                    m_objSAPApplication = Processor.BuildingNoticeSubmission(DR)
                                ElseIf DR("is_regularisationCert") = -1 Then
                                    m_objSAPApplication = Processor.RegularisationCertificateSubmission(DR)
                                ElseIf DR("is_replacementDandW") = -1 Then
                                    m_objSAPApplication = Processor.ReplacementDoorsAndWindowsSubmission(DR)
                                Else
                                    ' When no flag is set, the error is reported and
                                    ' m_objSAPApplication keeps its earlier value.
                                    ResolutionError.detailedError("", "Application type not currently supported", False)
                                End If


                        End Select
                    End While

                    ' The reader is closed before ProcessBCApplication and the update run their
                    ' own commands on the same shared connection.
                    DR.Close()
                    Select Case ConfigurationManager.AppSettings("Capture.Version")
                        Case "1.2"
                            ' ProcessBCApplication closes m_objConnection through its
                            ' CloseConnection reader, which is why the update below reopens it.
                            updateDb = Me.ProcessBCApplication(v_serialnumber, v_UID, intNonProcessed, intProcessed)
                    End Select

                    ' Setting processed = -1 moves the serial number out of BtnDisplay_Click's
                    ' Processed = 0 list and into BtnSubmittedApps_Click's Processed = -1 list.
                    If updateDb = True Then

                        SQLText = "update archive set processed = -1, processedwhen = ? where [serialnumber] = ?"
                        MyCommand1.Connection = m_objConnection
                        MyCommand1.CommandType = CommandType.Text
                        MyCommand1.CommandText = SQLText
                        ' The command is reused, so the old serial number parameter is cleared.
                        ' The new parameters are added in placeholder order: processedwhen first,
                        ' then serialnumber.
                        MyCommand1.Parameters.Clear()
                        MyCommand1.Parameters.Add("@processedwhen", OleDbType.Date).Value = Now
                        MyCommand1.Parameters.AddWithValue("@serialnumber", v_serialnumber.ToString())

                        If m_objConnection.State = ConnectionState.Closed Then
                            m_objConnection.Open()
                        End If


                        ' Zero affected rows means no archive row had that serial number at update
                        ' time. The user is told, and the loop carries on.
                        If MyCommand1.ExecuteNonQuery = 0 Then
                            MsgBox("Failed to update record " & SQLText)
                        End If
                    End If
                    Me.addStatusRow("Completed processing for " & v_serialnumber)

                Else
                    ' Unticked rows are only counted; nothing in the database changes for them.
                    intNonProcessed = intNonProcessed + 1
                    ' this record has not been marked for processing


                End If
                i = i + 1
                ' i counts every grid row visited, ticked or not, so the "processed" figure
                ' includes ignored rows. Example: 3 rows with 1 unticked reads "processed 3
                ' records. 1 ignored."
                Me.addStatusRow("successfully processed " + (CType(i, String)) + " records. " + CType(intNonProcessed, String) + " ignored.")
            End While
            Me.addStatusRow("Finished Capture processing")
            RibbonButton4.Text = "Process"

            BtnDisplay_Click(sender, e)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message.ToString() + vbCrLf + ex.StackTrace, "Processing application", False)
            MessageBox.Show(ex.Message.ToString)
        Finally

            ' Finally also runs after the Try block's own reload, so a successful run reloads the
            ' list twice and a failed run reloads it once. Closing the shared connection also ends
            ' a reader that an error left open.
            m_objConnection.Close()
            BtnDisplay_Click(sender, e)
            Me.Update()

        End Try

    End Sub
    ''' <summary>
    ''' Used for version "1.2". Reads the serial number's archive rows on m_objConnection, which the
    ''' caller must have open. For each row it creates a CAB file from the image and adds the
    ''' document and four details to m_objSAPApplication. It then writes that object's XML under
    ''' Capture.Storage.Location and returns True. On the first CAB failure it returns False before
    ''' any XML is written, so the caller does not mark the serial number.
    ''' </summary>
    Private Function ProcessBCApplication(ByVal v_strserial As String, ByVal v_struid As String, _
                                 ByRef IntNonProcessed As Integer, _
                                 ByRef IntProcessed As Integer) As Boolean
        'Called ProcessBCApplication from BtnProcess_Click
        'This function processes Builidng Control applications ready for SAP
        Dim objSQLMetaConnection As OleDbConnection
        Dim strResult As String
        Dim strCommand As String
        Dim dataReader As OleDbDataReader
        Dim v_UID As String


        'v_FullPathCabFile - the content is the full location, including the filename, of the cab file
        Dim v_FullPathCabFile As String
        'v_filetoaddtoSAP - The content acts as a field to store the filename of each applicatin document 
        'so that it can be added to SAP.
        Dim v_filetoaddtoSAP As String
        Dim v_ExtractedFilename As String
        Dim v_displayName As String
        'v_FullFilePath relates to the location of the converted tif files to be zipped into the cab file
        Dim v_FullFilePath As String
        Dim v_TiffDirectoryLoc As String
        Dim v_Cabfilename As String
        'v_ReturnVal Stores the value returned from the call to the SAP function "DocumentAdd".
        Dim v_ReturnVal As String
        'v_CABARCDirectory stores the location of the ARC directory in the Building Control 
        'working folders where the cab files are stored after processing.
        Dim v_CABARCDirectory As String
        'v_EmailErrorLoc stores the location of the email attachment directory - the directory
        'can be configured in the App.config file.
        Dim v_EmailErrorLoc As String
        Dim v_FileType As String
        'SAPDoc stores the filename of the SAP Application Document - this is the xml file format which stores
        'all of the Application information and tells SAP where to find it.
        Dim v_SAPDoc As String
        'v_FileCreationSuccessful stores the result of creating the page's CAB file, RESULT_SUCESSFUL when it was created.
        Dim v_FileCreationSuccessful As SMTPEMail.ClassResult
        Dim v_location As String
        Dim v_tempfilename As String
        Dim FilePath As String
        Dim v_serverName As String
        Dim v_sendTOEmail As String
        Dim v_FromEMail As String
        Dim v_LocationtoStoreCreatedFiles As String

        'v_FullPathXMLfile stores the path for the xml file which stores the metadata for the SAP 
        'application.
        Dim v_FullPathXMLfile As String


        strCommand = "select * from archive where [serialnumber] = ?"

        Dim MyCommand1 As OleDbCommand = New OleDbCommand(strCommand, m_objConnection)
        MyCommand1.CommandType = CommandType.Text
        MyCommand1.Parameters.AddWithValue("@serialnumber", v_strserial.ToString())
        ' CloseConnection makes each dataReader.Close, at the early return and at the normal end,
        ' also close m_objConnection.
        dataReader = MyCommand1.ExecuteReader(CommandBehavior.CloseConnection)
        v_EmailErrorLoc = ConfigurationManager.AppSettings("Capture.EmailErrorLocation")
        v_CABARCDirectory = ConfigurationManager.AppSettings("Capture.CABARCDirectory")
        Dim v_objEmail As New SMTPEMail(v_EmailErrorLoc, "Capture", v_CABARCDirectory)

        While dataReader.Read()
            'Build up the Cab file one document at a time, based on 
            'the dataset stored for this application.

            v_FullFilePath = m_strFileLocation & dataReader("imagereference")
            ' Despite the variable name, this holds only the file-name part of the image path.
            ' Example: "scans\a\p1.tif" gives "p1.tif". That name keys DocumentAdd and
            ' DocumentDetails.
            v_FullPathCabFile = System.IO.Path.GetFileName(v_FullFilePath)


            v_filetoaddtoSAP = SAPApplication.CheckDocumentName(v_FullPathCabFile)
            v_FileCreationSuccessful = v_objEmail.CreateCABFile(v_objEmail.GetCABFileFullPath(v_FullFilePath), v_FullFilePath)

            ' Documents already added to m_objSAPApplication for earlier rows stay in that object
            ' after this early return.
            If Not v_FileCreationSuccessful = SMTPEMail.ClassResult.RESULT_SUCESSFUL Then
                MsgBox("Error creating CAB file" & v_struid & v_FullFilePath)
                dataReader.Close()
                Return False
            End If
            v_ReturnVal = m_objSAPApplication.DocumentAdd(v_FullPathCabFile)
            ' A missing column or a failed detail assignment is reported, and the loop moves to
            ' the next row. The document itself has already been added.
            Try

                m_objSAPApplication.DocumentDetails(v_FullPathCabFile, "DrawingNumber") = dataReader("drawingnumber").ToString

                m_objSAPApplication.DocumentDetails(v_FullPathCabFile, "RevisionNumber") = dataReader("revisionnumber").ToString()

                m_objSAPApplication.DocumentDetails(v_FullPathCabFile, "SheetNumber") = dataReader("sheetnumber").ToString()

                m_objSAPApplication.DocumentDetails(v_FullPathCabFile, "Description") = dataReader("description").ToString()
            Catch ex As Exception
                ResolutionError.detailedError(Err.Description & ex.Source, "Adding values ", False)
            End Try
        End While
        dataReader.Close()
        ' Example: uid "X-999-123" gives the XML name "{X-999-123}".
        m_objSAPApplication.XMLFileName = "{" + v_struid + "}"

        ' Example: storage location "D:\store" and serial number "123" give
        ' "D:\store\generatedoutput\123\". The folder is created if it is missing, then WriteXML
        ' writes into it.
        v_LocationtoStoreCreatedFiles = ConfigurationManager.AppSettings("Capture.Storage.Location") + "\generatedoutput\" + v_strserial + "\"

        If Not System.IO.Directory.Exists(v_LocationtoStoreCreatedFiles) Then
            System.IO.Directory.CreateDirectory(v_LocationtoStoreCreatedFiles)
        End If
        m_objSAPApplication.WriteXML(v_LocationtoStoreCreatedFiles)
        v_serverName = ConfigurationManager.AppSettings("Capture.smtpserver")
        v_sendTOEmail = ConfigurationManager.AppSettings("Capture.sendToEmail")
        v_FromEMail = ConfigurationManager.AppSettings("Capture.FromEmail")
        v_location = ConfigurationManager.AppSettings("Capture.Storage.Location")
        Return True

    End Function

    ''' <summary>
    ''' Lists serial numbers already marked processed (Processed = -1) together with their SAS
    ''' status fields. It validates the database and rebuilds m_strConnection the same way
    ''' BtnDisplay_Click does.
    ''' </summary>
    Private Sub BtnSubmittedApps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DataGrid1.Visible = False
        Me.DataGrid2.Visible = False
        Me.PleaseWait.Visible = True
        Me.Refresh()
        Dim dataset As New DataSet
        Try

            Dim dataAdapter As OleDbDataAdapter
            Dim objConnection As OleDbConnection
            m_isDatabaseCorrect = True
            ' This list has no checkbox column, so the Process button is disabled while it is
            ' shown.
            Me.RibbonButton4.Enabled = False
            addStatusRow("Getting information for applications already processed by Capture.")
            Me.Update()
            DBValid(txtDBlocation.Text)
            If m_isDatabaseCorrect = True Then

                ' create a new OleDbConnection object

                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4" _
                 & ";Data Source=" & Me.txtDBlocation.Text
                Dim SQLText As String

                Try
                    objConnection = Nothing

                    objConnection = New OleDbConnection(m_strConnection)
                    Dim Handler As New functions
                    Handler.PopulateTemplateIDs(m_strConnection)

                Catch ex As Exception
                    ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Processing Display of Data in Database", False)
                End Try

                Dim applicant1 As String = ConfigurationManager.AppSettings("Capture.Display.applicant1fld")
                Dim applicant2 As String = ConfigurationManager.AppSettings("Capture.Display.applicant2fld")
                Dim location1 As String = ConfigurationManager.AppSettings("Capture.Display.location1fld")
                Dim location2 As String = ConfigurationManager.AppSettings("Capture.Display.location2fld")
                Dim location3 As String = ConfigurationManager.AppSettings("Capture.Display.location3fld")
                Dim worktodo As String = ConfigurationManager.AppSettings("Capture.Display.worktodofield")

                ' create a SQL query statement that retrieves the contents of the Archive table
                SQLText = "SELECT archive.SerialNumber,archive.templateID as [Application type], archive." _
                + applicant1 + " + ' ' + archive." + applicant2 + " as Applicant, archive." _
                + location1 + "  + ' ' + archive." + location2 + " + ' ' + archive." + location3 _
                + " as Location, left(archive." + worktodo + ",15) as [Work to be done], archive." _
                + "created as [App Created],Count(Archive_1.RecordId) AS [# Documents],Archive.SAS_Status as [Current Status], archive.SAS_ToProcess as [Last Status Change]  FROM Archive INNER JOIN Archive AS Archive_1 ON Archive.SerialNumber = Archive_1.SerialNumber GROUP BY Archive.SerialNumber, Archive.templateid, [archive].[" _
                + applicant1 + "]+' '+[archive].[" + applicant2 + "], Archive." + location1 + "+' '+archive." _
                + location2 + "+' '+archive." + location3 + ", left(Archive." + worktodo + ",15), Archive." _
                + "created, InStr(1,""" _
                + ConfigurationManager.AppSettings("Capture.templateIDs") _
                + """,archive.[templateid]), Archive.Processed,archive.SAS_status,archive.SAS_ToProcess HAVING (((InStr(1,""" _
                + ConfigurationManager.AppSettings("Capture.templateIDs") _
                + """,archive.[templateid]))>0) AND ((Archive.Processed)=-1));"

                Tracer.Trace(SQLText, False, "SQLText.txt", False)
                ' create a the dataset command object and assign it the query for execution
                dataAdapter = New OleDbDataAdapter(SQLText, objConnection)
                ' create a new dataadapter
                dataAdapter.Fill(dataset, "ApplicationsReady") ' fill the dataset

                ' set the input dataGrid to display this table

                Dim ProcessingHandler As New functions
                ' Any failure adding the Submission Status column is ignored.
                Try

                    Dim NewColString As String = "Submission Status"
                    Dim newCol As DataColumn = New DataColumn()
                    newCol.DataType = GetType(String)
                    newCol.ColumnName = NewColString
                    newCol.DefaultValue = "Unknown"
                    dataset.Tables("ApplicationsReady").Columns.Add(newCol)

                Catch

                End Try

                Me.DataGrid2.SetDataBinding(dataset, "ApplicationsReady")
                Me.DataGrid2.Refresh()

                ' The query gives nine data columns, and Submission Status is the tenth. Moving it
                ' to 1 gives: 2 SerialNumber, 3 type, 4 Applicant, 5 Location, 6 Work, 7 App
                ' Created, 8 # Documents, 9 Current Status code, 10 Last Status Change. The loop
                ' below indexes by these positions.
                Me.DataGrid2.Cols.Move(10, 1)
                Dim commFunctions As New Common
                Dim currentRowStyle As CellStyle = Me.DataGrid2.Styles.Add("DateStyle")
                currentRowStyle.Format = "dd-MMM-yyyy HH:mm"
                Dim connection As OleDbConnection = commFunctions.MakeMetaDataConnection

                Me.DataGrid2.Cols(9).DataType = GetType(String)
                For intCounter As Integer = 1 To Me.DataGrid2.Rows.Count - 1

                    If System.Configuration.ConfigurationManager.AppSettings("Capture.Version") = "1.3" Then

                        Try
                            ' As in BtnDisplay_Click, this runs before column 3's raw templateid
                            ' is replaced on the next step. A lookup failure keeps the original
                            ' value.
                            Me.DataGrid2.Rows(intCounter)(4) = _
                                ProcessingHandler.getapplicantInfo(Me.DataGrid2.Rows(intCounter)(3), _
                                                                   Me.DataGrid2.Rows(intCounter)(2), _
                                                                   m_strConnection, connection)
                        Catch

                        End Try
                    End If
                    Try
                        Me.DataGrid2.Rows(intCounter)(3) = ProcessingHandler.getTemplateType(Me.DataGrid2.Rows(intCounter)(3))
                    Catch

                    End Try
                    Try
                        ' Converts the numeric code in column 9 into text for column 1. If
                        ' conversion or lookup fails, the cell reads "Unable to determine" instead
                        ' of the "Unknown" default.
                        Me.DataGrid2.Rows(intCounter)(1) = ProcessingHandler.getSASStatus(CInt(Me.DataGrid2.Rows(intCounter)(9)))
                    Catch ex As Exception
                        Me.DataGrid2.Rows(intCounter)(1) = "Unable to determine"
                    End Try

                    ' The date style goes on both date columns: Last Status Change (10) and App
                    ' Created (7).
                    Me.DataGrid2.SetCellStyle(intCounter, 10, currentRowStyle)
                    Me.DataGrid2.SetCellStyle(intCounter, 7, currentRowStyle)
                Next

                ' With ten data columns, Columns.Count is 10, so grid columns 2 to 10 are locked.
                For i As Integer = 2 To dataset.Tables(0).Columns.Count
                    'Disallow editing of all columns
                    Me.DataGrid2.Cols(i).AllowEditing = False
                Next

                ' Column 0 contains rowid. This needs to be visible = false.
                Me.DataGrid2.Cols(0).Visible = False

                Try
                    ' Hides the raw status code once column 1 shows its text form.
                    Me.DataGrid2.Cols(9).Visible = False
                Catch ex As Exception

                End Try

                Me.DataGrid2.AutoSizeCols()
                addStatusRow("Retrieved " & CType((Me.DataGrid2.Rows.Count - 1), String) & " records already processed.")
                Me.RibbonButton4.Enabled = False
                Me.DataGrid2.Visible = True
                Me.PleaseWait.Visible = False
                Me.Update()
            Else
                ResolutionError.detailedError("Database is not in correct format", "assessing Database structure", False)
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message.ToString() + ":" + ex.StackTrace.ToString(), "Processing Display of Data in Database", False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the message in a box, prefixed with "Info:".
    ''' </summary>
    Private Sub info(ByVal info As String)
        MsgBox("Info:" & info)
    End Sub

    ''' <summary>
    ''' Setting txtDBlocation.Text fires GroupBox3_Enter, which colours the group box according to
    ''' whether the file exists. The new path takes effect at the next listing, which rebuilds
    ''' m_strConnection from it.
    ''' </summary>
    Private Sub BtnChooseDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnChooseDB.Click
        Dim ofd As OpenFileDialog = Me.OpenFileDialog1
        ' Sets the filter to read only .mdb files
        ofd.Filter = "MS Access Databases|*.mdb"
        ' Runs the file dialog
        ofd.ShowDialog()
        ' Checks to see if a file was selected or if the dialog was exited
        If ofd.FileName <> "" Then
            ' Sets the Database Location text box to the location selected
            txtDBlocation.Text = ofd.FileName
        End If
        ' Releases the reference to the file dialog in prepartion for pressing again
        ofd = Nothing
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' exits the application
        Application.Exit()
    End Sub
    Private Sub LaunchiFormWindow(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub BtnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim i As Integer ' This is the counter which will carry on until the end of the list

    End Sub
    Private Sub BtnRegisteredUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MsgBox(System.Configuration.ConfigurationManager.AppSettings("Capture.RegisteredUser").ToString(), MsgBoxStyle.OkOnly, "Registered User")
    End Sub
    ''' <summary>
    ''' WaitForExit blocks the form's thread until the launched program exits. Close then releases
    ''' the process handle so Process1 can be started again.
    ''' </summary>
    Private Sub BtnLaunchCapturePro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Process1.Start()
        Me.Process1.WaitForExit()
        Me.Process1.Close()
    End Sub

    Private Sub Process1_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles Process1.Exited

    End Sub
    Private Sub BtnChooseDB_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnChooseDB.MouseHover

        toolTip.SetToolTip(BtnChooseDB, "Click this button to choose which database you want to process applications from")
    End Sub

    Private Sub BtnSubmittedApps_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton5.MouseHover
        toolTip.SetToolTip(RibbonButton5, "Click here to see details of the applications that have already been processed")
    End Sub

    Private Sub btnExit_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton2.MouseHover

        toolTip.SetToolTip(RibbonButton2, "Click here to leave the Application")
    End Sub

    Private Sub BtnLaunchCapturePro_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton1.MouseHover

        toolTip.SetToolTip(RibbonButton1, "launches the Capture Pro utility to manage the indexing of scanned documents")
    End Sub

    ''' <summary>
    ''' The tooltip text reads txtDBlocation at hover time, so it names the currently entered
    ''' database.
    ''' </summary>
    Private Sub BtnDisplay_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton3.MouseHover
        toolTip.SetToolTip(RibbonButton3, "Displays the applications which are ready for processing in the " & Me.txtDBlocation.Text & " database")
    End Sub

    Private Sub BtnProcess_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton4.MouseHover
        toolTip.SetToolTip(RibbonButton4, "Processes the selected application listed below")
    End Sub

    ''' <summary>
    ''' Same launch sequence as BtnLaunchCapturePro_Click. The form stays unresponsive until the
    ''' launched program exits.
    ''' </summary>
    Private Sub RibbonButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton1.Click
        Me.Process1.Start()
        Me.Process1.WaitForExit()
        Me.Process1.Close()
    End Sub

    ''' <summary>
    ''' Both tick buttons are shown. After either one is used, only the opposite one stays visible.
    ''' </summary>
    Private Sub RibbonButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton3.Click
        Me.btnAdd.Visible = True
        Me.btnRemove.Visible = True
        Me.DescLabel.Text = "Applications Scanned, but not yet marked for Capture processing"
        BtnDisplay_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The processed list has no checkbox column, so both tick buttons are hidden.
    ''' </summary>
    Private Sub RibbonButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton5.Click
        Me.btnAdd.Visible = False
        Me.btnRemove.Visible = False
        Me.DescLabel.Text = "Applications which have been scanned and marked for Capture processing."
        BtnSubmittedApps_Click(sender, e)
    End Sub

    Private Sub RibbonButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton4.Click
        BtnProcess_Click(sender, e)
    End Sub

    Private Sub RibbonButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton2.Click
        Application.Exit()
    End Sub
    Private Sub PleaseWait_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PleaseWait.Click

    End Sub

    ''' <summary>
    ''' Clears the column 1 "Process ?" checkbox on every data row, so BtnProcess_Click will only
    ''' count those rows as ignored.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        For intCounter As Integer = 1 To Me.DataGrid1.Rows.Count - 1

            Me.DataGrid1.SetCellCheck(intCounter, 1, C1.Win.C1FlexGrid.CheckEnum.Unchecked)
        Next
        Me.btnAdd.Visible = True
        Me.btnRemove.Visible = False
    End Sub

    ''' <summary>
    ''' Ticks column 1 on every data row, restoring the state each listing starts with.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        For intCounter As Integer = 1 To Me.DataGrid1.Rows.Count - 1

            Me.DataGrid1.SetCellCheck(intCounter, 1, C1.Win.C1FlexGrid.CheckEnum.Checked)
        Next
        Me.btnRemove.Visible = True
        Me.btnAdd.Visible = False
    End Sub
    ''' <summary>
    ''' Inserts each message at row 1, just under the header, so the newest message is on top.
    ''' Example: at 14:05:09 the time cell reads "2:05:09" after the date, because "h" is the
    ''' 12-hour hour. Errors are swallowed so status logging never interrupts the caller.
    ''' </summary>
    Public Sub addStatusRow(ByVal msg As String)
        Try
            With Me.flxstatus
                Dim currentrow As Row

                currentrow = .Rows.Insert(1)
                .Item(currentrow.Index, 1) = Format(Now, "dd/MM/yy") & " " & Format(Now, "h:mm:ss")
                .Item(currentrow.Index, 2) = msg
                .AutoSizeCols(2)

                ' AutoSizeCols can shrink the message column, so its width is held at a minimum of
                ' 200.
                If .Cols(2).Width < 200 Then .Cols(2).Width = 200

                .SetCellStyle(currentrow.Index, 1, m_RowStyle)
                .SetCellStyle(currentrow.Index, 2, m_RowStyle)

            End With
        Catch ex As Exception
            ' If there's a problem, just ignore it

        End Try
    End Sub

    ''' <summary>
    ''' Leaves the status grid with only its header row and three columns, the first hidden.
    ''' addStatusRow depends on columns 1 and 2 existing.
    ''' </summary>
    Private Sub setupgrid()
        Try
            Me.flxstatus.Cols(0).Visible = False
            Me.flxstatus.Rows.Count = 1
            Me.flxstatus.Cols.Count = 3
            Me.flxstatus.Cols(1).Caption = "Time"
            Me.flxstatus.Cols(2).Caption = "Action"
            Dim currentRowStyle As CellStyle = Me.DataGrid2.Styles.Add("DateStyle")
            currentRowStyle.Format = "dd-MMM-yyyy HH:mm"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this handles txtDBlocation.TextChanged, so it runs on every edit and on
    ''' the assignment in the constructor. A missing file turns the group box coral and always logs
    ''' the default-database message. The selected-path message is added too unless the text is
    ''' exactly "c:\".
    ''' </summary>
    Private Sub GroupBox3_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDBlocation.TextChanged

        If System.IO.File.Exists(txtDBlocation.Text) Then
            GroupBox3.BackColor = Color.White
        Else
            addStatusRow("Default database in configuration does not exist")
            If txtDBlocation.Text <> "c:\" Then
                addStatusRow("Selected database " + txtDBlocation.Text + " does not exist")
            End If
            GroupBox3.BackColor = Color.Coral
        End If
    End Sub
End Class
