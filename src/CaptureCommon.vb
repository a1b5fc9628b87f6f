' Fills an XML result document from scanned-form records and archive rows. PopulateGenericItems,
' populateWrapperFields and addDetailsPlanning look up field-to-element mappings in a metadata
' database and write each record column into the element whose ancestor names match a
' pipe-separated parentage. PopulateFileAttachmentLeaves packs each archived image into a CAB
' file, writes the CAB path back to its archive row and appends a cloned FileAttachment entry,
' while consolidate copies non-empty fld/num/mem/yn columns between archive records that share a
' serial number. Most errors are caught and passed to ResolutionError.detailedError, and the
' method falls back to False, Nothing or a fixed default instead of throwing. Readers from
' getArchiveDataSet and GetWrapperQuestions hold their own connection, so callers must close them.
Imports System.Configuration

''' <summary>
''' Extends base capture class defined in another layer
''' </summary>
''' <remarks></remarks>
Public Class CaptureCommon
    Inherits SMTPEMail


#Region "Constructors"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The base constructor gets an Errors folder under the application startup path, a fixed
        ' name string and an empty third argument; PopulateFileAttachmentLeaves passes the
        ' Capture.CABARCDirectory setting in that third position.
        MyBase.New(System.Windows.Forms.Application.StartupPath & "\Errors\", "Capture1.3", "")
    End Sub
#End Region

    ''' <summary>
    ''' Set only by send, to the full text of the last exception it caught.
    ''' </summary>
    Private errorMessage As String
    ''' <summary>
    ''' Built once per instance, with the Capture.MetaDataBase.Location setting as the data source;
    ''' MakeMetaDataConnection opens a fresh connection from it on every call.
    ''' </summary>
    Private m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")


    ''' <summary>
    ''' Writes the serial number as given into RefNum and its padded form into FormattedRefNum, each
    ''' under a Proposal parent. The two-level addDetailsdirect is used, so every matching element
    ''' is updated. Example: serial "123" gives RefNum "123" and FormattedRefNum "DC-00000123".
    ''' </summary>
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_serialnumber As String)
        'add reference number to result xml doc
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")

    End Function

    ''' <summary>
    ''' The caller's reader must already be on a row, because its templateid picks the Fields rows
    ''' and its columns supply the values. Each Fields row for any page of that template maps one
    ''' record column to an element and parentage. Returns True once all rows are processed and
    ''' False after reporting any failure.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader) As Boolean
        Dim m_dbconn As OleDb.OleDbConnection
        Try
            Dim m_strsql As String
            Dim m_objResultSet As OleDb.OleDbDataReader
            m_dbconn = MakeMetaDataConnection()
            m_strsql = "SELECT Fields.*, AppFormPages.TemplateID " & _
                        " FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage " & _
                        "WHERE (((AppFormPages.TemplateID)=?));"

            Dim m_cmdDBCommand As New OleDb.OleDbCommand(m_strsql, m_dbconn)
            m_cmdDBCommand.CommandType = CommandType.Text
            ' OLE DB binds "?" placeholders by position, so the name given here is ignored and the
            ' order of AddWithValue calls must follow the order of the placeholders in the SQL.
            m_cmdDBCommand.Parameters.AddWithValue("?", r_objDataReader("templateid"))
            m_objResultSet = m_cmdDBCommand.ExecuteReader()

            ' A field is written only when it has a scan image column name and a non-null,
            ' non-empty element name and parentage. Rows that lack any of these are passed over
            ' quietly rather than reported.
            While m_objResultSet.Read
                Dim addfield As Boolean
                addfield = True
                If IsDBNull(m_objResultSet("scanimagefieldname")) Then addfield = False
                If IsDBNull(m_objResultSet("XMLelementName")) Then
                    addfield = False
                Else
                    If Len(m_objResultSet("XMLelementName")) = 0 Then addfield = False
                End If

                If IsDBNull(m_objResultSet("xmlparentage")) Then
                    addfield = False
                Else
                    If Len(m_objResultSet("xmlparentage")) = 0 Then addfield = False
                End If

                ' addDetailsPlanning catches its own errors, so a mapping that names a column
                ' missing from the record is reported and the loop goes on to the next field.
                If addfield Then
                    addDetailsPlanning(m_objResolutionXMLDoc, m_objResultSet("scanimagefieldname"), r_objDataReader, m_objResultSet("XMLelementName"), m_objResultSet("xmlparentage"))
                End If

            End While

            m_objResultSet.Close()
            ' The Finally block closes the connection again. A second Close on an OleDbConnection
            ' has no effect, so the duplicate does no harm.
            m_dbconn.Close()
            Return True
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error in PopulateGenericItems", False)
            Return False
        Finally
            ' MakeMetaDataConnection returns Nothing when it cannot open, so this guard keeps the
            ' Finally block from throwing on top of the original failure.
            If m_dbconn IsNot Nothing Then m_dbconn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Each exit returns a ClassResult code. RESULT_ERROR_GENERAL covers a missing address or a
    ''' message that could not be built. An attachment failure passes through its own code. Any
    ''' failure during or before the actual send gives RESULT_ERROR_MESSAGE_SEND.
    ''' </summary>
    Public Overloads Function send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, ByVal v_objAttachments As System.Collections.ArrayList) As ClassResult
        Try
            Dim m_objCDOMessage As System.Web.Mail.MailMessage
            Dim m_resAttachResult As ClassResult

            ' In VB a Nothing string compares equal to "", so a missing address is rejected here
            ' as well as an empty one.
            If v_strTo = "" Then
                ResolutionError.detailedError("Email to not set", "Sending Email", False)
                send = ClassResult.RESULT_ERROR_GENERAL
                Exit Function
            End If

            If v_strFrom = "" Then
                ResolutionError.detailedError("Email from not set", "Sending Email", False)
                send = ClassResult.RESULT_ERROR_GENERAL
                Exit Function
            End If

            ' The base class builds the message for the given SMTP server. A Nothing result stops
            ' the send before any field is set.
            m_objCDOMessage = CreateBaseMailMessage(v_strSMTPServer)
            If m_objCDOMessage Is Nothing Then
                ResolutionError.detailedError("Email message not created", "Sending Email", False)
                send = ClassResult.RESULT_ERROR_GENERAL
                Exit Function
            End If

            m_objCDOMessage.To = v_strTo
            m_objCDOMessage.From = v_strFrom
            m_objCDOMessage.Subject = v_strSubject
            m_objCDOMessage.Body = v_strEMailBody

            ' Attachments are optional; passing Nothing skips them. Any result from AddAttachments
            ' other than RESULT_SUCESSFUL stops the send, and that code is returned unchanged.
            If Not v_objAttachments Is Nothing Then
                m_resAttachResult = AddAttachments(m_objCDOMessage, v_objAttachments)

                If Not m_resAttachResult = ClassResult.RESULT_SUCESSFUL Then
                    ResolutionError.detailedError("Error creating" & CStr(m_resAttachResult), "Sending Email - Adding attachment", False)
                    send = m_resAttachResult
                    Exit Function
                End If
            End If

            ' This inner Try keeps failures of the send itself apart from earlier ones. Send
            ' failures are reported along with each nested inner exception, while the outer Catch
            ' only records the text.
            Try
                System.Web.Mail.SmtpMail.Send(m_objCDOMessage)
                send = ClassResult.RESULT_SUCESSFUL
                Exit Function
            Catch ex As Exception
                errorMessage = ex.ToString
                ResolutionError.detailedError(ex.Message, "Final Sending Email", False)
                ' Reassigning ex moves one level down the chain on each pass. Every wrapped cause
                ' is written out until the innermost exception, which has no InnerException.
                While ex.InnerException IsNot Nothing
                    ResolutionError.WriteErrorOnly(ex.InnerException.ToString, "InnerException details")
                    ex = ex.InnerException
                End While
                send = ClassResult.RESULT_ERROR_MESSAGE_SEND
            End Try
        Catch ex As Exception
            errorMessage = ex.ToString
            send = ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try
    End Function

    ''' <summary>
    ''' Writes the record column v_field into the first element named v_XMLElementname whose
    ''' ancestors match the parentage. Segments run from the nearest parent outward and are compared
    ''' case-insensitively. Example: "Site|Proposal" matches an element whose parent is Site and
    ''' whose grandparent is Proposal. Empty segments are ignored, so "Site||Proposal|" behaves the
    ''' same way.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_field As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByVal v_XMLElementname As String, ByVal v_parentage As String)
        Dim m_objNode As System.Xml.XmlNode
        Dim m_objTargetNode As Xml.XmlNode
        Try
            Dim m_arrIndividualElements As Object = v_parentage.Split("|")

            Dim m_intNodeNumber As Integer
            Dim m_intLoop As Integer
            Dim m_objNodes As System.Xml.XmlNodeList

            m_objNodes = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)

            Dim m_matchfound As Boolean = True
            For m_intNodeNumber = 0 To m_objNodes.Count - 1
                m_objNode = m_objNodes.Item(m_intNodeNumber)
                ' The flag is reset for each candidate. After a mismatch the target node does not
                ' move up, and the flag is never set back to True, so that candidate is rejected
                ' whatever the later segments are.
                m_matchfound = True
                m_objTargetNode = m_objNode.ParentNode
                For m_intLoop = 0 To m_arrIndividualElements.length - 1
                    If m_arrIndividualElements(m_intLoop) <> "" Then
                        If UCase(m_objTargetNode.Name.ToString) = UCase(m_arrIndividualElements(m_intLoop)) Then
                            m_objTargetNode = m_objTargetNode.ParentNode
                        Else
                            m_matchfound = False
                        End If
                    End If
                Next

                ' Only the first candidate whose whole chain matches is used; later elements with
                ' the same name and ancestry are left alone.
                If m_matchfound Then
                    Exit For
                End If
            Next

            ' When no candidate matches, the flag ends False and nothing is written. With no
            ' element of that name at all, the flag keeps its initial True and m_objNode is
            ' Nothing, so this line throws and the Catch reports the mismatch.
            If m_matchfound Then m_objNode.InnerText = r_objDataReader(v_field).ToString

        Catch e As Exception
            ' The message names both the column and the element and parentage. This lets a wrong
            ' mapping row, or a column missing from the record, be traced back.
            ResolutionError.detailedError(e.Message, "Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try
    End Function


    ''' <summary>
    ''' Writes the value into every element named r_elementname whose parent, grandparent,
    ''' great-grandparent and great-great-grandparent names equal the given ones exactly. Names are
    ''' compared case-sensitively. Unlike addDetailsPlanning, all matches are updated, not just the
    ''' first.
    ''' </summary>
    Public Shared Overloads Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Dim m_objNode As System.Xml.XmlNode
        Dim m_objNodes As System.Xml.XmlNodeList
        Try

            m_objNodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim m_intNodeNumber As Integer
            For m_intNodeNumber = 0 To m_objNodes.Count - 1
                If m_objNodes.Item(m_intNodeNumber).ParentNode.Name.ToString = r_parentName Then
                    If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGreatGrandParentName Then
                                m_objNode = m_objNodes.Item(m_intNodeNumber)
                                m_objNode.InnerText = v_valuetoInsert.ToString
                            End If
                        End If
                    End If
                End If
            Next

        Catch e As Exception
            ResolutionError.detailedError(e.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' Same rule as the five-level overload, but it checks three ancestor levels; comparison is
    ''' still case-sensitive and every match is written.
    ''' </summary>
    Public Shared Overloads Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Dim m_objNode As System.Xml.XmlNode
        Dim m_objNodes As System.Xml.XmlNodeList
        Try
            m_objNodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim m_intNodeNumber As Integer
            For m_intNodeNumber = 0 To m_objNodes.Count - 1
                If m_objNodes.Item(m_intNodeNumber).ParentNode.Name.ToString = r_parentName Then
                    If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            m_objNode = m_objNodes.Item(m_intNodeNumber)
                            m_objNode.InnerText = v_valuetoInsert.ToString
                        End If
                    End If
                End If
            Next

        Catch e As Exception
            ResolutionError.detailedError(e.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks parent and grandparent names exactly; every matching element gets the value.
    ''' </summary>
    Public Shared Overloads Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String)
        Dim m_objNode As System.Xml.XmlNode
        Dim m_objNodes As System.Xml.XmlNodeList
        Try

            m_objNodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim m_intNodeNumber As Integer
            For m_intNodeNumber = 0 To m_objNodes.Count - 1
                If m_objNodes.Item(m_intNodeNumber).ParentNode.Name.ToString = r_parentName Then
                    If m_objNodes.Item(m_intNodeNumber).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        m_objNode = m_objNodes.Item(m_intNodeNumber)
                        m_objNode.InnerText = v_valuetoInsert.ToString
                    End If
                End If
            Next

        Catch e As Exception
            ResolutionError.detailedError(e.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' The only overload that compares names case-insensitively. It checks just the parent, so
    ''' "proposal" matches a Proposal parent, and every matching element is written.
    ''' </summary>
    Public Shared Overloads Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Dim m_objNode As System.Xml.XmlNode
        Dim m_objNodes As System.Xml.XmlNodeList

        Try
            m_objNodes = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim m_intNodeNumber As Integer
            For m_intNodeNumber = 0 To m_objNodes.Count - 1
                If UCase(m_objNodes.Item(m_intNodeNumber).ParentNode.Name.ToString) = UCase(r_parentName) Then
                    m_objNode = m_objNodes.Item(m_intNodeNumber)
                    m_objNode.InnerText = v_valuetoInsert.ToString
                End If
            Next

        Catch e As Exception
            ResolutionError.detailedError(e.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' For every archive row that shares the current record's serial number, it packs the image
    ''' into a CAB file, stores the CAB path and image path back on that row, and appends an
    ''' attachment entry to the document. It then sets the first FileName element to r_XMLFilename.
    ''' It returns True only if every row's CAB file is created; errors are shown in message boxes,
    ''' so it needs an interactive session.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByVal v_objXMLdocument As System.Xml.XmlDocument, ByRef r_XMLFilename As String, ByVal v_apptype As String) As Boolean
        Dim m_conConnection As New System.Data.OleDb.OleDbConnection
        ' Updates use this second connection because the first one stays busy with the open
        ' archive reader for the whole loop. ADO.NET does not allow another command on a
        ' connection that has an open DataReader.
        Dim m_conConnection1 As New System.Data.OleDb.OleDbConnection
        Try

            m_conConnection.ConnectionString = r_ConnString
            m_conConnection.Open()

            m_conConnection1.ConnectionString = r_ConnString

            Dim m_strsql As String = "select * from archive where [serialnumber] = ?"
            Dim m_cmdDBCommand As New System.Data.OleDb.OleDbCommand(m_strsql, m_conConnection)
            m_cmdDBCommand.CommandType = CommandType.Text
            m_cmdDBCommand.Parameters.AddWithValue("?", r_objDataReader("serialnumber").ToString)
            Dim m_objDataRecord As System.Data.OleDb.OleDbDataReader = m_cmdDBCommand.ExecuteReader()

            Dim m_objCommon As Common

            Dim m_blnCreateCABFile As Boolean
            Dim m_strImageLocation, m_memo1 As String
            ' It fills the same constructor slot that New fills with the Errors folder.
            Dim m_strEmailErrorLocation As String = ConfigurationSettings.AppSettings("Capture.EmailErrorLocation")
            Dim m_strCABARCDirectory As String = ConfigurationSettings.AppSettings("Capture.CABARCDirectory")
            ' Declared As Object, so the later calls to GetCABFileFullPath and CreateCABFile are
            ' late-bound and resolved only at run time.
            Dim m_objSmtp As Object = New SMTPEMail(m_strEmailErrorLocation, "Capture", m_strCABARCDirectory)


            Dim m_lngResult As Long
            Dim m_strCheckFileName As String
            Dim m_check_name As String
            Dim m_strarchivepath As String
            While m_objDataRecord.Read


                'Get file name of document
                m_strImageLocation = ConfigurationSettings.AppSettings("Capture.FileLocation") & m_objDataRecord("imagereference")

                ' The mem01 column becomes the attachment's Description text.
                m_memo1 = m_objDataRecord("mem01").ToString

                m_strCheckFileName = System.IO.Path.GetFileName(m_strImageLocation)
                ' The result of CheckDocumentName, reduced to its file name, becomes the
                ' attachment entry's FileName text; the CAB path goes to CABFilename.
                m_check_name = SAPApplication.CheckDocumentName(m_strCheckFileName)
                m_strarchivepath = m_objSmtp.GetCABFileFullPath(m_strImageLocation)

                If m_strImageLocation <> "" Then
                    m_lngResult = m_objSmtp.CreateCABFile(m_strarchivepath, m_strImageLocation)
                    ' Any result but success stops the whole method with False, and rows already
                    ' updated in earlier passes stay committed.
                    If m_lngResult <> ClassResult.RESULT_SUCESSFUL Then
                        MsgBox("Error creating CAB file")
                        m_blnCreateCABFile = False
                        Return False
                    Else

                        m_blnCreateCABFile = True
                    End If
                Else
                    m_blnCreateCABFile = False
                    Return False
                End If

                If m_blnCreateCABFile Then

                    ' The update connection is closed at the end of every pass, so it is reopened
                    ' here for each row.
                    If m_conConnection1.State <> ConnectionState.Open Then
                        m_conConnection1.Open()
                    End If


                    m_strsql = "update archive set cabfilename=?, filename = ? where recordid = ?"

                    Dim trans As OleDb.OleDbTransaction
                    ' The command must be given this transaction, because OLE DB refuses to run a
                    ' command on a connection with a pending local transaction unless the command
                    ' is enlisted in it.
                    trans = m_conConnection1.BeginTransaction(IsolationLevel.ReadCommitted)
                    Dim m_cmdDBCommand1 As New OleDb.OleDbCommand(m_strsql, m_conConnection1, trans)
                    m_cmdDBCommand1.CommandType = CommandType.Text
                    m_cmdDBCommand1.Parameters.AddWithValue("?", m_strarchivepath)
                    m_cmdDBCommand1.Parameters.AddWithValue("?", m_strImageLocation)
                    ' The values follow the placeholder order: CAB path, then image path, then the
                    ' row's recordid.
                    m_cmdDBCommand1.Parameters.AddWithValue("?", m_objDataRecord("recordid"))

                    Dim m_intResult As Integer
                    m_intResult = m_cmdDBCommand1.ExecuteNonQuery()

                    ' recordid is expected to pick a single row. If more than one row changes, the
                    ' update is rolled back, but the attachment entry below is still added. An
                    ' update that changes zero or one row is committed.
                    If m_intResult > 1 Then
                        trans.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        trans.Commit()
                    End If


                    m_cmdDBCommand1.Dispose()
                    m_conConnection1.Close()

                    ' A new Common object is created for each row, and the attachment entry is
                    ' appended by Common's own addfileAttachmentLeavesPP rather than this class's
                    ' method.
                    m_objCommon = New Common
                    m_objCommon.addfileAttachmentLeavesPP(v_objXMLdocument, m_check_name, m_memo1, m_strarchivepath, v_apptype)
                End If


            End While

            m_objDataRecord.Close()

            'Change the file name to the xml file in the metadata collection
            Dim m_objElement As System.Xml.XmlNode
            ' Only the first FileName element in the whole document is changed. If none exists,
            ' Item(0) returns Nothing and the next line throws, so the Catch shows the error and
            ' the method returns False.
            m_objElement = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            m_objElement.InnerText = r_XMLFilename


            m_conConnection.Close()

            ' Assigning the function name sets the result; the Finally block still runs and closes
            ' both connections before the method returns.
            PopulateFileAttachmentLeaves = True
        Catch ex As Exception
            ' The message and the source are shown in two separate boxes, and the method returns
            ' False without writing to ResolutionError.
            MsgBox(ex.Message)
            MsgBox(ex.Source)
            Return False
        Finally
            ' Closing the connection also ends its reader on the early returns.
            m_conConnection.Close()
            m_conConnection1.Close()
        End Try


    End Function


    ''' <summary>
    ''' Fills the first child of the first element named v_apptype with fixed drawing "1", revision
    ''' "a" and sheet "1", plus the given file names and description. Missing child elements are
    ''' skipped silently by addnodevalue.
    ''' </summary>
    Public Function addapplicationformLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_apptype As String, ByVal v_CabFileName As String)
        Try

            Dim m_appForms As System.Xml.XmlNode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)
            Dim m_objNode As System.Xml.XmlNode
            ' Fields are looked up as direct children of this first child, so it must be the entry
            ' element itself and not text or whitespace.
            m_objNode = m_appForms.FirstChild
            addnodevalue("FileName", m_objNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", m_objNode, v_filedescription)
            addnodevalue("CABFilename", m_objNode, System.IO.Path.GetFileName(v_CabFileName))
            addnodevalue("DrawingNumber", m_objNode, "1")
            addnodevalue("RevisionNumber", m_objNode, "a")
            addnodevalue("SheetNumber", m_objNode, "1")
            addnodevalue("AssociatedApplication", m_objNode, v_apptype)


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' SelectNodes treats the name as an XPath step, which selects direct children with exactly
    ''' that name, case-sensitively. Only the first one is set. With no match, Item(0) is Nothing
    ''' and the assignment throws into the silent Catch.
    ''' </summary>
    Private Function addnodevalue(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        Dim m_objNodes As System.Xml.XmlNodeList
        Dim m_objNode As System.Xml.XmlNode
        Try

            m_objNodes = r_node.SelectNodes(v_nodename)

            m_objNode = m_objNodes.Item(0)

            m_objNode.InnerText = v_nodevalue
        Catch
            'Do nothing - node not found i.e. the AssociatedApplication in a single xml file is not there
        End Try
    End Function

    ''' <summary>
    ''' Scans the direct children, comparing names case-insensitively, and sets only the first child
    ''' that matches. When nothing matches, the scan ends by reading a missing item, which throws
    ''' into the silent Catch, so no value is written.
    ''' </summary>
    Private Function addnodevaluePP(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        Dim m_objNodes As System.Xml.XmlNodeList
        Dim m_objNode As System.Xml.XmlNode
        Dim m_intCounter As Integer
        Try

            m_objNodes = r_node.ChildNodes
            For m_intCounter = 0 To m_objNodes.Count

                If UCase(m_objNodes.Item(m_intCounter).Name) = UCase(v_nodename) Then
                    m_objNode = m_objNodes.Item(m_intCounter)
                    m_objNode.InnerText = v_nodevalue
                    Exit For
                End If
            Next
        Catch
            'Do nothing - node not found i.e. the AssociatedApplication in a single xml file is not there
        End Try
    End Function

    ''' <summary>
    ''' r_index is zero-based over all elements of that name in document order. RemoveAll clears the
    ''' node's children and attributes before it is detached. There is no Try, so an index out of
    ''' range leaves m_objNode as Nothing and the exception reaches the caller.
    ''' </summary>
    Public Function deletenode(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim m_objNode As System.Xml.XmlNode
        m_objNode = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        m_objNode.RemoveAll()
        m_objNode.ParentNode.RemoveChild(m_objNode)

    End Function

    ''' <summary>
    ''' The first FileAttachment element in the document serves as a template. A deep copy is
    ''' appended under the first FileAttachments element and its fields are then overwritten. Any
    ''' child not set here keeps the template's text. Because the clone goes at the end, later calls
    ''' still copy the same first entry.
    ''' </summary>
    Public Function addfileAttachmentLeavesPP(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String)
        Try
            Dim m_fileattachments As System.Xml.XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            Dim m_NewNode As System.Xml.XmlNode
            Dim m_FileAttachment As System.Xml.XmlNode

            m_FileAttachment = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            ' The clone must be deep so that the child elements exist for addnodevaluePP to find
            ' and fill.
            m_NewNode = m_FileAttachment.CloneNode(True)
            m_fileattachments.AppendChild(m_NewNode)
            addnodevaluePP("FileName", m_NewNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", m_NewNode, v_filedescription)
            addnodevaluePP("CABFilename", m_NewNode, System.IO.Path.GetFileName(v_CABFileName))
            addnodevaluePP("DrawingNumber", m_NewNode, "1")
            addnodevaluePP("RevisionNumber", m_NewNode, "a")
            addnodevaluePP("SheetNumber", m_NewNode, "1")
            addnodevaluePP("AssociatedApplication", m_NewNode, v_Applicationtype)
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try
    End Function

    ''' <summary>
    ''' Same clone-and-fill steps as addfileAttachmentLeavesPP, but drawing, sheet and revision come
    ''' from the caller. It fills through addnodevalue, so child names must match exactly, including
    ''' case.
    ''' </summary>
    Public Function addfileAttachmentLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String, ByVal v_DrawingNumber As String, ByVal v_SheetNumber As String, ByVal v_RevisionNumber As String)
        Try
            Dim m_fileattachments As System.Xml.XmlNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            Dim m_NewNode As System.Xml.XmlNode
            Dim m_FileAttachment As System.Xml.XmlNode

            m_FileAttachment = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            m_NewNode = m_FileAttachment.CloneNode(True)
            m_fileattachments.AppendChild(m_NewNode)

            addnodevalue("FileName", m_NewNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", m_NewNode, v_filedescription)
            addnodevalue("CABFilename", m_NewNode, System.IO.Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", m_NewNode, v_DrawingNumber)
            addnodevalue("RevisionNumber", m_NewNode, v_RevisionNumber)
            addnodevalue("SheetNumber", m_NewNode, v_SheetNumber)
            addnodevalue("AssociatedApplication", m_NewNode, v_Applicationtype)

        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' Left-pads with zeros to eight characters and adds the DC- prefix. For example, "4521" gives
    ''' "DC-00004521". A serial of eight or more characters is kept whole, so "123456789" gives
    ''' "DC-123456789".
    ''' </summary>
    Private Function formatRefNo(ByVal v_serialnumber) As String

        formatRefNo = "DC-" & v_serialnumber.padleft(8, "0")
    End Function

    ''' <summary>
    ''' Sets fixed file-entry values under ProposalXML, the serial and formatted reference and the
    ''' form name under DSPlanningPortalProposal1_1, and then copies one column for each wrapper
    ''' question of the form. A single Catch covers every step, so the first failure skips all steps
    ''' that follow.
    ''' </summary>
    Public Function populateWrapperFields(ByRef XMLDoc As System.Xml.XmlDocument, ByRef XMLFileName As String, ByRef r_objDataReader As System.Data.OleDb.OleDbDataReader, ByRef r_strUID As String, ByRef r_nameofform As String, ByRef r_appformid As String)
        Try
            Dim formattedRefNo As String


            'add file name to result xml doc
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            'CABFilename
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            'DrawingNumber
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            'RevisionNumber
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            'SheetNumber
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            'Description
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")


            'add reference number to result xml doc
            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            'add formatted reference number to result xml doc
            formattedRefNo = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, formattedRefNo, "FormattedRefNum", "DSPlanningPortalProposal1_1")

            'add name of form number to result xml doc - currently this uses the application form.
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            ' Description also appears under ProposalXML; the parent name given to
            ' addDetailsdirect keeps the two apart.
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")

            Dim m_objWrapperFields As OleDb.OleDbDataReader
            ' The string r_appformid is converted to Integer for this call, so a non-numeric value
            ' throws into the Catch. GetWrapperQuestions returns Nothing on failure, which makes
            ' the Read below throw into the same Catch.
            m_objWrapperFields = GetWrapperQuestions(r_appformid)

            While m_objWrapperFields.Read
                ' Unlike PopulateGenericItems, mapping rows are not checked for null or empty
                ' names here. Each one goes straight to addDetailsPlanning, which reports its own
                ' failures.
                addDetailsPlanning(XMLDoc, m_objWrapperFields("ScanImageFieldName"), r_objDataReader, m_objWrapperFields("XMLelementName"), m_objWrapperFields("XMLParentage"))
            End While
            m_objWrapperFields.Close()
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Populating Wrapper Fields", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the column's value as a string. It falls back to v_DefaultValue when the value is
    ''' DBNull or when the read fails, for example when the reader has no column with that name.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDb.OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String

        Try
            If IsDBNull(v_objdatareader(v_field)) Then
                GetField = v_DefaultValue
            Else
                GetField = v_objdatareader(v_field)
            End If
        Catch
            GetField = v_DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Reading templateID first means a record without that column goes to the outer Catch, which
    ''' reports it and returns Nothing. A DBNull description gives "". A missing description column
    ''' leaves the result as Nothing, because the inner Catch does nothing.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDb.OleDbDataReader, Optional ByVal v_fieldname As String = "description")
        Dim v_filedescription As String
        Try
            Dim v_templateID As String = v_objdatareader("templateID")

            Try
                If IsDBNull(v_objdatareader(v_fieldname)) Then
                    v_filedescription = ""
                Else
                    v_filedescription = v_objdatareader(v_fieldname)
                End If
            Catch

            End Try

            Return v_filedescription


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting File attachment description", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the r_fieldname column of the application form that owns the page with this template
    ''' ID. The column name is joined into the SQL text, because a parameter can only stand for a
    ''' value. If no row comes back, reading column 0 throws, the error is reported and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim m_dbConn As OleDb.OleDbConnection
        Try
            m_dbConn = MakeMetaDataConnection()
            ' The subquery is compared with =, so it must yield at most one appformpages row for
            ' the template.
            Dim m_strsql As String = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"


            Dim m_MetaDataDataReader As OleDb.OleDbDataReader
            Dim m_results As String
            Dim m_objcommandDB As New OleDb.OleDbCommand(m_strsql, m_dbConn)
            m_objcommandDB.CommandType = CommandType.Text
            m_objcommandDB.Parameters.AddWithValue("?", r_templateID)
            m_MetaDataDataReader = m_objcommandDB.ExecuteReader
            m_MetaDataDataReader.Read()
            m_results = m_MetaDataDataReader(0)
            m_dbConn.Close()
            Return m_results
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting application form information", False)
        Finally
            If m_dbConn IsNot Nothing Then m_dbConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the template ID of page 1 of the application form that owns r_templateID, so any
    ''' page's template maps to the first page's. When no row is found it returns "10001"; when the
    ''' query fails it reports the error and returns Nothing.
    ''' </summary>
    Public Function GetmasterTemplateID(ByRef r_templateID As Object) As String
        Dim m_dbConn As OleDb.OleDbConnection
        Try
            m_dbConn = MakeMetaDataConnection()
            Dim m_MetaDataDataReader As OleDb.OleDbDataReader
            Dim m_strsql As String = "select templateid from appformpages where id_appform = (select id_appform from appformpages where templateid=?) and pagenumber='1'"
            Dim m_objcommandDB As New OleDb.OleDbCommand(m_strsql, m_dbConn)
            m_objcommandDB.CommandType = CommandType.Text
            m_objcommandDB.Parameters.AddWithValue("?", CStr(r_templateID))
            m_MetaDataDataReader = m_objcommandDB.ExecuteReader
            m_MetaDataDataReader.Read()
            ' HasRows tells whether the result had any rows, whatever Read returned. A missing row
            ' therefore takes the default branch rather than reading column 0.
            If m_MetaDataDataReader.HasRows Then
                ' The value is taken before the Finally block closes the connection, so returning
                ' straight from the reader is valid here.
                Return m_MetaDataDataReader(0)
            Else
                Return "10001"
            End If


        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting master Template ID", False)
        Finally
            If m_dbConn IsNot Nothing Then m_dbConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' For each configured template ID, takes the archive records of that template with
    ''' consolidated = 0. It then finds records with the same serial number but a different
    ''' template, and copies their non-empty data columns onto the main record. Every query and
    ''' update opens its own connection through getArchiveDataSet. One Catch surrounds everything,
    ''' so the first failure ends all remaining templates.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String)
        'For each form type you need to look for documents without the checkbox ticked.
        'You then check for matching forms with the same serial number but different forms and consolidate the two

        Dim m_arrTemplateID As Object
        ' Template IDs are separated by a double pipe; for example, "A||B" yields two IDs, A and
        ' B.
        m_arrTemplateID = Split(ConfigurationSettings.AppSettings("Capture.templateIDs"), "||")
        Try
            Dim counter As Integer
            For counter = 0 To m_arrTemplateID.length - 1
                Dim m_strTemplateID As String = m_arrTemplateID(counter)
                Dim m_objMainField As OleDb.OleDbDataReader
                Dim m_strsql As String = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"
                m_objMainField = getArchiveDataSet(m_strsql, m_strconnection, m_strTemplateID.ToString)
                While m_objMainField.Read
                    'check for other documents with the same serial number
                    m_strsql = "select * from archive where serialnumber = ? and templateid <> ?"

                    Dim m_objSecondaryField As OleDb.OleDbDataReader
                    Dim updatesql As String
                    ' The values follow the placeholder order: the main record's serial number,
                    ' then the template to exclude.
                    m_objSecondaryField = getArchiveDataSet(m_strsql, m_strconnection, m_objMainField("serialnumber").ToString, m_strTemplateID.ToString)
                    While m_objSecondaryField.Read
                        updatesql = "select * from archive where recordid = ?"
                        Dim objTargetField As OleDb.OleDbDataReader
                        Dim lblnupdate As Boolean
                        ' The chosen row is read again by recordid through a reader of its own.
                        ' The result of Read is not checked, so the row must still exist.
                        objTargetField = getArchiveDataSet(updatesql, m_strconnection, m_objSecondaryField("recordid"))
                        objTargetField.Read()
                        Dim i As Integer
                        For i = 0 To objTargetField.FieldCount - 1

                            Dim l_fldname As String
                            l_fldname = objTargetField.GetName(i)
                            If checkfieldname(l_fldname) Then
                                If Not IsDBNull(objTargetField(i)) Then
                                    lblnupdate = True
                                    ' A NUM column that holds 0 counts as empty and is not copied.
                                    ' Example: a secondary row with fld3 = "x" and num2 = 0 sets
                                    ' fld3 to "x" on the main record and leaves its num2 as it
                                    ' was. AndAlso ensures only NUM-prefixed columns are compared
                                    ' with zero.
                                    If (UCase(Left(l_fldname, 3)) = "NUM" AndAlso objTargetField(i) = 0) Then lblnupdate = False
                                    If lblnupdate Then
                                        ' The column name comes from the reader's own schema and
                                        ' is joined into the SQL. The new value and the main
                                        ' record's recordid are bound as parameters.
                                        updatesql = "update archive set " & l_fldname & " = ? where recordid = ?"
                                        ' getArchiveDataSet runs the UPDATE through ExecuteReader.
                                        ' Closing the returned reader at once releases the
                                        ' connection it opened.
                                        getArchiveDataSet(updatesql, m_strconnection, objTargetField(i), m_objMainField("recordid")).Close()
                                    End If
                                End If
                            End If
                        Next
                        objTargetField.Close()
                    End While
                    m_objSecondaryField.Close()

                End While
                m_objMainField.Close()

            Next
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "consolidating fields", False)
        End Try
    End Function

    ''' <summary>
    ''' DBNull gives False, and a Double gives False only when it is zero. For any other type the
    ''' function reaches its end without a Return, so the Boolean result is False.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As System.Type, ByRef r_value As String) As Boolean
        Dim s_value As String
        s_value = UCase(r_type.FullName)

        If s_value = "SYSTEM.DBNULL" Then
            Return False
        ElseIf s_value = "SYSTEM.DOUBLE" Then
            If CDbl(r_value) = 0 Then
                Return False
            Else
                Return True
            End If
        Else
        End If
    End Function

    ''' <summary>
    ''' Decides which columns consolidate may copy: names starting with FLD, NUM or MEM, or with YN,
    ''' in any case. For example, "fld12" and "Yn1" pass, while "recordid" and "serialnumber" do
    ''' not.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        Try
            Dim checkfld As String
            Dim checkyn As String
            ' Left returns the whole string when it is shorter than the count asked for, so a
            ' two-letter name such as "yn" is still tested correctly.
            checkfld = UCase(Left(r_fldname, 3))
            checkyn = UCase(Left(r_fldname, 2))
            If checkfld = "FLD" Or checkfld = "NUM" Or checkfld = "MEM" Or checkyn = "YN" Then
                checkfieldname = True
            Else
                checkfieldname = False
            End If
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Performing field name check", False)
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller has already opened and still owns. Parameters are bound in
    ''' the order given. The caller must close the reader, and the method returns Nothing if the
    ''' command fails.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As System.Data.OleDb.OleDbConnection, ByVal ParamArray r_parameters() As Object) As OleDb.OleDbDataReader
        Dim m_objResultSet As OleDb.OleDbDataReader
        Try
            Dim m_cmdDBCommand As New OleDb.OleDbCommand(r_strsql, r_dbconn)
            m_cmdDBCommand.CommandType = CommandType.Text
            For Each m_objParameter As Object In r_parameters
                m_cmdDBCommand.Parameters.AddWithValue("?", m_objParameter)
            Next
            m_objResultSet = m_cmdDBCommand.ExecuteReader()
            Return m_objResultSet
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against metadata", False)
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection from the given string on every call and binds the parameters in
    ''' order. If opening or running fails, the error is reported and Nothing is returned, so the
    ''' caller's next Read throws.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, ByVal ParamArray r_parameters() As Object) As OleDb.OleDbDataReader
        Dim m_objResultSet As OleDb.OleDbDataReader
        Dim m_dbconn As OleDb.OleDbConnection
        Try
            m_dbconn = MakeArchiveDataConnection(r_connstring)
            Dim m_cmdDBCommand As New OleDb.OleDbCommand(r_strsql, m_dbconn)
            m_cmdDBCommand.CommandType = CommandType.Text
            For Each m_objParameter As Object In r_parameters
                m_cmdDBCommand.Parameters.AddWithValue("?", m_objParameter)
            Next
            ' Closing the returned reader closes its connection.
            m_objResultSet = m_cmdDBCommand.ExecuteReader(CommandBehavior.CloseConnection)

            Return m_objResultSet
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Carrying out SQL action against archive database", False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike PopulateGenericItems, this joins to XMLdocFields, so element name and parentage come
    ''' from that table. It covers every page of the application form. The ID is an Integer, so it
    ''' is joined into the SQL as plain digits.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDb.OleDbDataReader
        Dim m_dbconn As OleDb.OleDbConnection
        Dim m_strsql As String
        Dim m_objResultSet As OleDb.OleDbDataReader

        Try
            m_dbconn = MakeMetaDataConnection()
            m_strsql = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage " & _
            " FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField" & _
                        " WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"

            ' Closing the returned reader closes this connection.
            m_objResultSet = New OleDb.OleDbCommand(m_strsql, m_dbconn).ExecuteReader(CommandBehavior.CloseConnection)
            Return m_objResultSet

        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Getting Wrapper Questions", False)
        End Try
    End Function

    'Make meta data access connection with GENERIC connection string
    Public Function MakeMetaDataConnection() As OleDb.OleDbConnection
        Dim m_dbconn As OleDb.OleDbConnection
        Try
            ' Returns an open connection that the caller must close. On failure the message
            ' includes the connection string, and Nothing is returned.
            m_dbconn = New OleDb.OleDbConnection(m_strMetaDataConnString) 'GENERIC
            m_dbconn.Open()

            Return m_dbconn
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message & ex.StackTrace, "Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")", False)
        End Try
    End Function
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDb.OleDbConnection
        Dim m_dbconn As OleDb.OleDbConnection
        Try
            ' Opens a connection from the caller's string rather than the metadata one, returning
            ' Nothing after reporting any failure.
            m_dbconn = New OleDb.OleDbConnection(r_connstring)
            m_dbconn.Open()

            Return m_dbconn
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error Connecting to MetaData Database (with supplied connection string) ", False)
        End Try
    End Function

    ''' <summary>
    ''' Finds the scan image column mapped to an element and parentage on the given template, using
    ''' the caller's open connection. It returns "description" when no mapping row exists and "fld1"
    ''' when the lookup throws.
    ''' </summary>
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As OleDb.OleDbConnection) As String
        Try
            Dim m_objResults As OleDb.OleDbDataReader
            Dim m_outputfield As String
            Dim m_strsql As String
            Try
                m_strsql = "select scanimagefieldname from fields " & _
                            " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                            " where templateid = ? and  xmlelementname = ? and xmlparentage = ?"
                ' The integer is bound as a string and compared with templateid; element name and
                ' parentage follow in placeholder order.
                m_objResults = getMetaDataSet(m_strsql, r_dbconn, CStr(v_idappform), v_XMLelementName, v_XMLParentage)
                m_objResults.Read()
                ' Only the first row's value is used if several mappings match; the reader is
                ' closed on both branches, while the connection stays open for the caller.
                If m_objResults.HasRows Then
                    m_outputfield = m_objResults(0)
                    m_objResults.Close()
                    Return m_outputfield
                Else
                    m_objResults.Close()
                    Return "description"
                End If


            Catch ex As Exception
                Return "fld1"
            End Try

        Finally
        End Try
    End Function

End Class
