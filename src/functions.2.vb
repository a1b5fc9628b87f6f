' Turns captured application forms, stored as rows of an OLE DB archive table, into XML submission
' packages and emails them, and also answers display lookups on the same table.
' PopulateTemplateIDs first stamps a barcode template ID onto rows still marked 'Unknown', based
' on their form flag columns. ProcessApplication then hands a row to ApplicationSubmission, which
' reads every row with the same serial number and fills a resolution XML document from the
' master-template rows. It saves that document with a CAB package and a Planning.XML wrapper and
' mails them. The four SAP builders instead fill a SAPApplication object field by field through
' addDetails, all through the shared m_objSAPApplication field, and m_objConnection is likewise
' shared between the template stamping and the archive read.
Imports System.IO
Imports CapturePreviewer
Imports System.Data.OleDb
Imports System.Collections
Imports System.Xml
Imports System.Web
Imports System.Data.SqlClient
Imports System.Configuration

Public Class functions
   ''' <summary>
   ''' Created by whichever SAP builder runs and then filled by addDetails, which always writes into
   ''' the object built last; each builder returns this same reference.
   ''' </summary>
   Private m_objSAPApplication As SAPApplication
   ''' <summary>
   ''' Helper for form metadata, XML population, file leaves and mail sending; one instance serves
   ''' every method of this object.
   ''' </summary>
   Private m_CaptureCommon As New Common
   ''' <summary>
   ''' Recipient address written by each SAP builder from a per-form setting and by
   ''' ApplicationSubmission from form info; whichever of them ran last decides its value.
   ''' </summary>
   Private m_strToAddress As String
   ''' <summary>
   ''' Shared connection: PopulateTemplateIDs and GetAllArchiveRecords each replace it with a new
   ''' one, populateTemplateID opens it on demand, and ApplicationSubmission closes it after its
   ''' read loop. Methods that declare a local variable of the same name use that local instead.
   ''' </summary>
   Private m_objConnection As OleDbConnection

   ''' <summary>
   ''' Barcode template IDs are read from app settings once, when an instance is created, and a
   ''' missing key leaves Nothing. These building-control IDs are stamped under version 1.2 and
   ''' tested by getTemplateType.
   ''' </summary>
   Private m_FullPlansIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Fullplans.Page1")
   Private m_BuildingNoticeIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.BuildingNotice.Page1")
   Private m_RegularisationCertificateIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.RegularisationCertificate.Page1")
   Private m_ReplacementDandWIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.ReplacementDandW.Page1")
   ''' <summary>
   ''' From here on the IDs belong to planning forms stamped under version 1.3; getTemplateType does
   ''' not test them, so their names come from form info.
   ''' </summary>
   Private m_HouseholderApplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.HouseholderApplication")
   Private m_ListedBuildingID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.ListedBuilding")

   Private m_planningapplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.PlanningApplication")
   Private m_ldc191ID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc191")
   Private m_ldc192ID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc192")
   Private m_WoodlandApplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.WoodlandApplication")
   Private m_AdvertisementConsentID = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.AdvertisementConsent")

   ''' <summary>
   ''' Resolution document, loaded from the form's XMLDocumentTemplate file, filled from the master
   ''' rows, then saved as the UID's XML and packed into the CAB. Load replaces any content left
   ''' from an earlier call, so one instance can process several submissions in turn.
   ''' </summary>
   Private m_objResolutionXMLDoc As New XmlDocument
   ''' <summary>
   ''' Wrapper document loaded from the form's DataSpaceXMLDocument file; it gains the wrapper
   ''' fields and one leaf per archive row, and is saved as Planning.XML.
   ''' </summary>
   Private m_datagateXMLDoc As New XmlDocument

   ''' <summary>
   ''' Delegates to ApplicationSubmission and adds a trace naming the UID when that returns False.
   ''' The submission reads serial number and template ID from the reader's current row, so the
   ''' reader must already be positioned on a row.
   ''' </summary>
   Public Function ProcessApplication(ByVal r_templateID As String, ByVal r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
      Dim blnResult As Boolean

      blnResult = ApplicationSubmission(r_objdatareader, r_connstring, r_strUID)

      If blnResult Then
         Return True
      Else
         Tracer.Trace("Failed to Process application for UID = " & r_strUID, True, "Application submission", False)
      End If
      Return False
   End Function

   ''' <summary>
   ''' Marks one archive row, found by serial number, with SAS status 1 and the current time, on its
   ''' own connection opened from the given string and closed in Finally.
   ''' </summary>
   Public Function UpdateSASField(ByVal v_struid As String, ByVal v_ConnectionString As String)
      Dim Sqlcmd As OleDbCommand
      Dim m_objConnection As OleDbConnection

      Try
         m_objConnection = New OleDbConnection
         m_objConnection.ConnectionString = v_ConnectionString
         m_objConnection.Open()
         Dim strsql As String
         ' The time is a Date parameter, so no regional date text reaches the SQL.
         strsql = "update archive set SAS_Status = 1, SAS_ToProcess = ? where [serialnumber] = ?"
         Sqlcmd = New OleDbCommand(strsql)
         ' OleDb binds ? markers by position, not by name, so the parameters must be added in
         ' marker order: the time first, then the serial number.
         Sqlcmd.Parameters.Add("@sastoprocess", OleDbType.Date).Value = Now
         Sqlcmd.Parameters.AddWithValue("@serialnumber", v_struid.ToString)
         Sqlcmd.Connection = m_objConnection

         Sqlcmd.CommandType = CommandType.Text
         ' ExecuteNonQuery returns the number of rows changed; 0 means no row has that serial
         ' number, which is shown in a message box rather than raised.
         Dim intval As Integer = Sqlcmd.ExecuteNonQuery()
         If intval = 0 Then
            MsgBox("Failed to update record " & strsql)
         End If

      Catch ex As Exception
         ' Errors end here in a trace and are not rethrown to the caller.
         Tracer.Trace("Error in Updating SAS." & ex.Message, True, "UpdateForSAS", False)
      Finally
         m_objConnection.Close()
      End Try
   End Function

   ''' <summary>
   ''' Stamps template IDs onto archive rows still marked 'Unknown', one populateTemplateID call per
   ''' form type, chosen by Capture.Version. All calls share m_objConnection, set here and closed in
   ''' Finally. Any version other than 1.2 or 1.3 stamps nothing and still returns True.
   ''' </summary>
   Public Function PopulateTemplateIDs(ByVal m_strconnection As String) As Boolean
      m_objConnection = New OleDbConnection(m_strconnection)
      ' populateTemplateID catches its own failures, so this Catch is reached by errors outside
      ' those calls, such as a missing Capture.Version key (ToString on Nothing throws), and the
      ' result is then False.
      Try
         ' populates the templateIDs from the barcode definition files.
         If ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.2" Then
            'split the type of
            populateTemplateID("IS_fullPlans", m_FullPlansIDPage1)
            populateTemplateID("is_buildingnotice", m_BuildingNoticeIDPage1)
            populateTemplateID("is_regularisationCert", m_RegularisationCertificateIDPage1)
            populateTemplateID("is_replacementDandW", m_ReplacementDandWIDPage1)
         ElseIf ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.3" Then
            populateTemplateID("is_PlanningApplication", m_planningapplicationID)
            populateTemplateID("is_HouseholderApplication", m_HouseholderApplicationID)
            populateTemplateID("is_ListedBuildingApplication", m_ListedBuildingID)
            populateTemplateID("is_ldc191Application", m_ldc191ID)
            populateTemplateID("is_ldc192Application", m_ldc192ID)
            populateTemplateID("is_WoodlandApplication", m_WoodlandApplicationID)
            populateTemplateID("is_AdvertisementConsentApplication", m_AdvertisementConsentID)
         End If
         Return True
      Catch ex As Exception
         Tracer.Trace(ex.Message, True, "populating templateID", False)
         Return False
      Finally
         m_objConnection.Close()
      End Try
   End Function

   ''' <summary>
   ''' Looks up the description of a SAS status code on the metadata connection made by Common. Only
   ''' the first row is read; if there is none or its value is NULL, reading or converting it throws
   ''' and "Error retrieving" is returned instead.
   ''' </summary>
   Public Function getSASStatus(ByVal v_statusid As Integer) As String
      Dim m_metaDataConn As OleDbConnection
      Try
         m_metaDataConn = m_CaptureCommon.MakeMetaDataConnection

         Dim strSQL As String
         strSQL = "select description from SAS_StatusCodes where id_statuscode = " & v_statusid
         Dim Sqlcmd As OleDbCommand
         Sqlcmd = New OleDbCommand(strSQL, m_metaDataConn)

         Sqlcmd.CommandType = CommandType.Text

         'Runs the command against the database
         Dim myReader As OleDbDataReader
         myReader = Sqlcmd.ExecuteReader()
         myReader.Read()
         Dim strData As String = myReader(0)
         m_metaDataConn.Close()
         Return strData
      Catch
         If Not m_metaDataConn Is Nothing Then m_metaDataConn.Close()
         Return "Error retrieving" 'Else set value to error retrieving
      End Try

   End Function

   ''' <summary>
   ''' Maps a barcode template ID to a form name. Cases are tested top to bottom and the first equal
   ''' one wins; unlisted IDs fall through to the form's nameofform info. With VB string equality
   ''' Nothing equals an empty string, so an empty ID matches the first case whose setting key is
   ''' missing.
   ''' </summary>
   Public Function getTemplateType(ByVal v_templateID As String) As String
      Select Case v_templateID
         Case m_FullPlansIDPage1
            Return "Full Plans Submission"
         Case m_BuildingNoticeIDPage1
            Return "Building Notice"
         Case m_RegularisationCertificateIDPage1
            Return "Regularisation Certificate"
         Case m_ReplacementDandWIDPage1
            Return "Replacement Doors and Windows"
         Case "10001"
            Return "Planning Application"
         Case Else
            Return Me.m_CaptureCommon.GetApplicationFormInfo(v_templateID, "nameofform")
      End Select
   End Function

   ''' <summary>
   ''' Builds a one-line location for the archive row with this template ID and serial number. The
   ''' three column names are resolved by Common from configured element names and parentage using
   ''' r_dbconn, while the query itself runs on a new connection built from r_objconn. Column names
   ''' go into the SQL text because identifiers cannot be bound as parameters.
   ''' </summary>
   Public Function getLocationInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_objconn As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection)

      Dim m_objconnection = New OleDbConnection(r_objconn)
      Try
         Dim strLocation1 As String
         strLocation1 = Me.m_CaptureCommon.GetFldnameGivenXMLInfo(System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementName"), System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementParentage"), r_templateID, r_dbconn)
         Dim strLocation2 As String
         strLocation2 = Me.m_CaptureCommon.GetFldnameGivenXMLInfo(System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementName"), System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementParentage"), r_templateID, r_dbconn)
         Dim strLocation3 As String
         strLocation3 = Me.m_CaptureCommon.GetFldnameGivenXMLInfo(System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementName"), System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementParentage"), r_templateID, r_dbconn)

         ' The columns are joined with single spaces by +, so "12", "High St" and "Town" give "12
         ' High St Town". With +, a NULL in any column makes the whole value NULL, and converting
         ' that to a String throws, so the method then returns "".
         Dim strSql As String = "SELECT " & strLocation1 & "  + ' ' + " & strLocation2 & " + ' ' + " & strLocation3 & " as Location  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"

         Dim Sqlcmd As OleDbCommand
         Sqlcmd = New OleDbCommand(strSql, m_objconnection)
         ' If() turns a Nothing argument into an empty string so each parameter carries a value;
         ' templateid comes before serialnumber to match the order of the ? markers.
         Sqlcmd.Parameters.AddWithValue("@templateid", If(r_templateID, String.Empty))
         Sqlcmd.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, String.Empty))

         Sqlcmd.CommandType = CommandType.Text

         m_objconnection.Open(
          )
         'Runs the command against the database
         Dim myReader As OleDbDataReader
         myReader = Sqlcmd.ExecuteReader()

         ' Only the first matching row is used; with no row, reading column 0 throws and the Catch
         ' returns an empty string.
         myReader.Read()
         Dim strLocation As String = myReader(0)
         myReader.Close()
         m_objconnection.close()
         m_objconnection.dispose()
         Return strLocation
      Catch
         m_objconnection.close()
         Return ""
      End Try

   End Function

   ''' <summary>
   ''' Same pattern as getLocationInfo for the applicant: title and surname columns resolved through
   ''' Common and joined by one space, so "Mr" and "Smith" give "Mr Smith". A missing row, a NULL in
   ''' either column or any other error gives "".
   ''' </summary>
   Public Function getapplicantInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection) As String
      Dim m_objconnection = New OleDbConnection(r_connstring)

      Try
         Dim applicantTitle As String
         applicantTitle = Me.m_CaptureCommon.GetFldnameGivenXMLInfo(System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementName"), System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementParentage"), r_templateID, r_dbconn)
         Dim applicantSurname As String
         applicantSurname = Me.m_CaptureCommon.GetFldnameGivenXMLInfo(System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementName"), System.Configuration.ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementParentage"), r_templateID, r_dbconn)
         Dim strSql As String = "SELECT " & applicantTitle & " + ' ' + " & applicantSurname & " as Applicant  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"
         Dim Sqlcmd As OleDbCommand
         Sqlcmd = New OleDbCommand(strSql, m_objconnection)
         Sqlcmd.Parameters.AddWithValue("@templateid", If(r_templateID, String.Empty))
         Sqlcmd.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, String.Empty))

         Sqlcmd.CommandType = CommandType.Text

         m_objconnection.Open()
         'Runs the command against the database
         Dim myReader As OleDbDataReader
         myReader = Sqlcmd.ExecuteReader()

         'return the corresponding data field value for applicant from the Record Detail table for the Record Header on the Screen.
         myReader.Read()
         Dim strApplicant As String = myReader(0)
         myReader.Close()
         m_objconnection.close()
         Return strApplicant
      Catch
         m_objconnection.close()
         Return ""
      End Try

   End Function

   'The function : PopulateTemplateID - is used to populate the templateid field in the Access Database, with the relavant Template Barcode Identifier 
   ' for the particular form/ template that has been submitted.
   Private Function populateTemplateID(ByVal v_dbfield As String, ByVal v_templateID As String)
      Dim objds As New DataSet

      Try
         ' v_dbfield names a boolean flag column and is placed into the SQL text. Only rows still
         ' holding 'Unknown' change, so running the stamping again leaves rows stamped earlier as
         ' they are. A Nothing template ID is sent as an empty string.
         Dim strSql As String = "update archive set templateid = ? where " & v_dbfield & " = true and templateid = 'Unknown'"
         Dim Sqlcmd As OleDbCommand
         Sqlcmd = New OleDbCommand(strSql)
         Sqlcmd.Parameters.AddWithValue("@templateid", If(v_templateID, String.Empty))
         Sqlcmd.Connection = Me.m_objConnection

         ' The connection is opened on the first call and left open for the calls that follow;
         ' PopulateTemplateIDs closes it when all are done.
         If Me.m_objConnection.State = ConnectionState.Closed Then
            Me.m_objConnection.Open()
         End If
         Sqlcmd.ExecuteNonQuery()

      Catch ex As Exception
         ' Errors are traced only when Capture.Version is not 1.3; under 1.3 a failing update, for
         ' example on a flag column the table lacks, passes without a trace.
         If ConfigurationSettings.AppSettings("Capture.Version").ToString <> "1.3" Then
            Tracer.Trace("Updating " & v_dbfield & ex.Message, True, "", False)
         End If
      End Try

   End Function

   ''' <summary>
   ''' Returns an open reader over every archive row with this serial number. It replaces
   ''' m_objConnection with a new, opened connection that the reader needs, so the caller must close
   ''' both the reader and m_objConnection; ApplicationSubmission does so after its read loop.
   ''' </summary>
   Private Function GetAllArchiveRecords(ByRef r_serialnumber As String, ByRef r_connstring As String) As OleDbDataReader

      Dim strSql As String = "select * from archive where serialnumber = ?"

      m_objConnection = New OleDbConnection(r_connstring)

      Dim Sqlcmd As OleDbCommand
      Sqlcmd = New OleDbCommand(strSql, m_objConnection)
      Sqlcmd.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, String.Empty))

      Sqlcmd.CommandType = CommandType.Text

      m_objConnection.Open()

      Dim myReader As OleDbDataReader
      myReader = Sqlcmd.ExecuteReader()

      Return myReader

   End Function

   ''' <summary>
   ''' Names the application type from the row's flag columns in a fixed order where the first true
   ''' flag wins, so a row with is_householder and is_planningapplication both true gives
   ''' "Householder". A NULL flag or missing column throws; the Catch traces it and the function
   ''' then returns Nothing.
   ''' </summary>
   Private Function GetApplicationType(ByVal v_objdatareader As OleDbDataReader) As String

      Try
         If v_objdatareader("is_householder") Then
            Return "Householder"
         ElseIf v_objdatareader("is_advertisementconsent") Then
            Return "AdvertisementConsent"
         ElseIf v_objdatareader("is_listedbuilding") Then
            Return "ListedBuilding"
         ElseIf v_objdatareader("is_ldc191") Then
            Return "LDC191"
         ElseIf v_objdatareader("is_ldc192") Then
            Return "LDC192"
         ElseIf v_objdatareader("is_woodland") Then
            Return "WoodlandApplication"
         ElseIf v_objdatareader("is_planningapplication") Then
            Return "PlanningApplication"
         Else
            Return ("Unknown type of application")
         End If
      Catch ex As Exception
         Tracer.Trace(ex.Message, True, "GetApplicationType Function", False)
      End Try


   End Function

   ''' <summary>
   ''' Builds and mails the submission package for the serial number at the reader's current row.
   ''' Rows of that serial on the master template fill the resolution document, which is saved and
   ''' packed into a CAB; a Planning.XML wrapper lists every row's file, and row CABs, package CAB
   ''' and wrapper are emailed. Returns False on any exception, a failed attachment step or a failed
   ''' send.
   ''' </summary>
   Private Function ApplicationSubmission(ByRef r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
      Dim strApplicationtype As String
      ' This local connection, not the field of the same name, runs the two listing queries later
      ' on; Finally closes it on every path, early returns included.
      Dim m_objConnection As OleDbConnection = New OleDbConnection()
      Try
         Dim strBarcodeDefinitionFielname As String
         Dim strdatagatedefinition As String

         Dim blnResult As Boolean = False
         ' Mail helper built with the configured error location and CAB directory; here it creates
         ' the package CAB.
         Dim objSMTP = New SMTPEMail(System.Configuration.ConfigurationSettings.AppSettings("Capture.EmailErrorLocation"), "Capture", System.Configuration.ConfigurationSettings.AppSettings("Capture.CABARCDirectory"))

         Dim v_serialnumber As String = r_objdatareader("serialnumber")
         m_objConnection.ConnectionString = r_connstring
         m_objConnection.Open()
         ' The read loop runs on the connection GetAllArchiveRecords puts into the shared field,
         ' separate from the local one just opened.
         Dim m_objdatareader As OleDbDataReader = GetAllArchiveRecords(v_serialnumber, r_connstring)

         ' The master template ID is derived from the caller's row and selects, in the loop below,
         ' the rows whose data fill the resolution document. The XML template and wrapper
         ' definition file names come from form info and are looked for in the schema folder
         ' beside the executable.
         Dim v_masterTemplateID = m_CaptureCommon.GetmasterTemplateID(r_objdatareader("templateid"))
         Dim strSASBUfieldname As String = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader("templateid"), "XMLDocumentTemplate")
         strBarcodeDefinitionFielname = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strSASBUfieldname)

         Dim strDataGatefieldname As String = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader("templateid"), "DataSpaceXMLDocument")
         strdatagatedefinition = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strDataGatefieldname)
         ' Only the resolution document is loaded now; the wrapper definition is loaded later,
         ' once there is something to send.
         m_objResolutionXMLDoc.Load(strBarcodeDefinitionFielname)

         While m_objdatareader.Read()
            ' Rows on other templates are skipped here and listed as drawings later. If several
            ' rows match, each fills the document in turn and the last one sets the application
            ' type and blnResult.
            If m_objdatareader("templateid") = v_masterTemplateID Then
               strApplicationtype = GetApplicationType(m_objdatareader)

               If IsDBNull(m_objdatareader("templateid")) = False Then
                  blnResult = m_CaptureCommon.PopulateGenericItems(m_objResolutionXMLDoc, m_objdatareader)
               End If
            End If
         End While
         ' The reader's connection is the shared one that GetAllArchiveRecords opened.
         m_objdatareader.Close()
         Me.m_objConnection.Close()

         ' Runs for the serial number whether or not a master row was found.
         m_CaptureCommon.PopulateNonTemplateInformation(m_objResolutionXMLDoc, v_serialnumber)

         Dim strAttachmentLeaf As String
         Dim strZipLeaf As String
         ' blnResult stays False when no master row matched or PopulateGenericItems failed. Then
         ' nothing is saved or sent, and the function returns False.
         If blnResult Then
            ' The XML is named after the UID and the package CAB has a fixed name. With
            ' Storage.Location D:\Capture, serial S100 and UID U7, the files are
            ' D:\Capture\GeneratedOutput\S100\U7.XML and
            ' D:\Capture\GeneratedOutput\S100\FullplanningProposal.CAB.
            strAttachmentLeaf = r_strUID & ".XML"
            strZipLeaf = "FullplanningProposal.CAB"

            ' Attachment leaves are added before the document is saved; if Common reports failure,
            ' nothing has been written to disk yet and False is returned.
            If Not Common.PopulateFileAttachmentLeaves(r_connstring, r_objdatareader, m_objResolutionXMLDoc, strAttachmentLeaf, strApplicationtype) Then
               Return False
            End If
            'Check for the storage location, if it does not exist create it.
            Dim strFullZipPath As String, strFullXMLPath As String, strSavelocation As String
            strSavelocation = ConfigurationSettings.AppSettings("Capture.Storage.Location") + "\GeneratedOutput\" + r_objdatareader("serialnumber") + "\"

            strFullXMLPath = System.IO.Path.Combine(strSavelocation, strAttachmentLeaf)
            strFullZipPath = System.IO.Path.Combine(ConfigurationSettings.AppSettings("Capture.Storage.Location") + "\GeneratedOutput\" + r_objdatareader("serialnumber") + "\", strZipLeaf)

            If Not IO.Directory.Exists(strSavelocation) Then
               System.IO.Directory.CreateDirectory(strSavelocation)
            End If
            ' The saved XML file is the input to CreateCABFile, so the save must come first.
            m_objResolutionXMLDoc.Save(strFullXMLPath)
            Dim value As Long = objSMTP.CreateCABFile(strFullZipPath, strFullXMLPath)

            ' Loading the wrapper definition discards anything left in the document from an
            ' earlier submission.
            m_datagateXMLDoc.Load(strdatagatedefinition)
            Me.m_strToAddress = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader("templateid"), "SendToEmailAddress")

            ' Fills the wrapper's header fields from the caller's row, the UID, the XML leaf name
            ' and the form's NameOFForm and id_appform info.
            m_CaptureCommon.populateWrapperFields(m_datagateXMLDoc, strAttachmentLeaf, r_objdatareader, r_strUID, m_CaptureCommon.GetApplicationFormInfo(r_objdatareader("templateid"), "NameOFForm"), m_CaptureCommon.GetApplicationFormInfo(r_objdatareader("templateid"), "id_appform"))


            Dim strSql As String


            ' First listing: master-template rows become application form leaves described as the
            ' application type plus " Development", each with its own file and CAB name.
            ' Parameters follow the ? order, serial number then template ID.
            strSql = "select * from archive where [serialnumber] = ? and " &
            "templateid=? "


            Dim Sqlcmd As OleDbCommand
            Sqlcmd = New OleDbCommand(strSql, m_objConnection)
            Sqlcmd.Parameters.AddWithValue("@serialnumber", r_objdatareader("serialnumber").ToString)
            Sqlcmd.Parameters.AddWithValue("@templateid", Convert.ToString(v_masterTemplateID))

            Sqlcmd.CommandType = CommandType.Text

            'Runs the command against the database
            Dim myReader As OleDbDataReader
            myReader = Sqlcmd.ExecuteReader()

            While myReader.Read
               m_CaptureCommon.addapplicationformLeaves(m_datagateXMLDoc, myReader("filename").ToString, strApplicationtype & " Development", strApplicationtype, myReader("cabfilename"))
            End While
            myReader.Close()

            ' Second listing: every other row of the serial number is treated as a drawing, whose
            ' description and drawing, revision and sheet values are read through Common using
            ' column names from configuration.
            strSql = "select * from archive where [serialnumber] = ? and " &
                    "templateid<>?"

            Sqlcmd = New OleDbCommand(strSql, m_objConnection)
            Sqlcmd.Parameters.AddWithValue("@serialnumber", r_objdatareader("serialnumber").ToString)
            Sqlcmd.Parameters.AddWithValue("@templateid", Convert.ToString(v_masterTemplateID))

            Sqlcmd.CommandType = CommandType.Text

            'Runs the command against the database
            myReader = Sqlcmd.ExecuteReader()

            Dim strDrawingDescription As String
            Dim strDrawingNumber, strRevisionNumber, strSheetNumber As String
            While myReader.Read
               strDrawingDescription = m_CaptureCommon.GetFileDescription(myReader, ConfigurationSettings.AppSettings("Capture.Drawing.Description"))
               strDrawingNumber = m_CaptureCommon.GetField(myReader, ConfigurationSettings.AppSettings("Capture.Drawing.DrawingNumber"), "1")
               strRevisionNumber = m_CaptureCommon.GetField(myReader, ConfigurationSettings.AppSettings("Capture.Drawing.Revisionnumber"), "a")
               strSheetNumber = m_CaptureCommon.GetField(myReader, ConfigurationSettings.AppSettings("Capture.Drawing.SheetNumber"), "1")
               m_CaptureCommon.addfileAttachmentLeaves(m_datagateXMLDoc, myReader("filename").ToString, strDrawingDescription, myReader("cabfilename").ToString, strApplicationtype, strDrawingNumber, strSheetNumber, strRevisionNumber)
            End While
            myReader.Close()

            'Now delete the Attachment parent node.
            m_CaptureCommon.deletenode(m_datagateXMLDoc, "FileAttachment", 0)
            ' Planning.XML goes into the same GeneratedOutput folder as the package, which the
            ' earlier step has already created.
            m_datagateXMLDoc.Save(System.IO.Path.Combine(ConfigurationSettings.AppSettings("Capture.Storage.Location") & "\GeneratedOutput\" & r_objdatareader("serialnumber").ToString & "\", "Planning.XML"))

            ' Attachment list: the cabfilename of each archive row of the serial number, read on a
            ' separate connection, then the package CAB and Planning.XML. With three archive rows
            ' the mail carries five files.
            Dim mcollZipFilesToBeSent = New ArrayList

            Dim strSql2 = "select * from archive where [serialnumber] = ? "

            Dim m_objConnection2 As OleDbConnection
            m_objConnection2 = New OleDbConnection()
            m_objConnection2.ConnectionString = r_connstring
            m_objConnection2.Open()

            Dim Sqlcmd2 As OleDbCommand
            Sqlcmd2 = New OleDbCommand(strSql2, m_objConnection2)
            Sqlcmd2.Parameters.AddWithValue("@serialnumber", r_objdatareader("serialnumber").ToString)

            Sqlcmd2.CommandType = CommandType.Text

            Dim mreader2 As Oledbdatareader = Sqlcmd2.executereader()

            While mreader2.Read()
               mcollZipFilesToBeSent.Add(mreader2("cabfilename"))
            End While
            mreader2.Close()
            m_objConnection2.Close()

            mcollZipFilesToBeSent.Add(strFullZipPath)
            mcollZipFilesToBeSent.Add(System.IO.Path.Combine(ConfigurationSettings.AppSettings("Capture.Storage.Location") & "\GeneratedOutput\" & r_objdatareader("serialnumber").ToString & "\", "Planning.XML"))

            ' Recipient, sender and SMTP server all come from configuration, so every form is
            ' mailed to the same Capture.sendToEmail address.
            Dim serverName As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.smtpserver")
            Dim strTomailAddress As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail")
            Dim address As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.FromEmail")
            Dim strCaptureLogLoc As String = ConfigurationSettings.AppSettings("Capture.FileLocation")

            ' Any result other than RESULT_SUCESSFUL fails the submission, even though the
            ' generated files are already on disk.
            If m_CaptureCommon.send(strTomailAddress, address, "{" & r_strUID.ToString & "}", "", serverName, mcollZipFilesToBeSent) <> SMTPEMail.ClassResult.RESULT_SUCESSFUL Then
               Return False
            End If
         End If
         Return blnResult
      Catch ex As Exception
         ' Any exception, from a missing schema file to a failed query, is traced with its stack
         ' trace and becomes False.
         Tracer.Trace(ex.Message & ex.StackTrace, True, "Template Match function", False)
         Return False
      Finally
         m_objConnection.Close()
      End Try

   End Function

   ''' <summary>
   ''' Builds a SAPApplication for a replacement doors and windows form from the reader's current
   ''' row. The new object goes into m_objSAPApplication before any addDetails call, because
   ''' addDetails writes into that field. On an exception the trace is written and Nothing is
   ''' returned.
   ''' </summary>
   Public Function ReplacementDoorsAndWindowsSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
      Try
         'Read in the XDocument
         Dim strSasBuSchemaAddress As String = "SAPReplacementDoorsAndWindows1_0.xsd"
         ' The schema file is looked for in the schema folder beside the executable, while the XML
         ' property gets only the leaf name.
         Dim strSASBUfieldname As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strSasBuSchemaAddress)
         m_objSAPApplication = New SAPApplication(System.Windows.Forms.Application.StartupPath, strSASBUfieldname, "Details", "Document")
         m_objSAPApplication.XML = strSasBuSchemaAddress

         Me.m_strToAddress = CStr(ConfigurationSettings.AppSettings("Capture.sendToEmail.DoorsAndWindows"))

         ' start off by populating the object.
         addDetails("App_title", r_objdatareader)
         addDetails("APP_FORENAME", r_objdatareader)
         addDetails("APP_SURNAME", r_objdatareader)
         addDetails("APP_add1", r_objdatareader)
         addDetails("APP_add2", r_objdatareader)
         addDetails("APP_add3", r_objdatareader)
         addDetails("APP_add4", r_objdatareader)
         addDetails("APP_postcode", r_objdatareader)
         addDetails("APP_tel", r_objdatareader)
         addDetails("APP_fax", r_objdatareader)
         addDetails("APP_email", r_objdatareader)

         addDetails("Age_title", r_objdatareader)
         addDetails("Age_foreNAME", r_objdatareader)
         addDetails("Age_SURNAME", r_objdatareader)
         addDetails("age_add1", r_objdatareader)
         addDetails("age_add2", r_objdatareader)
         addDetails("age_add3", r_objdatareader)
         addDetails("age_add4", r_objdatareader)
         addDetails("age_postcode", r_objdatareader)
         addDetails("age_tel", r_objdatareader)
         addDetails("age_fax", r_objdatareader)
         addDetails("age_email", r_objdatareader)

         addDetails("loc_add1", r_objdatareader)
         addDetails("loc_add2", r_objdatareader)
         addDetails("loc_add3", r_objdatareader)
         addDetails("loc_add4", r_objdatareader)
         addDetails("loc_postcode", r_objdatareader)
         addDetails("loc_tel", r_objdatareader)
         addDetails("loc_fax", r_objdatareader)
         addDetails("loc_email", r_objdatareader)

         addDetails("work_desc", r_objdatareader)
         ' Each call copies one column into the element of the same name; a missing or empty
         ' column skips only that field and the rest continue.
         addDetails("EST_COST", r_objdatareader)
         addDetails("PLANNING_PERMISSION", r_objdatareader)
         addDetails("PLANNING_PERMISSION_NUMBER", r_objdatareader)

         addDetails("GLAZING_TYPE", r_objdatareader)
         addDetails("GLAZING_GAP", r_objdatareader)
         addDetails("GLAZING_GAP_GAS", r_objdatareader)

         Return m_objSAPApplication
      Catch ex As Exception

         Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True, "", False)
      End Try

   End Function

   ''' <summary>
   ''' Same build as the other SAP builders, for a regularisation certificate, with its own schema
   ''' file and recipient setting.
   ''' </summary>
   Public Function RegularisationCertificateSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
      Try
         'Read in the XDocument
         Dim strSasBuSchemaAddress As String = "SAPRegularisationCertificate1_0.xsd"
         Dim strSASBUfieldname As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strSasBuSchemaAddress)
         m_objSAPApplication = New SAPApplication(System.Windows.Forms.Application.StartupPath, strSASBUfieldname, "Details", "Document")
         m_objSAPApplication.XML = strSasBuSchemaAddress

         Me.m_strToAddress = CStr(ConfigurationSettings.AppSettings("Capture.sendToEmail.RegularisationCerts"))

         ' start off by populating the object.
         addDetails("App_title", r_objdatareader)
         addDetails("APP_FORENAME", r_objdatareader)
         addDetails("APP_SURNAME", r_objdatareader)
         addDetails("APP_add1", r_objdatareader)
         addDetails("APP_add2", r_objdatareader)
         addDetails("APP_add3", r_objdatareader)
         addDetails("APP_add4", r_objdatareader)
         addDetails("APP_postcode", r_objdatareader)
         addDetails("APP_tel", r_objdatareader)
         addDetails("APP_fax", r_objdatareader)
         addDetails("APP_email", r_objdatareader)

         addDetails("Age_title", r_objdatareader)
         addDetails("Age_foreNAME", r_objdatareader)
         addDetails("Age_SURNAME", r_objdatareader)
         addDetails("age_add1", r_objdatareader)
         addDetails("age_add2", r_objdatareader)
         addDetails("age_add3", r_objdatareader)
         addDetails("age_add4", r_objdatareader)
         addDetails("age_postcode", r_objdatareader)
         addDetails("age_tel", r_objdatareader)
         addDetails("age_fax", r_objdatareader)
         addDetails("age_email", r_objdatareader)

         addDetails("loc_add1", r_objdatareader)
         addDetails("loc_add2", r_objdatareader)
         addDetails("loc_add3", r_objdatareader)
         addDetails("loc_add4", r_objdatareader)
         addDetails("loc_postcode", r_objdatareader)
         addDetails("loc_tel", r_objdatareader)
         addDetails("loc_fax", r_objdatareader)
         addDetails("loc_email", r_objdatareader)

         addDetails("work_desc", r_objdatareader)
         addDetails("WORK_DATE", r_objdatareader)
         ' Where column and element names differ, the three-argument overload maps them, here
         ' PRESENTUSE to present_use.
         addDetails("PRESENTUSE", r_objdatareader, "present_use")
         addDetails("PREVIOUSUSE", r_objdatareader, "previous_use")
         addDetails("EST_COST", r_objdatareader)
         addDetails("FIREACT", r_objdatareader)
         addDetails("SERVICES_WATER", r_objdatareader)
         addDetails("SERVICES_FOUL", r_objdatareader)
         addDetails("SERVICES_SURFACE_WATER", r_objdatareader)

         Return m_objSAPApplication

      Catch ex As Exception

         Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True, "", False)
      End Try


   End Function

   ''' <summary>
   ''' Same build for a building notice, with its own schema file and recipient setting.
   ''' </summary>
   Public Function BuildingNoticeSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication

      Try
         'Read in the XDocument
         Dim strSasBuSchemaAddress As String = "SAPBuildingNotice1_0.xsd"
         Dim strSASBUfieldname As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strSasBuSchemaAddress)
         m_objSAPApplication = New SAPApplication(System.Windows.Forms.Application.StartupPath, strSASBUfieldname, "Details", "Document")
         m_objSAPApplication.XML = strSasBuSchemaAddress

         Me.m_strToAddress = CStr(ConfigurationSettings.AppSettings("Capture.sendToEmail.BuildingNotice"))

         ' start off by populating the object.
         addDetails("App_title", r_objdatareader)
         addDetails("APP_FORENAME", r_objdatareader)
         addDetails("APP_SURNAME", r_objdatareader)
         addDetails("APP_add1", r_objdatareader)
         addDetails("APP_add2", r_objdatareader)
         addDetails("APP_add3", r_objdatareader)
         addDetails("APP_add4", r_objdatareader)
         addDetails("APP_postcode", r_objdatareader)
         addDetails("APP_tel", r_objdatareader)
         addDetails("APP_fax", r_objdatareader)
         addDetails("APP_email", r_objdatareader)

         addDetails("Age_title", r_objdatareader)
         addDetails("Age_foreNAME", r_objdatareader)
         addDetails("Age_SURNAME", r_objdatareader)
         addDetails("age_add1", r_objdatareader)
         addDetails("age_add2", r_objdatareader)
         addDetails("age_add3", r_objdatareader)
         addDetails("age_add4", r_objdatareader)
         addDetails("age_postcode", r_objdatareader)
         addDetails("age_tel", r_objdatareader)
         addDetails("age_fax", r_objdatareader)
         addDetails("age_email", r_objdatareader)

         addDetails("loc_add1", r_objdatareader)
         addDetails("loc_add2", r_objdatareader)
         addDetails("loc_add3", r_objdatareader)
         addDetails("loc_add4", r_objdatareader)
         addDetails("loc_postcode", r_objdatareader)
         addDetails("loc_tel", r_objdatareader)
         addDetails("loc_fax", r_objdatareader)
         addDetails("loc_email", r_objdatareader)

         addDetails("work_desc", r_objdatareader)
         addDetails("lantac", r_objdatareader)
         ' proposeduse is written to element use and numberofstoreys to number_storeys.
         addDetails("proposeduse", r_objdatareader, "use")
         addDetails("numberofstoreys", r_objdatareader, "number_storeys")
         addDetails("commencement_date", r_objdatareader)
         addDetails("est_cost", r_objdatareader)
         addDetails("add_info", r_objdatareader)

         Return m_objSAPApplication
     Catch ex As Exception

         Tracer.Trace("Adding details to Building Notice XML object : " & ex.Message, True, "", False)
      End Try
   End Function

   ''' <summary>
   ''' Same build for a full plans submission, with its own schema file and recipient setting.
   ''' </summary>
   Public Function FullPlansSubmission(ByRef r_objDataReader As OleDbDataReader) As SAPApplication

      Try
         'Read in the XDocument

         Dim strSasBuSchemaAddress As String = "SAPFullPlansSubmission1_0.xsd"
         Dim strSASBUfieldname As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath & "\schema\", strSasBuSchemaAddress)
         m_objSAPApplication = New SAPApplication(System.Windows.Forms.Application.StartupPath, strSASBUfieldname, "Details", "Document")
         m_objSAPApplication.XML = strSasBuSchemaAddress

         Me.m_strToAddress = CStr(ConfigurationSettings.AppSettings("Capture.sendToEmail.FullPlans"))

         ' start off by populating the object.
         addDetails("App_title", r_objDataReader)
         addDetails("APP_FORENAME", r_objDataReader)
         addDetails("APP_SURNAME", r_objDataReader)
         addDetails("APP_add1", r_objDataReader)
         addDetails("APP_add2", r_objDataReader)
         addDetails("APP_add3", r_objDataReader)
         addDetails("APP_add4", r_objDataReader)
         addDetails("APP_postcode", r_objDataReader)
         addDetails("APP_tel", r_objDataReader)
         addDetails("APP_fax", r_objDataReader)
         addDetails("APP_email", r_objDataReader)

         addDetails("Age_title", r_objDataReader)
         addDetails("Age_foreNAME", r_objDataReader)
         addDetails("Age_SURNAME", r_objDataReader)
         addDetails("age_add1", r_objDataReader)
         addDetails("age_add2", r_objDataReader)
         addDetails("age_add3", r_objDataReader)
         addDetails("age_add4", r_objDataReader)
         addDetails("age_postcode", r_objDataReader)
         addDetails("age_tel", r_objDataReader)
         addDetails("age_fax", r_objDataReader)
         addDetails("age_email", r_objDataReader)

         addDetails("loc_add1", r_objDataReader)
         addDetails("loc_add2", r_objDataReader)
         addDetails("loc_add3", r_objDataReader)
         addDetails("loc_add4", r_objDataReader)
         addDetails("loc_postcode", r_objDataReader)
         addDetails("loc_tel", r_objDataReader)
         addDetails("loc_fax", r_objDataReader)
         addDetails("loc_email", r_objDataReader)

         addDetails("work_desc", r_objDataReader)
         addDetails("lantac", r_objDataReader)
         addDetails("proposeduse", r_objDataReader, "use")

         addDetails("FIREACT", r_objDataReader)
         addDetails("CONSENT", r_objDataReader)

         addDetails("est_cost", r_objDataReader)
         addDetails("add_info", r_objDataReader)
         addDetails("NEW_BUILDING", r_objDataReader)

         Return m_objSAPApplication
      Catch ex As Exception

         Tracer.Trace("Adding details to Full Plans XML object" & ex.Message, True, "", False)
      End Try


   End Function

   ''' <summary>
   ''' Copies one reader column into the element of the same name in m_objSAPApplication. Empty
   ''' values, NULL included since DBNull.ToString is empty, are skipped so the element stays unset.
   ''' Errors such as a missing column or a name the object rejects are traced and swallowed so the
   ''' other fields still get copied.
   ''' </summary>
   Private Function addDetails(ByVal v_field As String, ByRef r_objDataReader As Oledbdatareader)
      Try
         If r_objDataReader(v_field).ToString <> "" Then
            m_objSAPApplication(v_field) = r_objDataReader(v_field).ToString
         End If
      Catch ex As Exception
         Tracer.Trace("Adding " & v_field & ". Field name does not match XML field. " & ex.Message, True, "", False)
      End Try
   End Function

   ''' <summary>
   ''' Overload for a column whose element name differs, such as proposeduse to use; the same skip
   ''' and trace rules apply.
   ''' </summary>
   Private Function addDetails(ByVal v_DBfield As String, ByRef r_objDataReader As Oledbdatareader, ByRef r_xmlfield As String)
      Try
         If r_objDataReader(v_DBfield).ToString <> "" Then
            m_objSAPApplication(r_xmlfield) = r_objDataReader(v_DBfield).ToString
         End If
      Catch ex As Exception
         Tracer.Trace("Trying to add database field: " & v_DBfield & " to XML field: " & r_xmlfield & " " & ex.Message, True, "", False)
      End Try
   End Function

End Class
