' Fills XML proposal and wrapper documents from scanned-form archive rows, using a metadata
' database that maps each XML element and its ancestor path to an archive column name.
' PopulateGenericItems and populateWrapperFields read those mappings, through
' MakeMetaDataConnection or GetWrapperQuestions, and hand each one to addDetailsPlanning. The
' addDetailsdirect overloads write fixed values located by element and ancestor names.
' PopulateFileAttachmentLeaves packs each archived image into a CAB file, stores the CAB path back
' on the archive row and appends one cloned FileAttachment node per image. consolidate copies
' prefixed column values between archive rows sharing a serial number, and send wraps mail
' delivery with result codes. Most methods trap their own exceptions, trace them and return a
' default, so callers see failure as False, Nothing or an unchanged document rather than as an
' exception.
Imports System.Data.OleDb
Imports System.xml
Imports System.IO
Imports System.text
Imports System.Web
Imports System.Configuration
''' <summary>
''' Instances hold only the last mail error text and the metadata connection string. The Shared
''' helpers need no instance, but PopulateFileAttachmentLeaves creates one per image so it can reach
''' the instance method addfileAttachmentLeavesPP.
''' </summary>
Public Class Common : Inherits SMTPEMail

    ''' <summary>
    ''' Holds the full ToString of the most recent exception caught by send; each failure overwrites
    ''' it, and send does not clear it on success.
    ''' </summary>
    Private errorMessage As String
    ''' <summary>
    ''' Built once per instance by appending the Capture.MetaDataBase.Location setting as the Data
    ''' Source. MakeMetaDataConnection uses this string for every metadata connection, so the
    ''' setting must name a database file the provider can open.
    ''' </summary>
    Private m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")

    Public Sub New()
        ' Passes the base constructor the Errors folder under the application's startup directory,
        ' a fixed label and an empty string.
        MyBase.New(Application.StartupPath & "\Errors\", "Capture1.3", "")
    End Sub

    ' Get Contacts information
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As XmlDocument, ByVal v_serialnumber As String)
        ' Writes the raw serial number and its DC- padded form (see formatRefNo) into the RefNum
        ' and FormattedRefNum elements whose parent is named Proposal. The four-argument overload
        ' compares that parent name case-insensitively.
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")
    End Function
    ''' <summary>
    ''' Returns True only when every field row was processed. Any exception is traced and the
    ''' Boolean default, False, is returned. The caller's reader must already be positioned on a
    ''' row, since its templateid and answer columns are read.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As XmlDocument, ByRef r_objDataReader As OleDbDataReader) As Boolean
        ' Declared outside Try so the Finally can close it. It is Nothing when
        ' MakeMetaDataConnection fails, which makes the command below throw into the catch.
        Dim objOleDbConnection As OleDbConnection
        Try
            objOleDbConnection = MakeMetaDataConnection()
            ' Selects every field definition on the pages of one template. Each row carries the
            ' archive column name (scanimagefieldname), the target XML element name and its
            ' pipe-separated ancestor path.
            Dim strSQL As String = "SELECT Fields.*, AppFormPages.TemplateID  FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage WHERE (((AppFormPages.TemplateID)=?));"
            Dim objOleDbCommand As OleDbCommand = New OleDbCommand(strsql, objoledbconnection)
            objOleDbCommand.CommandType = CommandType.Text
            ' The template id comes from the caller's current archive row. The ? placeholder is
            ' positional, so the parameter name is only a label.
            objOleDbCommand.Parameters.AddWithValue("@templateid", Convert.ToString(r_objDataReader("templateid")))
            Dim r_objDataReaderTemp As OleDbDataReader = objOleDbCommand.ExecuteReader()
            Dim l_blnStore As Boolean
            ' Each mapping row starts as storable and is dropped if any of the three mapping
            ' columns is null or zero-length, so half-configured fields are skipped without a
            ' trace.
            While r_objDataReaderTemp.Read()
                l_blnStore = True
                If IsDBNull(r_objDataReaderTemp("scanimagefieldname")) Then l_blnStore = False
                If IsDBNull(r_objDataReaderTemp("XMLelementName")) Then
                    l_blnStore = False
                ElseIf Len(r_objDataReaderTemp("XMLelementName")) = 0 Then
                    l_blnStore = False
                End If
                If IsDBNull(r_objDataReaderTemp("xmlparentage")) Then
                    l_blnStore = False
                ElseIf Len(r_objDataReaderTemp("xmlparentage")) = 0 Then
                    l_blnStore = False
                End If
                If l_blnStore Then
                    ' Passes the caller's reader, not the metadata reader. addDetailsPlanning
                    ' reads the archive column named by scanimagefieldname from the caller's
                    ' current row and writes it to the first element whose ancestors match
                    ' xmlparentage.
                    addDetailsPlanning(m_objResolutionXMLDoc, r_objDataReaderTemp("scanimagefieldname"), r_objDataReader, r_objDataReaderTemp("XMLelementName"), r_objDataReaderTemp("xmlparentage"))
                End If
            End While
            r_objDataReaderTemp.Close()
            objOleDbConnection.Close()
            ' addDetailsPlanning traces its own exceptions, so a failed field does not turn this
            ' result into False.
            Return True
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating generic items", False)
        Finally
            ' Closes the connection again on the failure path; closing an OleDbConnection that is
            ' already closed does nothing.
            If Not objOleDbConnection Is Nothing Then objOleDbConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' An empty To or From address, or a message that cannot be created, returns
    ''' RESULT_ERROR_GENERAL before anything is sent. A failed attachment returns the attachment's
    ''' own result, and a failed send RESULT_ERROR_MESSAGE_SEND.
    ''' </summary>
    Public Function send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, ByVal v_objAttachments As ArrayList) As ClassResult
        Try
            If v_strTo = "" Then
                Tracer.Trace("Email to not set", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If
            If v_strFrom = "" Then
                Tracer.Trace("Email from not set", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If
            Dim objMailMessage As System.Web.Mail.MailMessage = CreateBaseMailMessage(v_strSMTPServer)
            If objMailMessage Is Nothing Then
                Tracer.Trace("Email message not created", True, "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If
            objMailMessage.To = v_strTo
            objMailMessage.From = v_strFrom
            objMailMessage.Subject = v_strSubject
            objMailMessage.Body = v_strEMailBody
            'Add attachments
            If Not v_objAttachments Is Nothing Then
                Dim objClassResult As ClassResult = AddAttachments(objMailMessage, v_objAttachments)
                If objClassResult <> ClassResult.RESULT_SUCESSFUL Then
                    Tracer.Trace("Sending Email - Adding attachment" & """Error creating" & CStr(objClassResult), True, "", False)
                    Return objClassResult
                End If
            End If
            Try
                ' Send has its own Try so delivery failures can be traced together with their
                ' inner exceptions, while earlier failures fall to the outer catch untraced.
                System.Web.Mail.SmtpMail.Send(objMailMessage)
                Return ClassResult.RESULT_SUCESSFUL
            Catch ex As Exception
                errorMessage = ex.ToString
                Tracer.Trace("Final Sending Email" & ex.Message, True, "", False)
                ' Walks down the InnerException chain and traces each nested exception, since the
                ' outer message alone may not show the cause.
                While Not ex.InnerException Is Nothing
                    Tracer.Trace("InnerException details" & ex.InnerException.ToString, True, "", False)
                    ex = ex.InnerException
                End While
                Return ClassResult.RESULT_ERROR_MESSAGE_SEND
            End Try
        Catch ex As Exception
            ' Failures before sending, such as an exception from CreateBaseMailMessage or
            ' AddAttachments, are stored in errorMessage but not traced, and are reported as a
            ' send error.
            errorMessage = ex.ToString
            Return ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try
    End Function

    ''' <summary>
    ''' Writes one archive value into the first element with the given name whose ancestor chain
    ''' matches a pipe-separated path. The value is the column named v_field in the current row of
    ''' r_objDataReader. For element Name with parentage Applicant|Proposal, a Name whose parent is
    ''' Applicant and grandparent is Proposal (case-insensitive) receives the value, and the other
    ''' Name elements are left alone.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_field As String, ByRef r_objDataReader As OleDbDataReader, ByVal v_XMLElementname As String, ByVal v_parentage As String)
        ' Information Planning or Nature of Development will be added
        ' whether or not the answers have been previously recorded
        Try
            Dim l_strarrParentage
            ' Empty segments from leading, trailing or doubled pipes are skipped in the loop
            ' below, so |Applicant||Proposal| behaves like Applicant|Proposal.
            l_strarrParentage = v_parentage.Split("|")

            Dim m_objXmlNode As XmlNode
            Dim m_objParentNode As XmlNode

            ' Get all elements of type element name
            Dim xmlNodelist As XmlNodeList = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)
            Dim l_lngCounter1, l_lngCounter2 As Integer

            ' Initialise the variable that denotes whether or not the XML parentage matches
            ' the XML parentage returned by the database
            Dim l_blnFieldsMatch As Boolean
            l_blnFieldsMatch = True

            ' Loop through all the instances of the xml elements name returned
            For l_lngCounter1 = 0 To xmlNodelist.Count - 1
                ' Grab a node
                m_objXmlNode = xmlNodelist.Item(l_lngCounter1)
                ' Reset for each candidate; it stays True only if every non-empty segment equals
                ' the ancestor at that level, nearest parent first.
                l_blnFieldsMatch = True

                ' Get the parent node
                m_objParentNode = m_objXmlNode.ParentNode

                ' Loop through the parent tag
                For l_lngCounter2 = 0 To l_strarrParentage.length - 1
                    If l_strarrParentage(l_lngCounter2) <> "" Then
                        If UCase(m_objParentNode.Name.ToString) = UCase(l_strarrParentage(l_lngCounter2)) Then
                            ' Moves one level up only on a match. After a mismatch the flag is
                            ' already False, and the remaining segments cannot set it back.
                            m_objParentNode = m_objParentNode.ParentNode
                        Else
                            l_blnFieldsMatch = False
                        End If
                    End If
                Next
                ' Leaves the loop with m_objXmlNode still pointing at the matching element.
                If l_blnFieldsMatch Then Exit For
            Next

            ' After a full scan with no match, the flag holds the last candidate's False and
            ' nothing is written. If no element has the name, the flag stays True and m_objXmlNode
            ' is Nothing, so this line throws and the catch traces it. A column name the reader
            ' lacks ends the same way.
            If l_blnFieldsMatch Then m_objXmlNode.InnerText = r_objDataReader(v_field).ToString
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try
    End Function
    ''' <summary>
    ''' Writes v_valuetoInsert into every element named r_elementname whose parent, grandparent,
    ''' great-grandparent and great-great-grandparent names equal the four given names exactly, case
    ''' included. Unlike addDetailsPlanning, it does not stop at the first match. An element too
    ''' close to the root to have four ancestors makes the name lookup throw, which ends the loop in
    ''' the catch and leaves later elements unvisited.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Try
            Dim xmlNodelist As XmlNodeList
            Dim xmlNode As XmlNode
            Dim l_lngCounter As Integer

            ' Get the element
            xmlNodelist = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            ' Find the one with the correct parent
            For l_lngCounter = 0 To xmlNodelist.Count - 1
                If xmlNodelist.Item(l_lngCounter).ParentNode.Name.ToString = r_parentName Then
                    If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGreatGrandParentName Then
                                xmlNode = xmlNodelist.Item(l_lngCounter)
                                xmlNode.InnerText = v_valuetoInsert.ToString
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function
    ''' <summary>
    ''' Same as the seven-argument overload, but it checks three ancestors: parent, grandparent and
    ''' great-grandparent, all case-sensitive.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Try
            Dim xmlNodelist As XmlNodeList
            Dim xmlNode As XmlNode
            Dim l_lngCounter As Integer

            ' Get the element
            xmlNodelist = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            ' Find the one with the correct parent
            For l_lngCounter = 0 To xmlNodelist.Count - 1
                If xmlNodelist.Item(l_lngCounter).ParentNode.Name.ToString = r_parentName Then
                    If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.ParentNode.Name.ToString = r_GreatGrandParentName Then
                            xmlNode = xmlNodelist.Item(l_lngCounter)
                            xmlNode.InnerText = v_valuetoInsert.ToString
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks two ancestors, parent and grandparent, case-sensitively; every element passing both
    ''' checks gets the value.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String)
        Try
            Dim xmlNodelist As XmlNodeList
            Dim xmlNode As XmlNode
            Dim l_lngCounter As Integer

            ' Get the element
            xmlNodelist = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            ' Find the one with the correct parent
            For l_lngCounter = 0 To xmlNodelist.Count - 1
                If xmlNodelist.Item(l_lngCounter).ParentNode.Name.ToString = r_parentName Then
                    If xmlNodelist.Item(l_lngCounter).ParentNode.ParentNode.Name.ToString = r_grandParentName Then
                        xmlNode = xmlNodelist.Item(l_lngCounter)
                        xmlNode.InnerText = v_valuetoInsert.ToString
                    End If
                End If
            Next
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks only the parent, and compares its name case-insensitively, unlike the deeper
    ''' overloads. For example, parentName proposal matches a parent named Proposal. Every matching
    ''' element is set.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Try
            Dim xmlNodelist As XmlNodeList
            Dim xmlNode As XmlNode
            Dim l_lngCounter As Integer

            ' Get the element
            xmlNodelist = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            ' Find the one with the correct parent
            For l_lngCounter = 0 To xmlNodelist.Count - 1
                If UCase(xmlNodelist.Item(l_lngCounter).ParentNode.Name.ToString) = UCase(r_parentName) Then
                    xmlNode = xmlNodelist.Item(l_lngCounter)
                    xmlNode.InnerText = v_valuetoInsert.ToString
                End If
            Next
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try
    End Function

    ''' <summary>
    ''' For each archive row sharing the serial number of the caller's current row, packs the image
    ''' file into a CAB, stores the CAB and file paths on that row, and appends a FileAttachment
    ''' entry for it to v_objXMLdocument. Finally it sets the document's first FileName element to
    ''' r_XMLFilename. Returns True only when the whole loop and the final rename finish. Failures
    ''' are reported through message boxes.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, _
                                                            ByRef r_objDataReader As OleDbDataReader, _
                                                            ByVal v_objXMLdocument As System.Xml.XmlDocument, _
                                                            ByRef r_XMLFilename As String, _
                                                            ByVal v_apptype As String) As Boolean
        ' Two connections on the same string: this one keeps the archive reader open for the whole
        ' loop, while the other runs each update in its own transaction.
        Dim l_Connection As OleDbConnection = New OleDbConnection
        ' Create an OpenConnection for the UpdateTransaction
        Dim l_UpdateConnection As OleDbConnection = New OleDbConnection
        Try
            l_Connection.ConnectionString = r_ConnString
            l_Connection.Open()

            l_UpdateConnection.ConnectionString = r_ConnString
            Dim lstrSql As String

            ' Create command objects for INSERT,UPDATE&SELECT commands
            lstrSql = "select * from archive where [serialnumber] = ?"
            Dim l_command As New OleDbCommand(lstrSql, l_Connection)
            l_command.CommandType = CommandType.Text
            ' The serial number is taken as text from the caller's current row, so the caller's
            ' reader must already be positioned on a row.
            l_command.Parameters.AddWithValue("@serialnumber", r_objDataReader.Item("serialnumber").ToString)
            Dim l_Datareader As OleDbDataReader = l_command.ExecuteReader
            ' Create the email object, for form(s) not being converted to electronic apps
            Dim m_objEmail As Object = New SMTPEMail(ConfigurationSettings.AppSettings("Capture.EmailErrorLocation"), "Capture", ConfigurationSettings.AppSettings("Capture.CABARCDirectory"))
            Dim l_blnCreateCabFile As Boolean
            Dim l_strCheckFileName As String, l_strBatchno As String, l_strCheckFileNameNoPath As String, l_strCheckFileNameCorrectedNoPath As String, l_lngReturnValue As Long, l_strCABFileName As String
            While l_Datareader.Read()
                ' The FileLocation setting and imagereference are joined without a separator, so
                ' the setting must end with one; for example C:\Images\ plus b1\001.tif gives
                ' C:\Images\b1\001.tif.
                l_strCheckFileName = ConfigurationSettings.AppSettings("Capture.FileLocation") & l_Datareader.Item("imagereference")
                l_strBatchno = l_Datareader.Item("mem01").ToString
                l_strCheckFileNameNoPath = Path.GetFileName(l_strCheckFileName)
                ' The corrected bare name is used only for the attachment leaf. The CAB is built
                ' from the uncorrected full path, and the row is updated with it.
                l_strCheckFileNameCorrectedNoPath = SAPApplication.CheckDocumentName(l_strCheckFileNameNoPath)
                l_strCABFileName = m_objEmail.GetCABFileFullPath(l_strCheckFileName)
                ' An empty path, like a failed CAB, returns False. Updates already committed for
                ' earlier rows stay in place.
                If l_strCheckFileName <> "" Then
                    l_lngReturnValue = m_objEmail.CreateCABFile(l_strCABFileName, l_strCheckFileName)
                    ' Any result of CreateCABFile but success stops the whole run.
                    If l_lngReturnValue <> ClassResult.RESULT_SUCESSFUL Then
                        MsgBox("Error creating CAB file")
                        l_blnCreateCabFile = False
                        PopulateFileAttachmentLeaves = False
                        Exit Function
                    End If
                    l_blnCreateCabFile = True
                Else
                    l_blnCreateCabFile = False
                    PopulateFileAttachmentLeaves = False
                    Exit Function
                End If

                If l_blnCreateCabFile Then
                    ' Opened here on first use and closed again after each row, so every row gets
                    ' a fresh open and its own transaction.
                    If l_UpdateConnection.State <> ConnectionState.Open Then l_UpdateConnection.Open()
                    lstrSql = "update archive set cabfilename=?, filename = ? where recordid = ?"
                    ' The transaction lets the affected-row count be checked before the change
                    ' becomes permanent.
                    Dim l_Transaction As OleDbTransaction = l_UpdateConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    Dim l_updatecommand As New OleDbCommand(lstrSql, l_UpdateConnection, l_Transaction)
                    l_updatecommand.CommandType = CommandType.Text
                    ' If() turns a Nothing CAB path into an empty string, so the parameter always
                    ' has a value.
                    l_updatecommand.Parameters.AddWithValue("@cabfilename", If(l_strCABFileName, ""))
                    l_updatecommand.Parameters.AddWithValue("@filename", l_strCheckFileName)
                    ' recordid is passed with its database type, unlike the string parameters
                    ' above.
                    l_updatecommand.Parameters.AddWithValue("@recordid", l_Datareader("recordid"))
                    Dim l_intRecCount As Integer = l_updatecommand.ExecuteNonQuery()
                    ' When more than one row is affected, the update is rolled back with a
                    ' message, but the loop continues and the attachment leaf below is still
                    ' added. Zero affected rows is committed just like one.
                    If l_intRecCount > 1 Then
                        l_Transaction.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        l_Transaction.Commit()
                    End If
                    l_updatecommand.Dispose()
                    l_UpdateConnection.Close()
                    ' A new Common is built for each row because addfileAttachmentLeavesPP is an
                    ' instance method and this function is Shared. Each construction also rebuilds
                    ' the metadata connection string from configuration.
                    Dim obj As New Common
                    ' The cabfilename passed here is the CAB just made and stored by the update
                    ' above. The batch number from mem01 is what fills the Description leaf.
                    obj.addfileAttachmentLeavesPP(v_objXMLdocument, l_strCheckFileNameCorrectedNoPath, l_strBatchno, l_strCABFileName, v_apptype)
                End If
            End While
            l_Datareader.Close()

            ' Change filename in classinstance.xml file
            Dim m_objXMLNode As XmlNode = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            m_objXMLNode.InnerText = r_XMLFilename

            ' Close the connections
            l_Connection.Close()
            PopulateFileAttachmentLeaves = True
        Catch ex As Exception
            ' Shows the message and the source in two separate boxes, then reports False.
            MsgBox(ex.Message)
            MsgBox(ex.Source)
            PopulateFileAttachmentLeaves = False
        Finally
            ' Closing the connection also ends its reader on the early exits.
            l_Connection.Close()
            l_UpdateConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fills the fixed attachment children in place, under the first child node of the first
    ''' element named v_apptype, without cloning. Each child is located by addnodevalue, which
    ''' matches case-sensitively and skips absent names without a trace, so the other children are
    ''' still written. If no v_apptype element exists, the lookup throws and the catch traces it
    ''' before any child is written.
    ''' </summary>
    Public Function addapplicationformLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_strCheckFileName As String, ByVal v_filedescription As String, ByVal v_apptype As String, ByVal v_CabFileName As String)
        Try
            Dim m_objXMLNode, m_objFirstChild As XmlNode

            m_objXMLNode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)
            m_objFirstChild = m_objXMLNode.FirstChild

            ' Path.GetFileName strips directories, so C:\Cabs\a.tif is stored as a.tif; the CAB
            ' name below is stripped the same way.
            addnodevalue("FileName", m_objFirstChild, Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", m_objFirstChild, v_filedescription)
            addnodevalue("CABFilename", m_objFirstChild, Path.GetFileName(v_CabFileName))
            addnodevalue("DrawingNumber", m_objFirstChild, "1")
            addnodevalue("RevisionNumber", m_objFirstChild, "a")
            addnodevalue("SheetNumber", m_objFirstChild, "1")
            addnodevalue("AssociatedApplication", m_objFirstChild, v_apptype)
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try
    End Function

    ''' <summary>
    ''' Sets the text of the first child element of r_node named v_nodename, found by a relative
    ''' XPath name and therefore case-sensitively. When no such child exists, Item(0) is Nothing and
    ''' the assignment throws. The empty catch discards that exception without a trace, leaving the
    ''' node unchanged.
    ''' </summary>
    Private Function addnodevalue(ByVal v_nodename As String, ByRef r_node As XmlNode, ByVal v_nodevalue As String)
        Try
            Dim l_objXMLNodeList As XmlNodeList
            Dim l_objXMLNode As XmlNode
            l_objXMLNodeList = r_node.SelectNodes(v_nodename)
            l_objXMLNode = l_objXMLNodeList.Item(0)
            l_objXMLNode.InnerText = v_nodevalue
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Variant of addnodevalue that walks ChildNodes and compares names case-insensitively, so
    ''' cabfilename matches CABFilename. It sets only the first match and returns. When nothing
    ''' matches, the node is left as it was, and any exception is swallowed without a trace.
    ''' </summary>
    Private Function addnodevaluePP(ByVal v_nodename As String, ByRef r_node As XmlNode, ByVal v_nodevalue As String)
        Try
            ' Loop through all the items until the one is found
            Dim l_objXMLNodeList As XmlNodeList
            Dim l_objXMLNode As XmlNode
            l_objXMLNodeList = r_node.ChildNodes
            For l_lngcount As Integer = 0 To l_objXMLNodeList.Count
                If UCase(l_objXMLNodeList.Item(l_lngcount).Name) = UCase(v_nodename) Then
                    l_objXMLNode = l_objXMLNodeList.Item(l_lngcount)
                    l_objXMLNode.InnerText = v_nodevalue
                    Exit Function
                End If
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Removes the r_index-th element (zero-based, in document order) named v_nodename: RemoveAll
    ''' clears its children and attributes, and then the element is detached from its parent. There
    ''' is no Try, so an index past the last match, where Item returns Nothing, raises an exception
    ''' in the caller.
    ''' </summary>
    Public Function deletenode(ByVal v_objXMLdocument As System.Xml.XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim l_objXMLNode As XmlNode
        l_objXMLNode = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        l_objXMLNode.RemoveAll()
        l_objXMLNode.ParentNode.RemoveChild(l_objXMLNode)
    End Function

    ''' <summary>
    ''' Appends a deep copy of the first FileAttachment element to the first FileAttachments element
    ''' and fills the copy, leaving the first entry as it was. Each call therefore adds one more
    ''' entry. The copy starts with whatever text the first entry held, so any child not overwritten
    ''' keeps that text. Drawing, revision and sheet are set to 1, a and 1, and children are matched
    ''' case-insensitively through addnodevaluePP.
    ''' </summary>
    Public Function addfileAttachmentLeavesPP(ByVal v_objXMLdocument As System.Xml.XmlDocument, _
                                                    ByVal v_strCheckFileName As String, _
                                                    ByVal v_filedescription As String, _
                                                    ByVal v_CABFileName As String, _
                                                    ByVal v_Applicationtype As String)
        Try
            ' Add a node
            Dim m_objXMLNode, m_objTemplateNode As XmlNode
            m_objXMLNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)

            ' Get the first node
            m_objTemplateNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)

            ' Clone the node
            Dim m_objClone As XmlNode = m_objTemplateNode.CloneNode(True)
            ' If either FileAttachments or FileAttachment is missing, a call on Nothing throws and
            ' the catch traces it, so no entry is added.
            m_objXMLNode.AppendChild(m_objClone)

            addnodevaluePP("FileName", m_objClone, Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", m_objClone, v_filedescription)
            addnodevaluePP("CABFilename", m_objClone, Path.GetFileName(v_CABFileName))
            addnodevaluePP("DrawingNumber", m_objClone, "1")
            addnodevaluePP("RevisionNumber", m_objClone, "a")
            addnodevaluePP("SheetNumber", m_objClone, "1")
            addnodevaluePP("AssociatedApplication", m_objClone, v_Applicationtype)
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same cloning as addfileAttachmentLeavesPP, but the drawing, sheet and revision
    ''' numbers come from the caller. Children are found by addnodevalue, so their names must match
    ''' the template's case exactly.
    ''' </summary>
    Public Function addfileAttachmentLeaves(ByVal v_objXMLdocument As System.Xml.XmlDocument, _
                                                    ByVal v_strCheckFileName As String, _
                                                    ByVal v_filedescription As String, _
                                                    ByVal v_CABFileName As String, _
                                                    ByVal v_Applicationtype As String, _
                                                    ByVal v_DrawingNumber As String, _
                                                    ByVal v_SheetNumber As String, _
                                                    ByVal v_RevisionNumber As String)
        Try
            ' Add a node
            Dim m_objXMLNode, m_objTemplateNode As XmlNode
            m_objXMLNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)

            ' Get the first node
            m_objTemplateNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)

            ' Clone the node
            Dim m_objClone As XmlNode = m_objTemplateNode.CloneNode(True)
            m_objXMLNode.AppendChild(m_objClone)

            addnodevalue("FileName", m_objClone, Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", m_objClone, v_filedescription)
            addnodevalue("CABFilename", m_objClone, Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", m_objClone, v_DrawingNumber)
            addnodevalue("RevisionNumber", m_objClone, v_RevisionNumber)
            addnodevalue("SheetNumber", m_objClone, v_SheetNumber)
            addnodevalue("AssociatedApplication", m_objClone, v_Applicationtype)
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper file attachment leaves", False)
        End Try
    End Function

    Private Function formatRefNo(ByVal v_serialnumber) As String
        ' Left-pads with zeros to eight characters and prefixes DC-: 123 gives DC-00000123, while
        ' 123456789 is not cut and gives DC-123456789. The parameter is untyped, so PadLeft is
        ' bound at run time and the value must be a String by then.
        formatRefNo = "DC-" & v_serialnumber.padleft(8, "0")
    End Function

    ''' <summary>
    ''' Fills the fixed ProposalXML leaves and the reference and contact leaves under
    ''' DSPlanningPortalProposal1_1. It then fills every wrapper question mapped for the application
    ''' form, reading answers from the caller's current archive row. The fixed leaves check only the
    ''' parent name, through the case-insensitive four-argument addDetailsdirect, and every matching
    ''' element is set.
    ''' </summary>
    Public Function populateWrapperFields(ByRef XMLDoc As XmlDocument, _
                                          ByRef XMLFileName As String, _
                                          ByRef r_objDataReader As OleDbDataReader, _
                                          ByRef r_strUID As String, _
                                          ByRef r_nameofform As String, _
                                          ByRef r_appformid As String)
        Dim l_strFormatRefNum As String
        Try
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")

            ' Non template specific
            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            l_strFormatRefNum = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, l_strFormatRefNum, "FormattedRefNum", "DSPlanningPortalProposal1_1")
            ' The form name fills both ContactsFrom and Description.
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")

            Dim l_Wrapperdr As OleDbDataReader
            ' r_appformid is a String converted to GetWrapperQuestions' Integer parameter, so it
            ' must be numeric. A failed query returns Nothing, and the Read below then throws into
            ' the catch.
            l_Wrapperdr = GetWrapperQuestions(r_appformid)
            ' Unlike PopulateGenericItems, these rows are not filtered for empty mappings, and a
            ' null mapping column fails the String conversion and stops the loop in the catch.
            While l_Wrapperdr.Read
                addDetailsPlanning(XMLDoc, l_Wrapperdr.Item("ScanImageFieldName"), r_objDataReader, l_Wrapperdr.Item("XMLelementName"), l_Wrapperdr.Item("XMLParentage"))
            End While
            l_Wrapperdr.Close()
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Populating Wrapper Fields", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the column's value as a String, or v_DefaultValue when the value is DBNull, when no
    ''' column has that name, or when any other read or conversion fails. It never throws.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDbDataReader, _
                             ByVal v_field As String, _
                             ByVal v_DefaultValue As String) As String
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
    ''' The return type is Object. templateID is read first, and if that read throws, the trace runs
    ''' and the result is Nothing. The description column, named description by default, gives an
    ''' empty string when null. If that read fails, the inner catch swallows it and Nothing is
    ''' returned without a trace.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDbDataReader, _
                                       Optional ByVal v_fieldname As String = "description")
        Dim l_strReturn As String
        Try
            Dim m_strTemplateID As String = v_objdatareader("templateID")

            Try
                If IsDBNull(v_objdatareader(v_fieldname)) Then
                    l_strReturn = ""
                Else
                    l_strReturn = v_objdatareader(v_fieldname)
                End If
            Catch
            End Try

            GetFileDescription = l_strReturn
        Catch ex As Exception
            Tracer.Trace(ex.Message, True, "Getting File attachment description", False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns one column, named by r_fieldname, from the applicationforms row whose id_appform is
    ''' that of the page with the given template id. The field name goes into the SQL text directly,
    ''' so it must be a real column name, while the template id goes through a positional parameter.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim l_objOleDbConnection As OleDbConnection
        Try
            ' Obtain a connection to the metadatabase
            l_objOleDbConnection = MakeMetaDataConnection()

            ' Get the master templateid - first page field number off
            Dim l_strsql, l_strMasterTemplateID As String
            l_strsql = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"
            ' Get a data reader containing all the information for a field
            Dim l_objOleDbCommand As OleDbCommand = New OleDbCommand(l_strsql, l_objOleDbConnection)
            l_objOleDbCommand.CommandType = CommandType.Text
            l_objOleDbCommand.Parameters.AddWithValue("@templateid", If(r_templateID, ""))
            Dim l_objOleDbDataReader As OleDbDataReader = l_objOleDbCommand.ExecuteReader()
            ' Only the first row is used. With no row, reading column 0 throws, the catch traces
            ' it and the function returns Nothing; the same happens when the value is null and
            ' cannot convert to String.
            l_objOleDbDataReader.Read()
            l_strMasterTemplateID = l_objOleDbDataReader(0)
            l_objOleDbConnection.Close()

            GetApplicationFormInfo = l_strMasterTemplateID
        Catch ex As Exception
            Tracer.Trace("Getting application form information. " & ex.Message, True, "", False)
            Exit Function
        Finally
            ' Closes the connection on the failure path too; on success it was already closed
            ' above.
            If Not l_objOleDbConnection Is Nothing Then l_objOleDbConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the form that owns the given template id and returns the template id of that form's
    ''' page whose pagenumber equals the text 1.
    ''' </summary>
    Public Function GetmasterTemplateID(ByRef r_templateID) As String
        Try
            Dim l_objOleDbConnection As OleDbConnection = MakeMetaDataConnection()
            Dim l_strsql As String
            l_strsql = "select templateid from appformpages where id_appform = (select id_appform from appformpages where templateid=?) and pagenumber='1'"
            Dim l_objOleDbCommand As OleDbCommand = New OleDbCommand(l_strsql, l_objOleDbConnection)
            l_objOleDbCommand.CommandType = CommandType.Text
            l_objOleDbCommand.Parameters.AddWithValue("@templateid", Convert.ToString(r_templateID))
            Dim l_objOleDbDataReader As OleDbDataReader = l_objOleDbCommand.ExecuteReader()
            l_objOleDbDataReader.Read()
            ' HasRows reflects the whole result regardless of the earlier Read, so with no row the
            ' literal 10001 is returned.
            If l_objOleDbDataReader.HasRows Then
                GetmasterTemplateID = l_objOleDbDataReader(0)
            Else
                GetmasterTemplateID = "10001"
            End If
            l_objOleDbDataReader.Close()
            l_objOleDbConnection.Close()
        Catch ex As Exception
            ' On any exception the trace is written and the function returns Nothing.
            Tracer.Trace("Getting master Template ID. " & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' For each template id in the Capture.templateIDs setting, separated by ||, takes every
    ''' archive row of that template with consolidated = 0. Into each such row it copies the FLD,
    ''' NUM, MEM and YN values found on the other archive rows with the same serial number but a
    ''' different template. Each query opens its own connection through getArchiveDataSet, so up to
    ''' four connections are open at once in the innermost step.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String)
        Dim l_strtemplateIDs = Split(ConfigurationSettings.AppSettings("Capture.templateIDs"), "||")
        Dim i As Integer
        Dim l_tmpTemplateID As String
        Dim l_strsql As String
        Dim ldrArchive As OleDbDataReader

        Dim ldrArchives2 As OleDbDataReader

        Dim ldrArchivefetch As OleDbDataReader
        Dim l_lngCounter1 As Integer
        Dim l_strfieldname As String
        Dim l_blncheckfieldvalue As Boolean

        Try
            For i = 0 To l_strtemplateIDs.length - 1
                l_tmpTemplateID = l_strtemplateIDs(i)
                l_strsql = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"
                ' Parameters are positional, so the template id fills the single ? above.
                ldrArchive = getArchiveDataSet(l_strsql, m_strconnection, l_tmpTemplateID.ToString)
                While ldrArchive.Read()
                    ' Get each question/value from the record
                    l_strsql = "select * from archive where serialnumber = ? and templateid <> ?"
                    ' The query does not fix the order of these source rows. When two source rows
                    ' carry a value for the same column, the one read last ends up on the target
                    ' row.
                    ldrArchives2 = getArchiveDataSet(l_strsql, m_strconnection, ldrArchive("serialnumber").ToString, l_tmpTemplateID.ToString)
                    While ldrArchives2.Read
                        ' Get the columns for that record
                        l_strsql = "select * from archive where recordid = ?"
                        ' Re-reads the source row by its recordid to obtain every column together
                        ' with its name.
                        ldrArchivefetch = getArchiveDataSet(l_strsql, m_strconnection, ldrArchives2("recordid"))
                        ldrArchivefetch.Read()
                        For l_lngCounter1 = 0 To ldrArchivefetch.FieldCount - 1
                            l_strfieldname = ldrArchivefetch.GetName(l_lngCounter1)
                            ' Worked case: a source row with fld3 = x, num2 = 0, mem1 null and
                            ' recordid 11 writes only fld3 = x to the target. num2 is skipped as
                            ' zero, mem1 as null, and recordid fails the prefix check.
                            If checkfieldname(l_strfieldname) Then
                                ' Is the value not null?
                                If Not IsDBNull(ldrArchivefetch.Item(l_lngCounter1)) Then
                                    ' Default the update column as being true 
                                    l_blncheckfieldvalue = True

                                    ' Has the field been updated before
                                    If UCase(Left(l_strfieldname, 3)) = "NUM" AndAlso ldrArchivefetch.Item(l_lngCounter1) = 0 Then
                                        l_blncheckfieldvalue = False
                                    End If
                                    ' If field has been updated before, update it
                                    If l_blncheckfieldvalue Then
                                        ' The column name comes from the reader schema and goes
                                        ' into the SQL text. The value and the target recordid are
                                        ' positional parameters, in that order.
                                        l_strsql = "update archive set " & l_strfieldname & " = ? where recordid = ?"
                                        ' The update runs through getArchiveDataSet as a reader;
                                        ' closing that reader at once also closes the connection
                                        ' it opened.
                                        getArchiveDataSet(l_strsql, m_strconnection, ldrArchivefetch.Item(l_lngCounter1), ldrArchive("recordid")).Close()
                                    End If
                                End If
                            End If
                        Next
                        ' Close archive datareader
                        ldrArchivefetch.Close()
                    End While
                    ' Close archive datareader
                    ldrArchives2.Close()
                End While
                ldrArchive.Close()
            Next
        Catch ex As Exception
            ' Any failure stops all remaining templates. Updates already made stay, because each
            ' ran on its own connection without a transaction.
            Tracer.Trace("consolidating fields." & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Returns False for DBNull and for a Double equal to zero, and True for a non-zero Double.
    ''' Every other type, such as text or Integer, gets the Boolean default False.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As System.Type, ByRef r_value As String) As Boolean
        Select Case UCase(r_type.FullName)
            Case "SYSTEM.DBNULL"
                checkfieldvalue = False
            Case "SYSTEM.DOUBLE"
                If CDbl(r_value) = 0 Then
                    checkfieldvalue = False
                Else
                    checkfieldvalue = True
                End If
            Case Else
        End Select
    End Function
    ' Perform various checks on the column name before performing the consolidation
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        Try
            'Look for fldname - yesno - text fields
            Dim l_strFirst3, l_strFirst2 As String
            l_strFirst3 = UCase(Left(r_fldname, 3))
            l_strFirst2 = UCase(Left(r_fldname, 2))
            ' Left returns the whole string when it is shorter, so a two-character name like yn
            ' still passes. For example, fld12, NUM4, memo1 and YNConsent pass, while recordid and
            ' serialnumber do not.
            If l_strFirst3 = "FLD" Or l_strFirst3 = "NUM" Or l_strFirst3 = "MEM" Or l_strFirst2 = "YN" Then
                checkfieldname = True
            Else
                checkfieldname = False
            End If
        Catch ex As Exception
            Tracer.Trace("Performing field name check. " & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDbConnection, ByVal ParamArray v_params() As Object) As OleDbDataReader
        Try
            ' Obtain a datareader to the metadatabase using the SQL statement passed
            Dim l_objOleDbCommand As OleDbCommand = New OleDbCommand(r_strsql, r_dbconn)
            l_objOleDbCommand.CommandType = CommandType.Text
            For l_intParam As Integer = 0 To v_params.Length - 1
                l_objOleDbCommand.Parameters.AddWithValue("@p" & l_intParam, v_params(l_intParam))
            Next
            Dim l_objOleDbDataReader As OleDbDataReader = l_objOleDbCommand.ExecuteReader()
            getMetaDataSet = l_objOleDbDataReader
        Catch ex As Exception
            Tracer.Trace("Carrying out SQL action against metadata" & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Each call opens a new archive connection that backs the returned reader. Closing the reader
    ''' closes it.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, ByVal ParamArray v_params() As Object) As OleDbDataReader
        ' On failure Nothing is returned after a trace, so a caller's Read then throws into that
        ' caller's own catch.
        Try
            ' Obtain a datareader to the metadatabase using the SQL statement passed
            Dim l_ArchiveCon As OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim l_objOleDbCommand As OleDbCommand = New OleDbCommand(r_strsql, l_ArchiveCon)
            l_objOleDbCommand.CommandType = CommandType.Text
            For l_intParam As Integer = 0 To v_params.Length - 1
                l_objOleDbCommand.Parameters.AddWithValue("@p" & l_intParam, v_params(l_intParam))
            Next
            ' CloseConnection ties the connection's life to the reader, which is why consolidate
            ' closes each reader as soon as it is done with it, including the one from an update.
            Dim l_objOleDbDataReader As OleDbDataReader = l_objOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection)
            getArchiveDataSet = l_objOleDbDataReader
        Catch ex As Exception
            Tracer.Trace("Carrying out SQL action against archive database." & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    ' Referred Wrapper Questions
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDbDataReader
        ' Builds the query with the form id concatenated as a number, so only an integer reaches
        ' the SQL text. Unlike PopulateGenericItems, the element name and parentage come from the
        ' joined XMLdocFields table rather than from Fields. Returns Nothing after a trace if the
        ' connection or query fails.
        Dim l_strSQL As String
        Try
            ' Obtain a connection to the metadatabase
            Dim l_objOleDbConnection As OleDbConnection = MakeMetaDataConnection()

            ' Obtain a datareader to the metadatabase using the above SQL statemnt
            l_strSQL = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage  FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"
            ' Closing the returned reader closes this connection.
            GetWrapperQuestions = New OleDbCommand(l_strSQL, l_objOleDbConnection).ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            Tracer.Trace("Getting Wrapper Questions. " & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function

    ' Connect to MetaData Database
    Public Function MakeMetaDataConnection() As OleDbConnection
        ' Opens a new connection on every call, and the caller owns it and must close it. On
        ' failure the trace includes the connection string and stack, and Nothing is returned, so
        ' callers fail later when they use it.
        Try
            'Create a new connection to the MetaData database, and set some initial properties
            Dim l_objOleDbConnection As OleDbConnection = New OleDbConnection(m_strMetaDataConnString)

            'Open up the database, ready for reading from!
            l_objOleDbConnection.Open()
            MakeMetaDataConnection = l_objOleDbConnection

        Catch ex As Exception
            Tracer.Trace("Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")" & ex.Message & ex.StackTrace, True, "", False)
            Exit Function
        End Try
    End Function

    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDbConnection
        ' Same pattern as MakeMetaDataConnection, but with the connection string the caller
        ' passes; getArchiveDataSet is its only caller in this class.
        Try
            'Create a new connection to the MetaData database, and set some initial properties
            Dim l_objOleDbConnection As OleDbConnection = New OleDbConnection(r_connstring)

            'Open up the database, ready for reading from!
            l_objOleDbConnection.Open()
            MakeArchiveDataConnection = l_objOleDbConnection

        Catch ex As Exception
            Tracer.Trace("Error Connecting to MetaData Database (with " & r_connstring & " connection string " & ex.Message, True, "", False)
            Exit Function
        End Try
    End Function
    ' Get the field name based on the XML information provided
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, _
                                           ByVal v_XMLParentage As String, _
                                           ByVal v_idappform As Integer, _
                                           ByRef r_dbconn As OleDbConnection) As String

        ' Looks up the archive column name mapped to an XML element and parentage, matching
        ' v_idappform against templateid as text. A found row gives its first value, and no row
        ' gives description, the same name GetFileDescription reads by default. Any exception,
        ' including a failed query returning Nothing or a null column value, gives fld1.
        Try
            ' Get a data reader containing all the information for a field
            Dim l_ldrDataReader As OleDbDataReader
            Dim l_strXMLQuery As String
            l_strXMLQuery = "select scanimagefieldname from fields " & _
                            " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                            " where templateid = ? and " & _
                            " xmlelementname = ? and xmlparentage = ?"
            ' Parameters fill the ? marks in order: template id, element name, parentage. If()
            ' turns Nothing into an empty string for the last two.
            l_ldrDataReader = getMetaDataSet(l_strXMLQuery, r_dbconn, CStr(v_idappform), If(v_XMLelementName, ""), If(v_XMLParentage, ""))
            l_ldrDataReader.Read()
            If l_ldrDataReader.HasRows Then
                GetFldnameGivenXMLInfo = l_ldrDataReader.Item(0)
                l_ldrDataReader.Close()
                Exit Function
            End If
            l_ldrDataReader.Close()
            GetFldnameGivenXMLInfo = "description"
        Catch
            GetFldnameGivenXMLInfo = "fld1"
        Finally
        End Try
    End Function


End Class
