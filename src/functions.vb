' Turns scanned archive records into outgoing submissions and answers lookups about them.
' PopulateTemplateIDs first stamps each archive row whose templateid is 'Unknown' with a
' configured ID, picked from its boolean "is_" columns. ProcessApplication then hands one
' caller-positioned record to ApplicationSubmission. That method fills a resolution XML from the
' rows sharing its serial number, saves it with a CAB and Planning.XML, inserts an archive row and
' mails the CABs. The four *Submission methods instead copy one reader row into a new
' SAPApplication through addDetails. They share m_objSAPApplication and m_strToAddress, and
' PopulateTemplateIDs and GetAllArchiveRecords share m_objConnection, so each call replaces what
' the last one left there.
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.IO
Imports System.Collections
Imports System.Web.HttpServerUtility
Imports System.Data
Imports System.Configuration
''' <summary>
''' One instance holds connection, XML and application state between calls, so its methods are not
''' independent of one another.
''' </summary>
Public Class functions

    ''' <summary>
    ''' Replaced by each *Submission method and written by addDetails, so addDetails only works
    ''' after one of those methods has created it.
    ''' </summary>
    Private m_objSAPApplication As SAPApplication
    ''' <summary>
    ''' Single Common helper used for all metadata lookups, XML filling, CAB-related wrapper fields
    ''' and mail sending in this class.
    ''' </summary>
    Private m_CaptureCommon As Common = New Common
    ''' <summary>
    ''' Set per form by the *Submission methods and by ApplicationSubmission from the form's
    ''' SendToEmailAddress info.
    ''' </summary>
    Private m_strToAddress As String
    '
    '' VB objects
    Private m_objConnection As OleDbConnection
    '
    '' -------------------Document templates------------
    ' The following relate to their Document Location types....reference config file
    '
    Private m_FullPlansIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Fullplans.Page1")
    ''' <summary>
    ''' These template IDs are read from appSettings once, when the instance is built, and are
    ''' Nothing for a missing key. PopulateTemplateIDs writes them into archive rows and
    ''' getTemplateType matches against them.
    ''' </summary>
    Private m_BuildingNoticeIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.BuildingNotice.Page1")
    Private m_RegularisationCertificateIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.RegularisationCertificate.Page1")
    Private m_ReplacementDandWIDPage1 As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.ReplacementDandW.Page1")
    Private m_HouseholderApplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.HouseholderApplication")
    Private m_ListedBuildingID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.ListedBuilding")
    Private m_planningapplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.PlanningApplication")
    Private m_ldc191ID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc191")
    Private m_ldc192ID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.Ldc192")
    Private m_WoodlandApplicationID As String = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.WoodlandApplication")
    ''' <summary>
    ''' Declared Object, unlike its neighbours, so passing it to populateTemplateID's String
    ''' parameter goes through VB's implicit conversion.
    ''' </summary>
    Private m_AdvertisementConsentID As Object = System.Configuration.ConfigurationSettings.AppSettings("Capture.Barcode.Planning.AdvertisementConsent")
    ''' <summary>
    ''' Reloaded from a template file on every ApplicationSubmission call, so content from a
    ''' previous record does not carry over.
    ''' </summary>
    Private m_objResolutionXMLDoc As XmlDocument = New XmlDocument
    ''' <summary>
    ''' Loaded with the form's DataSpace template only on the planning path and saved as
    ''' Planning.XML.
    ''' </summary>
    Private m_datagateXMLDoc As XmlDocument = New XmlDocument

    ''' <summary>
    ''' Result is exactly ApplicationSubmission's. That method also returns False for a record with
    ''' no planning result, so such records are traced here as failures too.
    ''' </summary>
    Public Function ProcessApplication(ByVal r_templateID As String, ByVal r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean

        ' The trace below names the UID so a failed record can be found in the log.
        If ApplicationSubmission(r_objdatareader, r_connstring, r_strUID) = True Then
            Return True
        Else
            Tracer.Trace("Failed to Process application for UID = " & r_strUID, True, "Application submission", False)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Marks one archive row, found by serial number, as picked up for SAS and stamps SAS_ToProcess
    ''' with the current time. Errors are traced, not raised.
    ''' </summary>
    Public Function UpdateSASField(ByVal v_struid As String, ByVal v_ConnectionString As String)
        Dim objConnection As OleDbConnection
        Try

            objConnection = New OleDbConnection
            objConnection.ConnectionString = v_ConnectionString
            objConnection.Open()
            ' The timestamp is a Date parameter, so no regional date text reaches the SQL. OleDb
            ' binds ? by position: the time first, then the serial number.
            Dim strSQL As String = "update archive set SAS_Status = 1, SAS_ToProcess = ? where [serialnumber] = ?"
            Dim objoledbCOmmand As New OleDbCommand(strSQL)
            objoledbCOmmand.Connection = objConnection
            objoledbCOmmand.CommandType = CommandType.Text
            ' Parameters are added in the order of the ? marks, since OleDb ignores the names.
            objoledbCOmmand.Parameters.Add("@sastoprocess", OleDbType.Date).Value = Now
            objoledbCOmmand.Parameters.AddWithValue("@serialnumber", v_struid.ToString)
            ' ExecuteNonQuery returns the number of rows changed, so 0 means no row has this
            ' serial number.
            If objoledbCOmmand.ExecuteNonQuery() = 0 Then
                MsgBox("Failed to update record " & strSQL)
            End If

        Catch ex As Exception
            Tracer.Trace("Error in Updating SAS." & ex.Message, True, "UpdateForSAS", False)
        Finally
            ' Runs whether or not the update succeeded, so the connection is released on every
            ' path that opened it.
            objConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Replaces m_objConnection with a new, unopened connection. populateTemplateID opens it on
    ''' first use, and the Finally closes it. Returns True even when Capture.Version is neither
    ''' "1.2" nor "1.3", in which case nothing is updated. A missing Capture.Version key makes
    ''' ToString throw on Nothing, which ends in the Catch with False.
    ''' </summary>
    Public Function PopulateTemplateIDs(ByVal m_strconnection As String) As Boolean

        m_objConnection = New OleDbConnection(m_strconnection)
        Try

            ' Exact string match, so a value such as "1.20" falls through both branches.
            If (ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.2") Then

                ' Each update only touches rows still marked 'Unknown', so call order decides
                ' ties. A row with both IS_fullPlans and is_buildingnotice true gets
                ' m_FullPlansIDPage1, and the building notice update no longer sees it.
                populateTemplateID("IS_fullPlans", m_FullPlansIDPage1)
                populateTemplateID("is_buildingnotice", m_BuildingNoticeIDPage1)
                populateTemplateID("is_regularisationCert", m_RegularisationCertificateIDPage1)
                populateTemplateID("is_replacementDandW", m_ReplacementDandWIDPage1)

            ElseIf (ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.3") Then
                ' populateTemplateID catches its own errors, so a bad column here does not stop
                ' the remaining updates and the method still returns True.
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
    ''' Looks up the description text for a SAS status code. Any failure, including no matching row
    ''' or a NULL description, returns the literal "Error retrieving".
    ''' </summary>
    Public Function getSASStatus(ByVal v_statusid As Integer) As String
        Dim m_oleConn As OleDb.OleDbConnection
        Try
            m_oleConn = m_CaptureCommon.MakeMetaDataConnection()
            Dim m_strSQL As String

            ' The id is an Integer, so only digits can reach the SQL text.
            m_strSQL = "select description from SAS_StatusCodes where id_statuscode = " & v_statusid
            Dim v_objcommand As OleDbCommand = New OleDbCommand(m_strSQL, m_oleConn)
            Dim v_objReader As OleDbDataReader
            Dim v_code As String
            v_objcommand.CommandType = CommandType.Text
            v_objReader = v_objcommand.ExecuteReader()
            ' The Read result is not checked. With no row, Item(0) throws and the Catch supplies
            ' the fallback.
            v_objReader.Read()
            ' Assigning a DB NULL to the String throws, which also leads to the fallback.
            v_code = v_objReader.Item(0)
            m_oleConn.Close()
            Return v_code

        Catch ex As Exception
            ' The connection may never have been assigned if MakeMetaDataConnection itself failed,
            ' hence the Nothing check.
            If Not m_oleConn Is Nothing Then m_oleConn.Close()
            Return "Error retrieving"

        End Try

    End Function


    ''' <summary>
    ''' Maps a template ID to a display name. Cases are tried top to bottom and the first match
    ''' wins. IDs matching none of the configured Building Control templates or "10001" go to the
    ''' form metadata's "nameofform" value.
    ''' </summary>
    Public Function getTemplateType(ByVal v_templateID As String) As String
        Select Case v_templateID
            ' VB string comparison treats Nothing as equal to "", so a missing config key matches
            ' an empty v_templateID.
            Case Me.m_FullPlansIDPage1
                Return "Full Plans Submission"
            Case Me.m_BuildingNoticeIDPage1
                Return "Building Notice"
            Case Me.m_RegularisationCertificateIDPage1
                Return "Regularisation Certificate"
            Case Me.m_ReplacementDandWIDPage1
                Return "Replacement Doors and Windows"
            Case "10001"
                Return "Planning Application"
            Case Else
                Return Me.m_CaptureCommon.GetApplicationFormInfo(v_templateID, "nameofform")
        End Select

    End Function
    ''' <summary>
    ''' Builds a single location string from three columns whose names come from form metadata via
    ''' configured XML element name and parentage. Column names cannot be bound as parameters, so
    ''' they are spliced into the SQL. The template ID and serial number are bound. r_dbconn serves
    ''' the name lookups, while the query runs on a fresh connection from r_objconn. Any failure
    ''' returns "".
    ''' </summary>
    Public Function getLocationInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_objconn As String, ByRef r_dbconn As OleDb.OleDbConnection)
        ' Untyped, so it is an Object and the lowercase close and dispose calls resolve through
        ' late binding.
        Dim m_objdbconnection
        Dim l1, l2, l3, locationinfo As String
        m_objdbconnection = New OleDbConnection(r_objconn)

        Try

            l1 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location1.ElementParentage"), r_templateID, r_dbconn)
            l2 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location2.ElementParentage"), r_templateID, r_dbconn)
            l3 = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.Location3.ElementParentage"), r_templateID, r_dbconn)
            Dim strSQL As String
            ' If the lookups give columns A, B and C, the select becomes A + ' ' + B + ' ' + C,
            ' aliased Location.
            strSQL = "SELECT " & l1 & "  + ' ' + " & l2 & " + ' ' + " & l3 & " as Location  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"
            Dim v_objcommand As OleDbCommand = New OleDbCommand(strSQL, m_objdbconnection)
            v_objcommand.CommandType = CommandType.Text
            ' If() turns a Nothing argument into "", so the parameter always carries a string
            ' value.
            v_objcommand.Parameters.AddWithValue("@templateid", If(r_templateID, ""))
            v_objcommand.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, ""))
            m_objdbconnection.Open()

            Dim v_objReader As OleDbDataReader
            v_objReader = v_objcommand.ExecuteReader()
            ' The Read result is not checked. A missing row makes Item(0) throw and the Catch
            ' returns "".
            v_objReader.Read()
            ' A NULL result cannot be assigned to the String, so it also ends in the Catch.
            locationinfo = v_objReader.Item(0)
            v_objReader.Close()
            m_objdbconnection.close()
            m_objdbconnection.dispose()
            Return locationinfo
        Catch
            m_objdbconnection.close()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as getLocationInfo, joining the applicant title and surname columns with a
    ''' space. "" is returned on any failure, including no row or a NULL result.
    ''' </summary>
    Public Function getapplicantInfo(ByRef r_templateID As String, ByRef r_serialnumber As String, ByRef r_connstring As String, ByRef r_dbconn As OleDb.OleDbConnection) As String
        Dim m_objdbconnection
        Dim ti, sn, applicantinfo As String
        m_objdbconnection = New OleDbConnection(r_connstring)

        Try

            ti = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantTitle.ElementParentage"), r_templateID, r_dbconn)
            sn = m_CaptureCommon.GetFldnameGivenXMLInfo(ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementName"), ConfigurationSettings.AppSettings("Capture.XMLData.ApplicantSurname.ElementParentage"), r_templateID, r_dbconn)
            Dim strSQL As String
            ' If the lookups give columns T and S, the select becomes T + ' ' + S, aliased
            ' Applicant.
            strSQL = "SELECT " & ti & " + ' ' + " & sn & " as Applicant  FROM Archive  where (  ([templateid] = ?) ) and (serialnumber = ?)"
            Dim v_objcommand As OleDbCommand = New OleDbCommand(strSQL, m_objdbconnection)
            v_objcommand.CommandType = CommandType.Text
            v_objcommand.Parameters.AddWithValue("@templateid", If(r_templateID, ""))
            v_objcommand.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, ""))
            m_objdbconnection.Open()
            Dim v_objReader As OleDbDataReader
            v_objReader = v_objcommand.ExecuteReader()
            v_objReader.Read()
            applicantinfo = v_objReader.Item(0)
            v_objReader.Close()
            m_objdbconnection.close()
            Return applicantinfo
        Catch
            m_objdbconnection.close()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sets templateid on every archive row where the given boolean column is true and templateid
    ''' is still 'Unknown'. The column name is spliced into the SQL and the new ID is bound. It uses
    ''' the shared m_objConnection and leaves it open for the next call. The caller closes it.
    ''' </summary>
    Private Function populateTemplateID(ByVal v_dbfield As String, ByVal v_templateID As String)
        Dim dataset As New DataSet
        Dim oda As System.Data.OleDb.OleDbDataAdapter

        Try
            ' v_dbfield represents the field in the metadata to search for the "is" field
            Dim strSQL As String = "update archive set templateid = ? where " & v_dbfield & " = true and templateid = 'Unknown'"
            Dim objoledbCOmmand As New OleDbCommand(strSQL)
            objoledbCOmmand.Connection = Me.m_objConnection
            ' Bound to the single ? in the SET clause.
            objoledbCOmmand.Parameters.AddWithValue("@templateid", If(v_templateID, ""))
            ' Opens only on the first call of a PopulateTemplateIDs run. Later calls reuse the
            ' open connection.
            If Me.m_objConnection.State = System.Data.ConnectionState.Closed Then
                Me.m_objConnection.Open()
            End If
            objoledbCOmmand.ExecuteNonQuery()
        Catch ex As Exception
            ' Under version 1.3 errors are swallowed without a trace.
            If (Not (System.Configuration.ConfigurationSettings.AppSettings("Capture.Version").ToString = "1.3")) Then
                Tracer.Trace("Updating " & v_dbfield & ex.Message, True, "", False)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader over every archive row with this serial number, in no guaranteed
    ''' order. It opens a new connection into m_objConnection, which must stay open while the reader
    ''' is used. The caller closes both.
    ''' </summary>
    Private Function GetAllArchiveRecords(ByRef r_serialnumber As String, ByRef r_connstring As String) As OleDbDataReader
        ' Need to retrieve all the applications details here based upon the serialnumber of the document passed through

        Dim strCommand As String = "select * from archive where serialnumber = ?"
        m_objConnection = New OleDbConnection(r_connstring)
        Dim objCommand As OleDbCommand = New OleDbCommand(strCommand, Me.m_objConnection)
        objCommand.CommandType = CommandType.Text
        objCommand.Parameters.AddWithValue("@serialnumber", If(r_serialnumber, ""))
        ' Must be open before ExecuteReader, and nothing here closes it.
        Me.m_objConnection.Open()
        Dim objadoReader As OleDbDataReader = objCommand.ExecuteReader()
        Return objadoReader
    End Function
    ''' <summary>
    ''' Names the application type from the first true flag in a fixed order. A row with both
    ''' is_listedbuilding and is_planningapplication true returns "ListedBuilding". If no flag is
    ''' true, the result is "Unknown type of application".
    ''' </summary>
    Private Function GetApplicationType(ByVal v_objdatareader As OleDbDataReader) As String
        Try
            ' A NULL flag cannot convert to Boolean, and a missing column throws too. Either goes
            ' to the Catch, after which the function ends with no Return and yields Nothing.
            If v_objdatareader("is_householder") Then Return "Householder"
            If v_objdatareader("is_advertisementconsent") Then Return "AdvertisementConsent"
            If v_objdatareader("is_listedbuilding") Then Return "ListedBuilding"
            If v_objdatareader("is_ldc191") Then Return "LDC191"
            If v_objdatareader("is_ldc192") Then Return "LDC192"
            If v_objdatareader("is_woodland") Then Return "WoodlandApplication"
            If v_objdatareader("is_planningapplication") Then Return "PlanningApplication"
            Return "Unknown type of application"
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "GetApplicationType Function", False)
            Exit Try
        End Try
    End Function
    ''' <summary>
    ''' Loads the form's resolution template and fills it from the master-template row or rows. If
    ''' that marks a planning application, it writes FullplanningProposal.XML, records it in the
    ''' archive table, packs it into a CAB, builds Planning.XML listing every file and mails all
    ''' CABs. A record with no master-template row, or whose items cannot be filled, writes and
    ''' sends nothing and returns False.
    ''' </summary>
    Private Function ApplicationSubmission(ByRef r_objdatareader As OleDbDataReader, ByRef r_connstring As String, ByRef r_strUID As String) As Boolean
        ' This function takes in the application type and serialnumber and selects the fields that need to be added to the XML
        Dim objOLEConnection As OleDbConnection

        ' Failures anywhere in the body are traced with their stack and give False. Files and the
        ' archive row written before the failure stay in place.
        Try
            Dim v_applicationType As String
            Dim planningApplication As Boolean

            ' Only PopulateGenericItems can turn this True, so without a master-template row the
            ' method ends with False.
            planningApplication = False
            ' Typed as Object, so CreateCABFile below is resolved by late binding.
            Dim mySMTP As Object = New SMTPEMail(ConfigurationSettings.AppSettings("Capture.EmailErrorLocation"), "Capture", ConfigurationSettings.AppSettings("Capture.CABARCDirectory"))

            ' Variables to retrieve the MasterTemplateID....based on TemplateID
            Dim masterDocTemplateID As Object
            Dim strDocumentTemplate As String
            ' Variables to create the resolution XML
            Dim strSerialNumber As String
            Dim strResolutionXMLTemplate As String
            Dim strDataSpaceXmlTemplate As String
            ' Variable to store the dataReader objects
            Dim objdatareader As OleDbDataReader

            ' Various Objects
            Dim objCommand As OleDbCommand
            Dim strSQL As String

            'create connection variables
            objOLEConnection = New OleDbConnection
            ' Reads the caller's current row, so r_objdatareader must already be positioned on a
            ' record.
            strSerialNumber = r_objdatareader.Item("serialnumber")
            objOLEConnection.ConnectionString = r_connstring
            ' This connection serves the archive insert and both attachment selects, and the
            ' Finally closes it.
            objOLEConnection.Open()


            ' Opens a second reader on m_objConnection over all rows sharing the serial number:
            ' the form itself plus any attached drawings.
            objdatareader = GetAllArchiveRecords(strSerialNumber, r_connstring)
            ' Rows whose templateid equals this master ID drive the XML filling and later the
            ' application-form leaves.
            masterDocTemplateID = m_CaptureCommon.GetmasterTemplateID(r_objdatareader.Item("templateid"))
            strDocumentTemplate = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "XMLDocumentTemplate")


            ' Path.Combine returns the second part alone if it is rooted, so a metadata value with
            ' a full path bypasses the schema folder.
            strResolutionXMLTemplate = Path.Combine(Application.StartupPath() + "\schema\", strDocumentTemplate)
            strDataSpaceXmlTemplate = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "DataSpaceXMLDocument")
            strDataSpaceXmlTemplate = Path.Combine(Application.StartupPath() + "\schema\", strDataSpaceXmlTemplate)

            ' Load discards whatever the shared document held from the previous record.
            m_objResolutionXMLDoc.Load(strResolutionXMLTemplate)

            ' With several master rows, each one runs PopulateGenericItems again and
            ' planningApplication keeps only the last result. For example, True then False ends as
            ' False.
            While objdatareader.Read()

                If objdatareader.Item("templateid") = masterDocTemplateID Then

                    ' Also keeps the last master row's value. With no master row it stays Nothing
                    ' for the leaf labels below.
                    v_applicationType = GetApplicationType(objdatareader)

                    If Not IsDBNull(objdatareader.Item("templateid")) Then

                        planningApplication = m_CaptureCommon.PopulateGenericItems(m_objResolutionXMLDoc, objdatareader)

                    End If

                End If
            End While
            ' The reader's connection is m_objConnection, which GetAllArchiveRecords opened.
            objdatareader.Close()
            m_objConnection.Close()
            ' Add the non-template information here...find matching serialnumaber
            m_CaptureCommon.PopulateNonTemplateInformation(m_objResolutionXMLDoc, strSerialNumber)

            If planningApplication = True Then

                ' Insert the FileAttachment leaves
                Dim strDocumentName As String
                Dim strDocumentcab As String
                strDocumentName = "FullplanningProposal.XML"
                strDocumentcab = "FullplanningProposal.CAB"
                ' Shared call on the Common class. A False result leaves before any file is
                ' written or row inserted.
                If Common.PopulateFileAttachmentLeaves(r_connstring, r_objdatareader, m_objResolutionXMLDoc, strDocumentName, v_applicationType) = False Then
                    Return False
                End If
                Dim strCurrentLocation, strCurrentCabLocation, strCABDocumentLocation, strStorageLocation As String
                strStorageLocation = ConfigurationSettings.AppSettings("Capture.Storage.Location")
                ' With storage location S and serial number 123, the folder is
                ' S\GeneratedOutput\123\, holding FullplanningProposal.XML and
                ' FullplanningProposal.CAB.
                strCurrentCabLocation = strStorageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber") + "\"
                strCurrentLocation = Path.Combine(strCurrentCabLocation, strDocumentName)
                strCABDocumentLocation = Path.Combine(strStorageLocation + "\GeneratedOutput\" + r_objdatareader.Item("serialnumber") + "\", strDocumentcab)

                ' Check that a directory exists with the serialnumber
                If Directory.Exists(strCurrentCabLocation) = False Then
                    ' CreateDirectory also creates any missing parent folders.
                    Directory.CreateDirectory(strCurrentCabLocation)
                End If
                ' Overwrites an earlier proposal file for the same serial number. It must be saved
                ' before the CAB is built from it below.
                m_objResolutionXMLDoc.Save(strCurrentLocation)
                Dim strBarCodeSQL As String
                strBarCodeSQL = "Insert into archive ([serialnumber],templateid, imagereference, filename, cabfilename, Processed, Created, SaS_status, ProcessedWhen) " & _
                "Values(?, ?, ?, ?, ?,-1,?,1,?)"


                ' Runs on objOLEConnection, opened near the top of the method.
                Dim oCommand As OleDbCommand = New OleDbCommand(strBarCodeSQL, objOLEConnection)
                oCommand.CommandType = CommandType.Text
                ' Bound by position: the seven parameters must follow the column order of the
                ' VALUES list. Created and ProcessedWhen are Date parameters, free of regional text.
                oCommand.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                oCommand.Parameters.AddWithValue("@templateid", Convert.ToString(masterDocTemplateID))
                oCommand.Parameters.AddWithValue("@imagereference", strCurrentLocation)
                oCommand.Parameters.AddWithValue("@filename", strCurrentLocation)
                oCommand.Parameters.AddWithValue("@cabfilename", strCABDocumentLocation)
                oCommand.Parameters.Add("@created", OleDbType.Date).Value = DateTime.Now
                oCommand.Parameters.Add("@processedwhen", OleDbType.Date).Value = DateTime.Now
                Dim dataReader1 As OleDbDataReader
                '' Update Archive table with record we are transferring to the gateway
                dataReader1 = oCommand.ExecuteReader()
                dataReader1.Close()
                Dim lngCABResult As Long
                ' Use the common CAB project
                lngCABResult = mySMTP.CreateCABFile(strCABDocumentLocation, strCurrentLocation)

                m_datagateXMLDoc.Load(strDataSpaceXmlTemplate)
                ' Assign members to send email
                Me.m_strToAddress = m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "SendToEmailAddress")
                ' Fills the Planning.XML wrapper with the proposal file name, the UID and the
                ' form's name and id_appform from metadata.
                m_CaptureCommon.populateWrapperFields(m_datagateXMLDoc, strDocumentName, r_objdatareader, r_strUID, m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "NameOFForm"), m_CaptureCommon.GetApplicationFormInfo(r_objdatareader.Item("templateid"), "id_appform"))

                '' Catch any other attachments here

                strSQL = "select * from archive where [serialnumber] = ? and templateid= ? "
                objCommand = New OleDbCommand(strSQL, objOLEConnection)
                objCommand.CommandType = CommandType.Text
                objCommand.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                objCommand.Parameters.AddWithValue("@templateid", Convert.ToString(masterDocTemplateID))
                Dim m_objdatareader As OleDbDataReader
                m_objdatareader = objCommand.ExecuteReader()


                Do While m_objdatareader.Read
                    ' Each row becomes an application-form leaf labelled with the type plus "
                    ' Development". For example, "Householder" gives "Householder Development".
                    m_CaptureCommon.addapplicationformLeaves(m_datagateXMLDoc, m_objdatareader("filename").ToString, v_applicationType + " Development", v_applicationType, m_objdatareader("cabfilename"))
                Loop
                m_objdatareader.Close()

                ' Every other row for the serial number, such as a scanned drawing, becomes a
                ' file-attachment leaf.
                strSQL = "select * from archive where [serialnumber] = ? and templateid<>?"

                objCommand = New OleDbCommand(strSQL, objOLEConnection)
                objCommand.CommandType = CommandType.Text
                objCommand.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                objCommand.Parameters.AddWithValue("@templateid", Convert.ToString(masterDocTemplateID))
                ' Reuses the variable only after the previous reader is closed, as the
                ' single-reader rule on objOLEConnection requires.
                m_objdatareader = objCommand.ExecuteReader()

                Do While m_objdatareader.Read
                    ''Need to get content of buttons in the drawing census
                    Dim strFilePlanDescription, strDrawingnumber, strRevision, strSheetnumber As String
                    ' Description, drawing number, revision and sheet number come from configured
                    ' fields on each drawing row.
                    strFilePlanDescription = m_CaptureCommon.GetFileDescription(m_objdatareader, ConfigurationSettings.AppSettings("Capture.Drawing.Description"))
                    strDrawingnumber = m_CaptureCommon.GetField(m_objdatareader, ConfigurationSettings.AppSettings("Capture.Drawing.DrawingNumber"), "1")
                    strRevision = m_CaptureCommon.GetField(m_objdatareader, ConfigurationSettings.AppSettings("Capture.Drawing.Revisionnumber"), "a")
                    strSheetnumber = m_CaptureCommon.GetField(m_objdatareader, ConfigurationSettings.AppSettings("Capture.Drawing.SheetNumber"), "1")
                    m_CaptureCommon.addfileAttachmentLeaves(m_datagateXMLDoc, m_objdatareader("filename").ToString, strFilePlanDescription, m_objdatareader("cabfilename").ToString, v_applicationType, strDrawingnumber, strSheetnumber, strRevision)

                Loop
                m_objdatareader.Close()
                ' Don't want to send the APPFORM_Planning marker
                m_CaptureCommon.deletenode(Me.m_datagateXMLDoc, "FileAttachment", 0)

                ' Saved beside the proposal in the same serial-number folder, before the
                ' attachment list below names it.
                m_datagateXMLDoc.Save(Path.Combine(strStorageLocation & "\GeneratedOutput\" + r_objdatareader.Item("serialnumber").ToString + "\", "Planning.XML"))


                ' Collects the CAB path of every archive row for this serial number, including the
                ' row inserted above with the proposal CAB, followed by Planning.XML.
                Dim arrs_CabFiles As ArrayList = New ArrayList
                ' Added Filepath to each of the elements on the array...
                Dim m_strcommand As String = "select * from archive where [serialnumber] = ? "
                ' A separate connection opened and closed just for gathering CAB paths.
                Dim objConnection2 As OleDbConnection = New OleDbConnection
                objConnection2.ConnectionString = r_connstring
                objConnection2.Open()
                Dim objCommand2 As OleDbCommand = New OleDbCommand(m_strcommand, objConnection2)
                objCommand2.CommandType = CommandType.Text
                objCommand2.Parameters.AddWithValue("@serialnumber", r_objdatareader.Item("serialnumber").ToString)
                Dim objdatareader2 As OleDbDataReader
                objdatareader2 = objCommand2.ExecuteReader

                Do While objdatareader2.Read

                    ' Adds each row's cabfilename as stored, in reader order.
                    arrs_CabFiles.Add(objdatareader2.Item("cabfilename"))

                Loop
                objdatareader2.Close()
                objConnection2.Close()

                ' The row inserted above already lists the proposal CAB.
                If Not arrs_CabFiles.Contains(strCABDocumentLocation) Then arrs_CabFiles.Add(strCABDocumentLocation)
                ' Planning.XML is always the last attachment.
                arrs_CabFiles.Add(Path.Combine(strStorageLocation & "\GeneratedOutput\" + r_objdatareader.Item("serialnumber").ToString + "\", "Planning.XML"))

                ' Code pick up Config Reference settings
                Dim emailserver As String = ConfigurationSettings.AppSettings("Capture.smtpserver")
                ' The recipient comes from Capture.sendToEmail, not from m_strToAddress.
                Dim sendTo As String = ConfigurationSettings.AppSettings("Capture.sendToEmail")
                Dim sendFrom As String = ConfigurationSettings.AppSettings("Capture.FromEmail")
                Dim strFileLocation As String = ConfigurationSettings.AppSettings("Capture.FileLocation")

                ' The subject is the UID in braces: UID ABC gives "{ABC}". The body is empty. Any
                ' result other than RESULT_SUCESSFUL returns False, while the saved files and
                ' inserted row remain.
                If m_CaptureCommon.send(sendTo, sendFrom, "{" + r_strUID.ToString + "}", "", emailserver, arrs_CabFiles) <> SMTPEMail.ClassResult.RESULT_SUCESSFUL Then
                    Return False
                End If

            End If

            ' True only when the whole planning path, including the mail, got this far.
            Return planningApplication

        Catch ex As Exception
            Tracer.Trace(ex.Message & ex.StackTrace, True, "Template Match function", False)
            Return False
        Finally
            ' Closes the method's own connection on every exit, including the early Return False
            ' paths.
            If Not objOLEConnection Is Nothing Then objOLEConnection.Close()
        End Try

    End Function
    '
    Public Function ReplacementDoorsAndWindowsSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        ' Builds a new SAPApplication from the doors-and-windows schema and copies one reader row
        ' into it field by field. addDetails catches its own errors, so a missing column is only
        ' traced. An exception in the setup steps is traced, and the function ends with no Return,
        ' yielding Nothing.
        Dim templateStorageLocation As String
        Dim xmlTemplate As String
        Try
            ' only the doors and windows part needs to be sorted here ....
            xmlTemplate = "SAPReplacementDoorsAndWindows1_0.xsd"
            templateStorageLocation = Path.Combine(Application.StartupPath() + "\schema\", xmlTemplate)
            ' Replaces the shared application object. It has to happen before any addDetails call,
            ' which writes to it.
            m_objSAPApplication = New SAPApplication(Application.StartupPath(), templateStorageLocation, "Details", "Document")
            m_objSAPApplication.XML = xmlTemplate
            ' Need to check that the other details are populated here....

            m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.DoorsAndWindows")

            ' Applicant Details
            addDetails("App_title", r_objdatareader)
            ' Each call copies the column of the same name into the XML field of the same name,
            ' skipping empty values.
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

            ' agent details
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

            ' location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)

            ' description
            addDetails("work_desc", r_objdatareader)
            addDetails("EST_COST", r_objdatareader)

            ' planning permission
            addDetails("PLANNING_PERMISSION", r_objdatareader)
            addDetails("PLANNING_PERMISSION_NUMBER", r_objdatareader)

            ' Information specific for ReplacementDoorsAndWindows
            addDetails("GLAZING_TYPE", r_objdatareader)
            addDetails("GLAZING_GAP", r_objdatareader)
            addDetails("GLAZING_GAP_GAS", r_objdatareader)
            Return m_objSAPApplication

        Catch ex As Exception
            Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True, "", False)
            Exit Try
        End Try

    End Function
    Public Function RegularisationCertificateSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        ' Same pattern as the doors-and-windows method, with the regularisation certificate schema
        ' and recipient key. A setup failure yields Nothing.
        Dim templateStorageLocation As String
        Dim xmlTemplate As String
        Try
            ' only the Regularisation Certificate part needs to be sorted here ....
            xmlTemplate = "SAPRegularisationCertificate1_0.xsd"
            templateStorageLocation = Path.Combine(Application.StartupPath() + "\schema\", xmlTemplate)
            m_objSAPApplication = New SAPApplication(Application.StartupPath(), templateStorageLocation, "Details", "Document")
            m_objSAPApplication.XML = xmlTemplate
            ' Need to check that the other details are populated here....

            m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.RegularisationCerts")

            ' Applicant Details
            addDetails("App_title", r_objdatareader)
            ' Same name for database column and XML field unless a third argument is given.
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
            ' agent details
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
            ' location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)
            ' description
            addDetails("work_desc", r_objdatareader)
            addDetails("WORK_DATE", r_objdatareader)
            ' The three-argument overload reads column PRESENTUSE but writes XML field
            ' present_use. PREVIOUSUSE maps to previous_use the same way.
            addDetails("PRESENTUSE", r_objdatareader, "present_use")
            addDetails("PREVIOUSUSE", r_objdatareader, "previous_use")
            addDetails("EST_COST", r_objdatareader)

            'Specific for Regularisation Certificate
            addDetails("FIREACT", r_objdatareader)
            addDetails("SERVICES_WATER", r_objdatareader)
            addDetails("SERVICES_FOUL", r_objdatareader)
            addDetails("SERVICES_SURFACE_WATER", r_objdatareader)

            Return m_objSAPApplication

        Catch ex As Exception
            Tracer.Trace("Adding details to Regularisation certificate Notice XML object" & ex.Message, True, "", False)
            Exit Try
        End Try
    End Function

    Public Function BuildingNoticeSubmission(ByRef r_objdatareader As OleDbDataReader) As SAPApplication
        ' Same pattern with the building notice schema and recipient key. A setup failure yields
        ' Nothing.
        Dim templateStorageLocation As String
        Dim xmlTemplate As String
        Try
            ' only the BuildingNotice part needs to be sorted here ....
            xmlTemplate = "SAPBuildingNotice1_0.xsd"
            templateStorageLocation = Path.Combine(Application.StartupPath() + "\schema\", xmlTemplate)
            m_objSAPApplication = New SAPApplication(Application.StartupPath(), templateStorageLocation, "Details", "Document")
            m_objSAPApplication.XML = xmlTemplate
            ' Need to check that the other details are populated here....

            m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.BuildingNotice")

            ' Applicant Details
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
            ' agent details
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
            ' location details
            addDetails("loc_add1", r_objdatareader)
            addDetails("loc_add2", r_objdatareader)
            addDetails("loc_add3", r_objdatareader)
            addDetails("loc_add4", r_objdatareader)
            addDetails("loc_postcode", r_objdatareader)
            addDetails("loc_tel", r_objdatareader)
            addDetails("loc_fax", r_objdatareader)
            addDetails("loc_email", r_objdatareader)
            ' description
            addDetails("work_desc", r_objdatareader)
            addDetails("lantac", r_objdatareader)
            ' Renamed on the way in: column proposeduse goes to XML field use, and numberofstoreys
            ' to number_storeys.
            addDetails("proposeduse", r_objdatareader, "use")
            addDetails("numberofstoreys", r_objdatareader, "number_storeys")
            addDetails("commencement_date", r_objdatareader)
            addDetails("est_cost", r_objdatareader)
            addDetails("add_info", r_objdatareader)

            Return m_objSAPApplication

        Catch ex As Exception
            Tracer.Trace("Adding details to Building Notice XML object : " & ex.Message, True, "", False)
            Exit Try
        End Try
    End Function

    ' Create and add details to Full Plans Submission
    Public Function FullPlansSubmission(ByRef r_objDataReader As OleDbDataReader) As SAPApplication
        ' Same pattern with the full plans schema and recipient key. A setup failure yields
        ' Nothing.
        Dim templateStorageLocation As String
        Dim xmlTemplate As String

        Try
            xmlTemplate = "SAPFullPlansSubmission1_0.xsd"
            templateStorageLocation = Path.Combine(Application.StartupPath() + "\schema\", xmlTemplate)
            m_objSAPApplication = New SAPApplication(Application.StartupPath(), templateStorageLocation, "Details", "Document")
            m_objSAPApplication.XML = xmlTemplate
            ' Need to check that the other details are populated here....
            m_strToAddress = System.Configuration.ConfigurationSettings.AppSettings("Capture.sendToEmail.FullPlans")

            ' Applicant Details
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


            ' agent details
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

            ' location details
            addDetails("loc_add1", r_objDataReader)
            addDetails("loc_add2", r_objDataReader)
            addDetails("loc_add3", r_objDataReader)
            addDetails("loc_add4", r_objDataReader)
            addDetails("loc_postcode", r_objDataReader)
            addDetails("loc_tel", r_objDataReader)
            addDetails("loc_fax", r_objDataReader)
            addDetails("loc_email", r_objDataReader)
            ' description
            addDetails("work_desc", r_objDataReader)
            addDetails("lantac", r_objDataReader)
            ' Column proposeduse goes to XML field use, as in the building notice.
            addDetails("proposeduse", r_objDataReader, "use")

            ' specific for Full Plans
            addDetails("FIREACT", r_objDataReader)
            addDetails("CONSENT", r_objDataReader)
            addDetails("est_cost", r_objDataReader)
            addDetails("add_info", r_objDataReader)
            addDetails("NEW_BUILDING", r_objDataReader)

            Return m_objSAPApplication


        Catch ex As Exception
            Tracer.Trace("Adding details to Full Plans XML object" & ex.Message, True, "", False)
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' Copies one column into the XML field of the same name on m_objSAPApplication. A NULL reads
    ''' as "" through ToString, so NULLs and empty values are skipped, leaving the field as the
    ''' template set it. Any exception from the read or the assignment is traced with the field name
    ''' and swallowed, so the caller keeps going.
    ''' </summary>
    Private Function addDetails(ByVal v_field As String, ByRef r_objDataReader As OleDbDataReader)
        Try
            If r_objDataReader(v_field).ToString() <> "" Then
                m_objSAPApplication(v_field) = r_objDataReader(v_field).ToString()
            End If
        Catch ex As Exception
            Tracer.Trace("Adding " & v_field & ". Field name does not match XML field. " & ex.Message, True, "", False)
        End Try
    End Function

    ''' <summary>
    ''' Like the two-argument version, but the database column and XML field names differ. Both are
    ''' named in the trace on failure.
    ''' </summary>
    Private Function addDetails(ByVal v_DBfield As String, ByRef r_objDataReader As OleDbDataReader, ByRef r_xmlfield As String)
        Try
            ' The empty check is on the database value, so an empty column never overwrites the
            ' XML field.
            If r_objDataReader(v_DBfield).ToString() <> "" Then
                m_objSAPApplication(r_xmlfield) = r_objDataReader(v_DBfield).ToString()
            End If
        Catch ex As Exception
            Tracer.Trace("Trying to add database field: " & v_DBfield & " to XML field: " & r_xmlfield & " " & ex.Message, True, "", False)
        End Try
    End Function

End Class
