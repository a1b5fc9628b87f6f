' Fills an XML proposal document from a Jet metadata database and an archive database, packages
' scanned images into CAB files, merges field values across templates that share a serial number,
' and sends e-mail through the SMTPEMail base class. Values reach the document through
' addDetailsdirect, which matches an element by the exact names of its ancestors, and
' addDetailsPlanning, which does the same from a pipe-separated parentage string held in the
' metadata tables. Attachment entries are made by cloning the first FileAttachment element under
' the first FileAttachments element and overwriting the clone's leaves. The connection and reader
' helpers hand back open objects that the caller must close. Most errors are traced through Tracer
' and swallowed, so callers see failure only as False, an error code or Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
''' <summary>
''' Inherits SMTPEMail, so send can call CreateBaseMailMessage and AddAttachments directly, and it
''' uses the inherited ClassResult codes as its return values.
''' </summary>
Public Class Common
    Inherits SMTPEMail

    Public Sub New()
        ' Passes the base class a folder named Errors under the application's startup directory,
        ' with a trailing backslash, plus the two fixed strings shown.
        ' PopulateFileAttachmentLeaves builds its own SMTPEMail from configuration settings rather
        ' than using this one.
        MyBase.New(System.Windows.Forms.Application.StartupPath & "\" & "Errors" & "\", _
            "Capture1.3", "")
    End Sub
    ''' <summary>
    ''' Holds the full text of the last exception caught in send. Only send's catch blocks write it,
    ''' and a later successful send does not clear it.
    ''' </summary>
    Private errorMessage As String
    ''' <summary>
    ''' Built when each instance is created, from the Capture.MetaDataBase.Location app setting.
    ''' MakeMetaDataConnection opens a new Jet connection with it on every call.
    ''' </summary>
    Private m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;" & _
        "Data Source=" & ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")
    ''' <summary>
    ''' Writes the raw serial number into RefNum and the formatted one into FormattedRefNum, under
    ''' any parent named Proposal (matched without regard to case). Example: serial 123 gives RefNum
    ''' 123 and FormattedRefNum DC-00000123.
    ''' </summary>
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, _
            ByVal v_serialnumber As String)
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")
    End Function
    ''' <summary>
    ''' Writes every mapped field of the caller's current template into the document. The caller's
    ''' reader must be positioned on a row that has a templateid column and each scan image column
    ''' the metadata names. Returns True once all rows are processed and False if anything throws. A
    ''' failure partway through leaves the values already written in the document.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As System.Xml.XmlDocument, ByRef r_objDataReader As OleDbDataReader) As Boolean
        'Responsible for populating the Generic Wrapper Fields
        Dim v_bool As Boolean

        Try
            Dim v_conn As OleDb.OleDbConnection = MakeMetaDataConnection()
            ' Fetches every field defined on any page that carries this template ID, with its XML
            ' mapping columns.
            Dim v_strSQL As String = "SELECT Fields.*, AppFormPages.TemplateID " & _
            " FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage" & _
            " WHERE (((AppFormPages.TemplateID)=?));"
            Dim v_dbcommand As New OleDbCommand(v_strSQL, v_conn)
            v_dbcommand.CommandType = CommandType.Text
            ' OleDb binds parameters by position, so the name given here does not matter; only the
            ' single ? in the WHERE clause receives it.
            v_dbcommand.Parameters.AddWithValue("@templateid", r_objDataReader("templateid").ToString)
            Dim v_objdatareader As OleDbDataReader = v_dbcommand.ExecuteReader()


            Dim v_boolAddItem As Boolean
            While v_objdatareader.Read
                'Determine whether to add the item or not
                v_boolAddItem = True

                ' A row is written only if it names a scan image column and has a non-empty
                ' element name and a non-empty parentage. Any one missing value skips the row
                ' rather than failing the whole pass.
                If IsDBNull(v_objdatareader("scanimagefieldname")) Then
                    v_boolAddItem = False
                End If
                'Test #1: is the XML element name set for the field
                If IsDBNull(v_objdatareader("XMLelementName")) Then
                    v_boolAddItem = False
                Else
                    If Len(v_objdatareader("XMLelementName")) = 0 Then
                        v_boolAddItem = False
                    End If
                End If


                'Test #2: is the XML parentage set for the field
                If IsDBNull(v_objdatareader("xmlparentage")) Then
                    v_boolAddItem = False
                Else
                    If Len(v_objdatareader("xmlparentage")) = 0 Then
                        v_boolAddItem = False
                    End If
                End If

                ' Example: a row with scan image field fld12, element Name and parentage
                ' Applicant|Proposal copies the reader's fld12 value into the first Name element
                ' whose parent is Applicant and whose grandparent is Proposal.
                If v_boolAddItem Then
                    addDetailsPlanning(m_objResolutionXMLDoc, v_objdatareader("scanimagefieldname"), r_objDataReader, _
                        v_objdatareader("XMLelementName"), v_objdatareader("xmlparentage"))
                End If

            End While
            ' The metadata connection is opened by MakeMetaDataConnection and is closed here on
            ' the success path.
            v_objdatareader.Close()
            v_conn.Close()
            v_bool = True
        Catch ex As System.Exception
            Tracer.Trace("Error in PopulateGenericItems" & ex.Message, True, "", False)
            v_bool = False
        End Try
        Return v_bool
    End Function
    ''' <summary>
    ''' Checks the addresses, asks the base class for a base message for the given SMTP server,
    ''' fills in the header and body, adds any attachments and sends. Each failure is reported as a
    ''' ClassResult code rather than an exception.
    ''' </summary>
    Public Function send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, _
        ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, _
        ByVal v_objAttachments As ArrayList) As SMTPEMail.ClassResult

        Try
            ' An empty To or From address is rejected before any message object is created.
            If v_strTo = "" Then
                Tracer.Trace("Email to not set", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If
            If v_strFrom = "" Then
                Tracer.Trace("Email from not set", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If


            'Start off by creating the base message to be sent
            Dim m_objCDOMailMessage As System.Web.Mail.MailMessage
            m_objCDOMailMessage = CreateBaseMailMessage(v_strSMTPServer)
            ' Nothing from CreateBaseMailMessage is treated as a general error, not a send error.
            If m_objCDOMailMessage Is Nothing Then
                Tracer.Trace("Email message not created", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If


            'All settings to and from have been resolved go ahead and create the base mail message
            m_objCDOMailMessage.To = v_strTo
            m_objCDOMailMessage.From = v_strFrom
            m_objCDOMailMessage.Subject = v_strSubject
            m_objCDOMailMessage.Body = v_strEMailBody

            'Add attachments if required
            If Not (v_objAttachments Is Nothing) Then
                Dim v_result As ClassResult
                v_result = AddAttachments(m_objCDOMailMessage, v_objAttachments)
                If Not (v_result = ClassResult.RESULT_SUCESSFUL) Then
                    Tracer.Trace("Sending Email - Adding attachment""Error creating" & v_result, True, "", False)
                    Return v_result
                End If
            End If

            'Send the e-mail message
            Try
                ' Sends through the System.Web.Mail SmtpMail class.
                System.Web.Mail.SmtpMail.Send(m_objCDOMailMessage)
                Return ClassResult.RESULT_SUCESSFUL
            Catch e1 As Exception
                errorMessage = e1.ToString()
                Tracer.Trace("Final Sending Email" & e1.Message, True, "", False)
                ' Walks the whole InnerException chain, tracing each level.
                While Not e1.InnerException Is Nothing
                    Tracer.Trace("InnerException details" & e1.InnerException.ToString(), True, "", False)
                    e1 = e1.InnerException
                End While
                Return ClassResult.RESULT_ERROR_MESSAGE_SEND
            End Try
        Catch e As Exception
            ' Anything thrown while building the message also maps to RESULT_ERROR_MESSAGE_SEND,
            ' so the caller cannot tell a build failure from a send failure by the code alone.
            errorMessage = e.ToString()
            Return ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try
    End Function
    ''' <summary>
    ''' Finds the first element named v_XMLElementname whose ancestors match the pipe-separated
    ''' parentage, and sets its text to the named column of r_objDataReader. Only that first match
    ''' is written.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, _
            ByVal v_field As String, ByRef r_objDataReader As OleDbDataReader, ByVal v_XMLElementname As String, _
            ByVal v_parentage As String)
        Try
            ' Empty segments are ignored by the loop below, so a leading or trailing pipe, or a
            ' doubled one, has no effect on matching.
            Dim p_array As Object = v_parentage.Split("|")

            'add nodes
            Dim m_objAojNodeList As System.Xml.XmlNodeList
            Dim m_objAojNode As System.Xml.XmlNode
            Dim m_objAojParentNode As System.Xml.XmlNode

            m_objAojNodeList = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)
            Dim v_counter As Integer
            Dim v_boolfound As Boolean = True
            ' Tries each element with the target name in document order and stops at the first one
            ' whose ancestor chain matches.
            For v_counter = 0 To (m_objAojNodeList.Count - 1)
                m_objAojNode = m_objAojNodeList.Item(v_counter)
                v_boolfound = True

                m_objAojParentNode = m_objAojNode.ParentNode

                Dim v_secondcounter As Integer
                ' Segment 0 is compared with the immediate parent, segment 1 with the grandparent,
                ' and so on, ignoring case. Example: with parentage A|B, the element's parent must
                ' be named a or A and its grandparent b or B. A mismatch does not move up the
                ' tree, so every later segment is then compared with that same ancestor; the flag
                ' stays False either way.
                For v_secondcounter = 0 To p_array.length - 1
                    If p_array(v_secondcounter) <> "" Then
                        If UCase(m_objAojParentNode.Name.ToString) = UCase(p_array(v_secondcounter)) Then
                            m_objAojParentNode = m_objAojParentNode.ParentNode
                        Else
                            v_boolfound = False
                        End If
                    End If
                Next

                If v_boolfound Then
                    Exit For
                End If
            Next
            ' After the loop, the flag reflects the last element tried. If no element matched,
            ' nothing is written.
            If v_boolfound Then
                m_objAojNode.InnerText = r_objDataReader.Item(v_field).ToString

            End If
        Catch e As Exception
            ' The trace names the column and the XML target, so a mismatch between the metadata
            ' and the document can be found from the log.
            Tracer.Trace(e.Message, True, "Adding " & v_field & ". Field name (" & v_field & _
                ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try

    End Function
    ''' <summary>
    ''' Sets the text of every element named r_elementname whose parent, grandparent,
    ''' great-grandparent and great-great-grandparent have exactly the given names; case must match.
    ''' All matching elements are written, not just the first.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, _
        ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, _
        ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Try
            'add nodes
            Dim m_objAojNodeList As System.Xml.XmlNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim v_counter As Integer
            For v_counter = 0 To (m_objAojNodeList.Count - 1)
                ' Each level is tested only after the level below it has matched, so the
                ' ParentNode chain is walked no further than needed.
                If m_objAojNodeList.Item(v_counter).ParentNode.Name.ToString = r_parentName Then
                    If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGreatGrandParentName Then
                                Dim v_node As System.Xml.XmlNode = m_objAojNodeList.Item(v_counter)
                                v_node.InnerText = v_valuetoInsert.ToString
                            End If
                        End If
                    End If
                End If
            Next
        Catch p_exception As Exception
            Tracer.Trace(p_exception.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function
    ''' <summary>
    ''' Does the same as the overload above but checks three ancestor levels. Names must match
    ''' exactly, including case, and every matching element is written.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, _
       ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, _
       ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Try
            'add nodes
            Dim m_objAojNodeList As System.Xml.XmlNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim v_counter As Integer
            For v_counter = 0 To (m_objAojNodeList.Count - 1)
                If m_objAojNodeList.Item(v_counter).ParentNode.Name.ToString = r_parentName Then
                    If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            Dim v_node As System.Xml.XmlNode = m_objAojNodeList.Item(v_counter)
                            v_node.InnerText = v_valuetoInsert.ToString
                        End If
                    End If
                End If
            Next
        Catch p_exception As Exception
            Tracer.Trace(p_exception.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function
    ''' <summary>
    ''' Does the same but checks only the parent and grandparent names, exactly and
    ''' case-sensitively. All matching elements are written.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, _
        ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, _
        ByRef r_grandParentName As String)
        Try
            'add nodes
            Dim m_objAojNodeList As System.Xml.XmlNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim v_counter As Integer
            For v_counter = 0 To (m_objAojNodeList.Count - 1)
                If m_objAojNodeList.Item(v_counter).ParentNode.Name.ToString = r_parentName Then
                    If m_objAojNodeList.Item(v_counter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        Dim v_node As System.Xml.XmlNode = m_objAojNodeList.Item(v_counter)
                        v_node.InnerText = v_valuetoInsert.ToString
                    End If
                End If
            Next
        Catch p_exception As Exception
            Tracer.Trace(p_exception.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function
    ''' <summary>
    ''' The parent-only overload, and the only one that compares the parent name without regard to
    ''' case. For example, parent Proposal also matches an element named PROPOSAL. Every element
    ''' with that name under such a parent is written.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As System.Xml.XmlDocument, _
        ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Try
            'add nodes
            Dim m_objAojNodeList As System.Xml.XmlNodeList = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)
            Dim v_counter As Integer
            For v_counter = 0 To (m_objAojNodeList.Count - 1)
                If UCase(m_objAojNodeList.Item(v_counter).ParentNode.Name.ToString) = UCase(r_parentName) Then
                    Dim v_node As System.Xml.XmlNode = m_objAojNodeList.Item(v_counter)
                    v_node.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch p_exception As Exception
            Tracer.Trace(p_exception.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function
    ''' <summary>
    ''' For each archive row with the caller's serial number, builds a CAB file from the row's
    ''' image, stores the CAB path and image path back on that row, and appends a FileAttachment
    ''' entry to the document. It then writes r_XMLFilename into the first FileName element. Returns
    ''' False as soon as an image reference is empty or CAB creation fails. Rows before that point
    ''' are already committed and their entries already added.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, _
    ByRef r_objDataReader As OleDbDataReader, ByVal v_objXMLdocument As Xml.XmlDocument, _
    ByRef r_XMLFilename As String, ByVal v_apptype As String) As Boolean
        'Deal with the wrapper file attachment leaves
        Dim v_conn As OleDbConnection = New OleDbConnection()
        ' A second connection is needed because the first one is busy with the open archive reader
        ' while updates run.
        Dim v_connUpdate As OleDbConnection = New OleDbConnection()
        Try

            'Create a code block that looks at all the images and creates a cab file for them - updates the 
            'passed datasets with those cabfilenames.


            v_conn.ConnectionString = r_ConnString
            v_conn.Open()
            v_connUpdate.ConnectionString = r_ConnString
            Dim v_sql As String = "select * from archive where [serialnumber] = ?"
            Dim v_dbcommand As OleDbCommand = New OleDbCommand(v_sql, v_conn)
            v_dbcommand.CommandType = CommandType.Text
            ' The lookup key comes from the caller's current row, so that reader must be
            ' positioned on a record before this is called.
            v_dbcommand.Parameters.AddWithValue("@serialnumber", r_objDataReader("serialnumber").ToString)
            Dim v_objdatareader As OleDbDataReader = v_dbcommand.ExecuteReader()

            Dim v_strEmailErrorDir As String = ConfigurationSettings.AppSettings.Item("Capture.EmailErrorLocation")
            Dim v_strdestcabdirectory As String = ConfigurationSettings.AppSettings.Item("Capture.CABARCDirectory")
            ' Held as Object, so GetCABFileFullPath and CreateCABFile are resolved at run time.
            Dim v_emailobject As Object = New SMTPEMail(v_strEmailErrorDir, "Capture", v_strdestcabdirectory)
            While (v_objdatareader.Read)
                ' The image path is the Capture.FileLocation setting followed directly by the
                ' stored imagereference, with no separator added, so the setting must end in a
                ' path separator if the reference does not start with one.
                Dim v_strImageReference As String = ConfigurationSettings.AppSettings("Capture.FileLocation") & v_objdatareader("imagereference")
                Dim v_filedescription As String = v_objdatareader("mem01").ToString
                Dim v_strCABshort As String = System.IO.Path.GetFileName(v_strImageReference)
                ' The checked document name, not the raw file name, becomes the FileName leaf of
                ' the attachment entry.
                Dim v_CABFilename As String = SAPApplication.CheckDocumentName(v_strCABshort)
                Dim v_bool As Boolean
                Dim v_strCABfullPath As String = v_emailobject.GetCABFileFullPath(v_strImageReference)
                If v_strImageReference <> "" Then
                    ' CreateCABFile is called late bound through Object, and only RESULT_SUCESSFUL
                    ' counts as success. Returning here leaves earlier rows already updated and
                    ' committed, and their attachment nodes already added to the document.
                    If CLng(v_emailobject.CreateCABFile(v_strCABfullPath, v_strImageReference)) <> ClassResult.RESULT_SUCESSFUL Then
                        MsgBox("Error creating CAB file")
                        v_bool = False
                        Return False
                    Else
                        v_bool = True
                    End If
                Else
                    'No image was found to create the CAB file
                    v_bool = False
                    Return False
                End If


                'Wrap up the information here.
                If v_bool Then
                    'Need to update the cabfilename information in the archive database for each image that is
                    'being passed through
                    If v_connUpdate.State <> ConnectionState.Open Then
                        ' The update connection is closed at the end of each row, so it is
                        ' reopened here for every image.
                        v_connUpdate.Open()
                    End If

                    'Carry out the update SQL statement here
                    v_sql = "update archive set cabfilename=?, filename = ? where recordid = ?"
                    Dim v_trans As OleDbTransaction
                    ' Each row's update runs in its own transaction on the update connection, so a
                    ' later failure does not undo earlier rows.
                    v_trans = v_connUpdate.BeginTransaction(IsolationLevel.ReadCommitted)
                    Dim v_dbcommand2 As OleDbCommand = New OleDbCommand(v_sql, v_connUpdate, v_trans)
                    v_dbcommand2.CommandType = CommandType.Text
                    ' Parameters are bound by position: CAB path, then image path, then the record
                    ' ID from the current archive row.
                    v_dbcommand2.Parameters.AddWithValue("@cabfilename", If(v_strCABfullPath, ""))
                    v_dbcommand2.Parameters.AddWithValue("@filename", v_strImageReference)
                    v_dbcommand2.Parameters.AddWithValue("@recordid", v_objdatareader("recordid"))
                    Dim v_int As Integer = v_dbcommand2.ExecuteNonQuery
                    ' recordid is expected to identify one row. An update touching more than one
                    ' row is rolled back and reported, but the loop still goes on to add the
                    ' attachment entry.
                    If v_int > 1 Then
                        v_trans.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        v_trans.Commit()
                    End If
                    v_dbcommand2.Dispose()
                    v_connUpdate.Close()
                    ' A fresh Common instance is needed because this method is Shared and
                    ' addfileAttachmentLeavesPP is an instance method.
                    Dim p_objSerialNumberCAb As New GUI.Common
                    ' The CAB name is the one just made and stored by the update above.
                    p_objSerialNumberCAb.addfileAttachmentLeavesPP(v_objXMLdocument, v_CABFilename, _
                                v_filedescription, v_strCABfullPath, v_apptype)

                End If

            End While
            v_objdatareader.Close()

            Dim v_objElememt As System.Xml.XmlNode
            ' Only the first FileName element in document order is set, whichever element contains
            ' it.
            v_objElememt = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            v_objElememt.InnerText = r_XMLFilename

            v_conn.Close()
            Return True
        Catch e As Exception
            ' Errors are shown to the user in message boxes rather than traced, and the method
            ' returns False.
            MsgBox(e.Message)
            MsgBox(e.Source)
            Return False
        Finally
            ' Closing the connection also ends its reader on the early returns.
            v_conn.Close()
            v_connUpdate.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fills the first child of the first element named v_apptype with attachment details. Unlike
    ''' the FileAttachment methods it writes into an existing node instead of cloning one. Each leaf
    ''' is written only if that child already has an element of that name; other leaves are skipped
    ''' silently.
    ''' </summary>
    Public Function addapplicationformLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, _
        ByVal v_strCheckFileName As String, ByVal v_filedescription As String, _
        ByVal v_apptype As String, ByVal v_CabFileName As String)
        Try


            Dim v_nodelist As System.Xml.XmlNode
            Dim v_objnodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName(v_apptype)
            v_nodelist = v_objnodelist.Item(0)
            Dim v_childNode As System.Xml.XmlNode = v_nodelist.FirstChild

            ' Only the file name part of each path is stored; the directory is removed.
            addnodevalue("FileName", v_childNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", v_childNode, v_filedescription)
            addnodevalue("CABFilename", v_childNode, System.IO.Path.GetFileName(v_CabFileName))
            ' Drawing, revision and sheet are always written as 1, a and 1 here.
            addnodevalue("DrawingNumber", v_childNode, "1")
            addnodevalue("RevisionNumber", v_childNode, "a")
            addnodevalue("SheetNumber", v_childNode, "1")
            addnodevalue("AssociatedApplication", v_childNode, v_apptype)

        Catch e As Exception
            Tracer.Trace(e.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try
    End Function
    ''' <summary>
    ''' Sets the text of the first direct child of r_node that has the given name, using an XPath
    ''' child step, so the name must match exactly, including case. Any error, such as no such
    ''' child, is swallowed with no trace, so the leaf keeps its previous value.
    ''' </summary>
    Private Function addnodevalue(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        'Modified to work at a lower level so that just the attachment node values are searched for instead
        'of the complete document (escaping from amendments to an e-mail attachment value that is not the case)
        Try

            Dim v_objnodelist As Xml.XmlNodeList = r_node.SelectNodes(v_nodename)
            Dim v_objElememt As System.Xml.XmlNode
            v_objElememt = v_objnodelist.Item(0)
            v_objElememt.InnerText = v_nodevalue
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Scans the direct children of r_node for the first whose name matches ignoring case and sets
    ''' its text. If no child matches, the attempt past the last child throws and the exception is
    ''' swallowed, leaving the node as it was. The clone made in addfileAttachmentLeavesPP therefore
    ''' keeps the template's copied value for that leaf.
    ''' </summary>
    Private Function addnodevaluePP(ByVal v_nodename As String, ByRef r_node As System.Xml.XmlNode, ByVal v_nodevalue As String)
        Try

            'Modified for planning portal
            Dim v_objnodelist As Xml.XmlNodeList = r_node.ChildNodes
            Dim v_objElememt As System.Xml.XmlNode
            Dim v_counter As Integer
            For v_counter = 0 To v_objnodelist.Count
                If UCase(v_objnodelist.Item(v_counter).Name) = UCase(v_nodename) Then
                    v_objElememt = v_objnodelist.Item(v_counter)
                    v_objElememt.InnerText = v_nodevalue
                    Exit For
                End If
            Next
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Removes the r_index-th element, counting from zero in document order, among all elements
    ''' with that name. RemoveAll clears its children and attributes before it is detached from its
    ''' parent. There is no exception handling, so an index past the end or a missing name raises an
    ''' exception for the caller.
    ''' </summary>
    Public Function deletenode(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim v_nodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName(v_nodename)
        Dim v_node As System.Xml.XmlNode = v_nodelist.Item(r_index)
        v_node.RemoveAll()
        v_node.ParentNode.RemoveChild(v_node)

    End Function
    ''' <summary>
    ''' Appends a copy of the first FileAttachment element, children included, to the first
    ''' FileAttachments element, then overwrites seven of its leaves by case-insensitive name. The
    ''' first FileAttachment acts as the template for every entry, so each call adds one more entry
    ''' and the template itself stays in the document.
    ''' </summary>
    Public Function addfileAttachmentLeavesPP(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, _
        ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String)
        Try
            Dim v_NewnodeList As System.Xml.XmlNode
            Dim v_nodelist As System.Xml.XmlNode
            Dim v_objnodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName("FileAttachments")

            'prepare the new wrapper node 
            v_nodelist = v_objnodelist.Item(0)
            Dim v_objreplicantnodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName("FileAttachment")
            Dim v_replicantnodelist As System.Xml.XmlNode
            v_replicantnodelist = v_objreplicantnodelist.Item(0)
            ' The clone also carries over any values already in the template's leaves; those
            ' values remain wherever a leaf below is not found.
            v_NewnodeList = v_replicantnodelist.CloneNode(True)
            v_nodelist.AppendChild(v_NewnodeList)

            addnodevaluePP("FileName", v_NewnodeList, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", v_NewnodeList, v_filedescription)
            addnodevaluePP("CABFilename", v_NewnodeList, System.IO.Path.GetFileName(v_CABFileName))
            addnodevaluePP("DrawingNumber", v_NewnodeList, "1")
            addnodevaluePP("RevisionNumber", v_NewnodeList, "a")
            addnodevaluePP("SheetNumber", v_NewnodeList, "1")
            addnodevaluePP("AssociatedApplication", v_NewnodeList, v_Applicationtype)
        Catch e As Exception
            Tracer.Trace(e.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function
    ''' <summary>
    ''' Same cloning as addfileAttachmentLeavesPP, but the leaves are written by exact-case XPath
    ''' lookup through addnodevalue, and drawing, sheet and revision numbers come from the caller.
    ''' Note the parameter order: DrawingNumber, then SheetNumber, then RevisionNumber.
    ''' </summary>
    Public Function addfileAttachmentLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, _
        ByVal v_filedescription As String, ByVal v_CABFileName As String, ByVal v_Applicationtype As String, _
        ByVal v_DrawingNumber As String, ByVal v_SheetNumber As String, ByVal v_RevisionNumber As String)
        Try
            Dim v_NewnodeList As System.Xml.XmlNode
            Dim v_nodelist As System.Xml.XmlNode
            Dim v_objnodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName("FileAttachments")

            'prepare the new wrapper node 
            v_nodelist = v_objnodelist.Item(0)
            Dim v_objreplicantnodelist As System.Xml.XmlNodeList = v_objXMLdocument.GetElementsByTagName("FileAttachment")
            Dim v_replicantnodelist As System.Xml.XmlNode
            v_replicantnodelist = v_objreplicantnodelist.Item(0)
            v_NewnodeList = v_replicantnodelist.CloneNode(True)
            v_nodelist.AppendChild(v_NewnodeList)

            addnodevalue("FileName", v_NewnodeList, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", v_NewnodeList, v_filedescription)
            addnodevalue("CABFilename", v_NewnodeList, System.IO.Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", v_NewnodeList, v_DrawingNumber)
            addnodevalue("RevisionNumber", v_NewnodeList, v_RevisionNumber)
            addnodevalue("SheetNumber", v_NewnodeList, v_SheetNumber)
            addnodevalue("AssociatedApplication", v_NewnodeList, v_Applicationtype)
        Catch e As Exception
            Tracer.Trace(e.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function
    ''' <summary>
    ''' Prefixes DC- to the serial number, left-padded with zeros to 8 characters. Example: 4567
    ''' becomes DC-00004567. A serial longer than 8 characters is not truncated.
    ''' </summary>
    Private Function formatRefNo(ByVal v_serialnumber) As String

        Return "DC-" & v_serialnumber.padleft(8, "0")
    End Function
    ''' <summary>
    ''' Writes fixed values into the leaves under ProposalXML, then the serial number, formatted
    ''' reference and form name under DSPlanningPortalProposal1_1. It then maps every wrapper
    ''' question of the application form from r_objDataReader into the document. The caller's reader
    ''' must be on the current record and hold the SerialNumber column and each scan image column
    ''' the questions name.
    ''' </summary>
    Public Function populateWrapperFields(ByRef XMLDoc As Xml.XmlDocument, ByRef XMLFileName As String, _
                                          ByRef r_objDataReader As OleDbDataReader, ByRef r_strUID As String, _
                                          ByRef r_nameofform As String, ByRef r_appformid As String)
        Try

            Dim v_strRefNum As String


            'Hardcoded value populations
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            ' These parent-only calls match ProposalXML in any case and write every matching
            ' child, not just the first.
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")


            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            v_strRefNum = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, v_strRefNum, "FormattedRefNum", "DSPlanningPortalProposal1_1")
            ' The form name fills both ContactsFrom and Description under the same parent.
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")


            'Extended the below for Planning Portal Implementation
            Dim v_dbread As OleDbDataReader = GetWrapperQuestions(r_appformid)
            ' Unlike PopulateGenericItems, question rows are not filtered for empty element names
            ' or parentage. A bad row is handled inside addDetailsPlanning, which traces it and
            ' moves on.
            While v_dbread.Read

                'Deal with the population of the wrapper fields here
                addDetailsPlanning(XMLDoc, v_dbread.Item("ScanImageFieldName"), r_objDataReader, v_dbread.Item("XMLelementName"), _
                    v_dbread.Item("XMLParentage"))
            End While
            ' Closing this reader also closes the metadata connection opened by
            ' GetWrapperQuestions.
            v_dbread.Close()
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper Fields", False)
        End Try
    End Function
    ''' <summary>
    ''' A missing column makes the reader's indexer throw, which also falls back to v_DefaultValue.
    ''' A non-null value is converted to String on return.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String
        'Returns the specified field from the OLEDB datareader - if it is not set then the default value is passed
        Try
            If IsDBNull(v_objdatareader(v_field)) Then
                Return v_DefaultValue
            Else
                Return v_objdatareader(v_field)
            End If
        Catch
            Return v_DefaultValue
        End Try
    End Function
    ''' <summary>
    ''' Returns the named column as a string, or an empty string when it is DBNull.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDbDataReader, Optional ByVal v_fieldname As String = "description")
        Try
            ' If templateID cannot be read, the outer catch traces the error and the function
            ' returns Nothing.
            Dim v_templateID As String = v_objdatareader("templateID")
            Dim v_description As String
            Try
                If IsDBNull(v_objdatareader(v_fieldname)) Then
                    v_description = ""
                Else
                    v_description = v_objdatareader(v_fieldname)
                End If
            Catch
            End Try
            Return v_description
        Catch e As Exception
            Tracer.Trace(e.Message, True, "Getting File attachment description", False)
        End Try

    End Function
    ''' <summary>
    ''' Reads one column of the application form that owns the page with this template ID. Only the
    ''' first column of the first row is returned. If there is no row, reading it throws, the error
    ''' is traced, and Nothing is returned.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        'returns contents of the specified field for the specified appform 
        Dim v_conn As OleDb.OleDbConnection
        Try
            v_conn = MakeMetaDataConnection()
            ' r_fieldname is inserted into the SQL text as a column name, because a parameter can
            ' only supply values; only the template ID is bound.
            Dim v_sql As String = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"
            Dim v_dbcommand As OleDbCommand = New OleDbCommand(v_sql, v_conn)
            v_dbcommand.CommandType = CommandType.Text
            v_dbcommand.Parameters.AddWithValue("@templateid", If(r_templateID, ""))
            Dim v_dbreader As OleDbDataReader = v_dbcommand.ExecuteReader()
            v_dbreader.Read()
            Dim v_strReturnedField As String = v_dbreader(0)
            v_conn.Close()
            Return v_strReturnedField
        Catch e As Exception
            Tracer.Trace("Getting application form information. " + e.Message, True, "", False)

        Finally
            ' The Finally block closes the connection on every path, including the early Return
            ' above.
            If Not v_conn Is Nothing Then v_conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Finds the template ID of page 1 of the application form that owns the given template. A
    ''' template that is itself on page 1 therefore returns its own ID.
    ''' </summary>
    Public Function GetmasterTemplateID(ByRef r_templateID) As String
        'For the selected appform - returns the master template ID (all fields and attachments will be attached to this form)
        Dim v_conn As OleDb.OleDbConnection
        Try
            v_conn = MakeMetaDataConnection()
            Dim v_sql As String = "select templateid from appformpages where id_appform = " & _
                "(select id_appform from appformpages where templateid=?) and pagenumber='1'"
            Dim v_dbcommand As OleDbCommand = New OleDbCommand(v_sql, v_conn)
            v_dbcommand.CommandType = CommandType.Text
            v_dbcommand.Parameters.AddWithValue("@templateid", If(r_templateID, ""))
            Dim v_dbreader As OleDbDataReader = v_dbcommand.ExecuteReader()
            ' HasRows is checked instead of the result of Read; both tell whether a row exists.
            v_dbreader.Read()
            If v_dbreader.HasRows Then
                Return v_dbreader(0)
            Else
                ' With no matching page, the fixed fallback ID is returned instead of Nothing.
                Return "10001"
            End If
        Catch e As Exception
            Tracer.Trace("Getting master Template ID. " & e.Message, True, "", False)
        Finally
            If Not v_conn Is Nothing Then v_conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' For every template ID listed in Capture.templateIDs, separated by ||, takes each archive
    ''' record not yet consolidated and copies non-empty field values into it from other records
    ''' with the same serial number but a different template. Each query runs on its own connection
    ''' from getArchiveDataSet, so several readers can be open at once over one database.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String)
        'consolidates an e-mail when multiple templates are being used
        'For a given serial number other scanned template forms are used to populate fields on the master template form
        Dim v_array As Object = Split(ConfigurationSettings.AppSettings.Item("Capture.templateIDs"), "||")
        Try

            Dim v_counter As Integer


            'Loop through each of the template ID's and find any forms that were completed for the given serial number.
            '1 - Cycle through each of the templateIDs
            For v_counter = 0 To v_array.length - 1
                Dim v_templateID As String = v_array(v_counter)
                '2- Get a result set containing all records that have not been consolidated relating to that specific template ID
                Dim v_strSQL As String = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"
                ' Records with consolidated = 0 under this template are the targets that receive
                ' values.
                Dim v_objdatareader As OleDbDataReader = getArchiveDataSet(v_strSQL, m_strconnection, v_templateID.ToString)

                Dim v_objdatareaderIn As OleDbDataReader
                'For each record check see if the serial number exists for any other templateIDs
                'minus the current templateID
                While v_objdatareader.read
                    ' Sources are all other records sharing the serial number. When several
                    ' sources hold the same field, the one read last wins.
                    v_strSQL = "select * from archive where serialnumber = ? and templateid <> ?"
                    v_objdatareaderIn = getArchiveDataSet(v_strSQL, m_strconnection, _
                        v_objdatareader("serialnumber").ToString, v_templateID.ToString)
                    'Read through the next dataset
                    Dim v_objdatacopy As OleDbDataReader
                    Dim v_counterIn As Integer
                    While v_objdatareaderIn.Read

                        'Avoid referencing the currently open data reader by opening another 
                        v_strSQL = "select * from archive where recordid = ?"
                        ' Re-reads the source row by its record ID on a separate connection.
                        v_objdatacopy = getArchiveDataSet(v_strSQL, m_strconnection, v_objdatareaderIn("recordid"))
                        v_objdatacopy.Read()
                        Dim v_fieldname As String
                        Dim v_boolok As Boolean

                        For v_counterIn = 0 To v_objdatacopy.FieldCount - 1
                            v_fieldname = v_objdatacopy.GetName(v_counterIn)
                            ' Only fields named with the FLD, NUM or MEM prefix, or the YN prefix,
                            ' are copied; other columns such as keys and flags are left alone.
                            If checkfieldname(v_fieldname) Then
                                If Not IsDBNull(v_objdatacopy.Item(v_counterIn)) Then
                                    v_boolok = True
                                    ' A zero in a NUM field counts as empty and is not copied, so
                                    ' it cannot overwrite a value already in the target.
                                    If UCase(Left(v_fieldname, 3)) = "NUM" AndAlso v_objdatacopy.Item(v_counterIn) = 0 Then
                                        v_boolok = False
                                    End If
                                    If v_boolok Then
                                        ' The field name is placed in the SQL text, and the value
                                        ' and target record ID are bound by position. Example:
                                        ' source record 9 with fld3 = x and num2 = 0 sets fld3 = x
                                        ' on the current target record and leaves its num2
                                        ' unchanged.
                                        v_strSQL = "update archive set " & v_fieldname & " = ? where recordid = ?"
                                        ' Closing the returned reader releases the connection
                                        ' opened for this single update.
                                        getArchiveDataSet(v_strSQL, m_strconnection, v_objdatacopy.Item(v_counterIn), v_objdatareader("recordid")).Close()

                                    End If
                                End If
                            End If
                        Next
                        v_objdatacopy.Close()
                    End While
                    v_objdatareaderIn.Close()
                End While
                v_objdatareader.Close()
            Next


        Catch e As Exception
            Tracer.Trace("consolidating fields." & e.Message, True, "", False)

        End Try

    End Function
    ''' <summary>
    ''' Returns False for DBNull and for a Double equal to zero, and True for a non-zero Double. Any
    ''' other type reaches the end without a Return, so the function yields the Boolean default,
    ''' False.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As Type, ByRef r_value As String) As Boolean
        'Returns true if the data value is being used - false if not
        Dim v_typeofField As String = UCase(r_type.FullName)
        'Exclude any fields that fall into the database null value type
        If v_typeofField = "SYSTEM.DBNULL" Then
            Return False
        End If

        'Exclude any fields that fall into the numeric value type that have 0 as their value
        If (v_typeofField = "SYSTEM.DOUBLE") Then
            ' r_value is converted with CDbl, so a non-numeric string throws to the caller.
            If (CDbl(r_value) = 0) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Compares the first three characters, upper-cased, with FLD, NUM and MEM, and the first two
    ''' with YN. Examples: fld12 and yn1 give True, Year gives False. A name shorter than the prefix
    ''' gives only as many characters as it has, so fl gives False.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        'Returns true if the field name begins with fld, num, mem, yn
        Try

            Dim v_string As String = UCase(Left(r_fldname, 3))
            Dim v_stringfirsttwoletters As String = UCase(Left(r_fldname, 2))
            If v_string = "FLD" Or v_string = "NUM" Or v_string = "MEM" Or v_stringfirsttwoletters = "YN" Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Tracer.Trace("Performing field name check. " & e.Message, True, "", False)

        End Try
    End Function
    ''' <summary>
    ''' Runs a query on a connection the caller supplies and keeps open. The caller closes both the
    ''' reader and the connection.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDbConnection, _
        ByVal ParamArray v_params() As Object) As OleDbDataReader
        'A single data reader will be returned
        Try

            Dim v_datareader As OleDbDataReader
            Dim v_dbcommand As OleDbCommand = New OleDbCommand(r_strsql, r_dbconn)
            v_dbcommand.CommandType = CommandType.Text
            ' Values are bound in array order to the ? markers in order. A Nothing value is sent
            ' as an empty string.
            For Each v_param As Object In v_params
                v_dbcommand.Parameters.AddWithValue("?", If(v_param, ""))
            Next
            v_datareader = v_dbcommand.ExecuteReader()
            Return v_datareader
        Catch e As Exception
            ' On failure the error is traced and Nothing is returned, so callers that go straight
            ' to Read will throw.
            Tracer.Trace("Carrying out SQL action against metadata" & e.Message, True, "", False)
        End Try

    End Function
    ''' <summary>
    ''' Opens a new connection from r_connstring for each call and runs the statement on it. It is
    ''' used for both queries and updates. Parameters bind by position in array order, and Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, _
        ByVal ParamArray v_params() As Object) As OleDbDataReader
        'A single data reader will be returned
        Try
            ' The connection opened here is tied to the reader, so closing the returned reader
            ' closes the connection.
            Dim v_metadataconn As OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim v_datareader As OleDbDataReader
            Dim v_dbcommand As OleDbCommand = New OleDbCommand(r_strsql, v_metadataconn)
            v_dbcommand.CommandType = CommandType.Text
            For Each v_param As Object In v_params
                v_dbcommand.Parameters.AddWithValue("?", If(v_param, ""))
            Next
            v_datareader = v_dbcommand.ExecuteReader(CommandBehavior.CloseConnection)
            Return v_datareader
        Catch e As Exception
            ' On failure Nothing is returned after tracing, and the opened connection is not tied
            ' to any reader.
            Tracer.Trace("Carrying out SQL action against archive database." & e.Message, True, "", False)
        End Try
    End Function
    ''' <summary>
    ''' Lists each question field of an application form with its scan image column, question text,
    ''' XML element name and parentage, joined through the page and XML document field tables.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDbDataReader
        'Used to get the wrapper fields and their associated XML elementnames 
        'and general structure
        Try
            Dim v_strsql As String
            Dim v_oledbconnection As OleDbConnection = MakeMetaDataConnection()
            v_strsql = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, " & _
                          "XMLdocFields.XMLParentage  FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = " & _
                           "Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields." & _
                           "ID_XMLDocField WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"
            ' Closing the returned reader closes this connection.
            Return New OleDbCommand(v_strsql, v_oledbconnection).ExecuteReader(CommandBehavior.CloseConnection)
        Catch e As Exception
            ' After an error the function returns Nothing, and populateWrapperFields' call to Read
            ' then throws into its own catch.
            Tracer.Trace("Getting Wrapper Questions. " & e.Message, True, "", False)
        End Try

    End Function
    ''' <summary>
    ''' Returns an open connection to the metadata database, or Nothing after tracing if opening
    ''' fails. Each call opens a new connection, and the caller must close it.
    ''' </summary>
    Public Function MakeMetaDataConnection() As OleDbConnection
        'Used to connect to the capture database
        Try
            Dim v_dbconn As OleDbConnection = New OleDbConnection(m_strMetaDataConnString)
            v_dbconn.Open()
            Return v_dbconn
        Catch e1 As Exception
            Tracer.Trace("Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")" & e1.Message & e1.StackTrace, True, "", False)
        End Try

    End Function
    ''' <summary>
    ''' Same as MakeMetaDataConnection but uses the caller's connection string. It is used by
    ''' getArchiveDataSet.
    ''' </summary>
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDbConnection
        'Used to connect to the capture database
        Try
            Dim v_dbconn As OleDbConnection = New OleDbConnection(r_connstring)
            v_dbconn.Open()
            Return v_dbconn
        Catch e1 As Exception
            Tracer.Trace("Error Connecting to MetaData Database (with " & r_connstring & " connection string " & e1.Message, True, "", False)
        End Try

    End Function
    ''' <summary>
    ''' Looks up the scan image column mapped to an XML element and parentage for a template. The
    ''' value is matched against templateid, even though the parameter is named v_idappform. Returns
    ''' the first match, description when no row matches, and fld1 when anything throws, including a
    ''' Nothing reader after a failed query.
    ''' </summary>
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, _
        ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As OleDbConnection) As String
        Try
            Dim v_datareader As OleDbDataReader
            Try
                Dim v_strReturnField As String
                Dim v_strSQL As String = "select scanimagefieldname from fields " & _
                    " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                    " where templateid = ? and " & _
                    " xmlelementname = ? and " & _
                    "xmlparentage = ?"
                ' The three values bind in order to templateid, xmlelementname and xmlparentage.
                ' r_dbconn must already be open, and it stays open for the caller.
                v_datareader = getMetaDataSet(v_strSQL, r_dbconn, CStr(v_idappform), v_XMLelementName, v_XMLParentage)
                v_datareader.Read()

                If v_datareader.HasRows Then
                    v_strReturnField = v_datareader(0)
                    v_datareader.Close()
                    Return v_strReturnField
                End If
                v_datareader.Close()
                Return ("description")
            Catch
                Return ("fld1")
            End Try
        Finally

        End Try
    End Function


   
End Class
