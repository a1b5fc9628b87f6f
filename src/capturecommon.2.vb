' Fills an XML proposal document from scanned-form records in an OleDb archive database, guided by
' a metadata database whose Fields rows map an archive column to an XML element name and a
' pipe-separated chain of ancestor names. PopulateGenericItems and populateWrapperFields read
' those mappings and pass each one to addDetailsPlanning, while the addDetailsdirect overloads
' write given values into elements matched by their parents' names. PopulateFileAttachmentLeaves
' packs each archived image into a CAB file, records the paths in its archive row and adds a
' FileAttachment entry per file. consolidate copies non-empty data fields between archive rows
' that share a serial number. Metadata connections are opened per call by MakeMetaDataConnection,
' archive connections come from a string the caller passes, and most failures are logged through
' ResolutionError rather than thrown.
Imports System.Xml
Imports System.Web.Mail
Imports System.Configuration

Public Class CaptureCommon
    Inherits SMTPEMail

    ''' <summary>
    ''' Holds the full ToString text, stack trace included, of the last exception caught in send;
    ''' nothing shown clears it, so it still holds an earlier failure after a later success.
    ''' </summary>
    Dim errorMessage As String

    'metadata connection string 
    Dim m_strMetaDataConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Ole DB Services=-4;Data Source=" & _
                                           System.Configuration.ConfigurationSettings.AppSettings("Capture.MetaDataBase.Location")

    ''' <summary>
    ''' Field initialisers run as part of construction, so each instance fixes its metadata
    ''' connection string from the Capture.MetaDataBase.Location setting as read at that moment.
    ''' </summary>
    Public Sub New()
        MyBase.New(System.Windows.Forms.Application.StartupPath & "\Errors\", "Capture1.3", "")
    End Sub

    ''' <summary>
    ''' Writes the raw serial number into RefNum and its formatted form into FormattedRefNum, only
    ''' where the element's direct parent is named Proposal, compared case-insensitively by the
    ''' single-parent overload; serial 1234 gives DC-00001234.
    ''' </summary>
    Public Function PopulateNonTemplateInformation(ByRef m_objResolutionXMLDoc As Xml.XmlDocument, ByVal v_serialnumber As String)
        'add reference been populated
        addDetailsdirect(m_objResolutionXMLDoc, v_serialnumber, "RefNum", "Proposal")
        addDetailsdirect(m_objResolutionXMLDoc, formatRefNo(v_serialnumber), "FormattedRefNum", "Proposal")

    End Function

    ''' <summary>
    ''' Maps every metadata field of the current row's template onto the XML document.
    ''' r_objDataReader must already sit on a row with a templateid column; each usable Fields row
    ''' names a column of r_objDataReader to copy plus the element and parent chain to put it in.
    ''' Returns True after all rows, False after logging any exception.
    ''' </summary>
    Public Function PopulateGenericItems(ByRef m_objResolutionXMLDoc As Xml.XmlDocument, ByRef r_objDataReader As OleDb.OleDbDataReader) As Boolean
        Dim addSQL As Boolean
        Dim dbconn1 As OleDb.OleDbConnection
        Try

            dbconn1 = MakeMetaDataConnection()
            Dim strsql As String
            strsql = "SELECT Fields.*, AppFormPages.TemplateID  FROM AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage WHERE (((AppFormPages.TemplateID)=?));"

            Dim dbreadercmd As OleDb.OleDbCommand
            Dim dbreader As OleDb.OleDbDataReader

            dbreadercmd = New OleDb.OleDbCommand(strsql, dbconn1)
            dbreadercmd.CommandType = CommandType.Text
            ' OleDb binds ? placeholders by position, so the name given to the parameter does not
            ' matter.
            dbreadercmd.Parameters.AddWithValue("?", r_objDataReader("templateid").ToString())
            dbreader = dbreadercmd.ExecuteReader

            Do While dbreader.Read()

                ' A field row is used only with a scan field name and a non-empty element name and
                ' parentage; the IsDBNull test comes first so Len only sees a present value.
                addSQL = True
                If IsDBNull(dbreader("scanimagefieldname")) Then
                    addSQL = False
                End If
                If IsDBNull(dbreader("XMLelementName")) Then
                    addSQL = False
                ElseIf Len(dbreader("XMLelementName")) = 0 Then
                    addSQL = False
                End If
                If IsDBNull(dbreader("xmlparentage")) Then
                    addSQL = False
                ElseIf Len(dbreader("xmlparentage")) = 0 Then
                    addSQL = False
                End If

                If addSQL Then
                    ' addDetailsPlanning logs and swallows its own errors, so one bad mapping does
                    ' not stop the loop.
                    addDetailsPlanning(m_objResolutionXMLDoc, dbreader("scanimagefieldname"), r_objDataReader, dbreader("XMLelementName"), dbreader("xmlparentage"))
                End If

            Loop
            dbreader.Close()
            dbconn1.Close()
            PopulateGenericItems = True
        Catch ex As Exception
            ResolutionError.detailedError(ex.Message, "Error in PopulateGenericItems", False)
            PopulateGenericItems = False
        Finally
            ' Close on an already closed connection does nothing, so after success this repeats
            ' harmlessly, and after an exception it releases the connection the try block never
            ' closed.
            If Not dbconn1 Is Nothing Then dbconn1.Close()
        End Try

    End Function
    ''' <summary>
    ''' Builds and sends one message through SmtpMail. Empty addresses, a missing base message or a
    ''' failed attachment step are logged and returned as result codes before any send is tried;
    ''' exceptions become result codes instead of reaching the caller.
    ''' </summary>
    Public Function send(ByVal v_strTo As String, _
                         ByVal v_strFrom As String, _
                         ByVal v_strSubject As String, _
                         ByVal v_strEMailBody As String, _
                         ByVal v_strSMTPServer As String, _
                         ByVal v_objAttachments As ArrayList) As SMTPEMail.ClassResult

        Try
            ' In VB string comparison Nothing equals "", so a Nothing address is rejected here
            ' too.
            If v_strTo = "" Then
                ResolutionError.detailedError("Email to not set", "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If

            If v_strFrom = "" Then
                ResolutionError.detailedError("Email from not set", "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If

            ' A Nothing message from CreateBaseMailMessage is reported as a general error before
            ' the property sets below could fail on it.
            Dim objMailMessage As System.Web.Mail.MailMessage = CreateBaseMailMessage(v_strSMTPServer)

            If objMailMessage Is Nothing Then
                ResolutionError.detailedError("Email message not created", "Sending Email", False)
                Return ClassResult.RESULT_ERROR_GENERAL
            End If

            objMailMessage.To = v_strTo
            objMailMessage.From = v_strFrom
            objMailMessage.Subject = v_strSubject
            objMailMessage.Body = v_strEMailBody

            ' Only a Nothing list skips this step; an empty list still goes through
            ' AddAttachments. A non-success code is logged and handed back unchanged, so the
            ' caller sees the specific attachment error.
            If Not v_objAttachments Is Nothing Then
                Dim eResult As ClassResult = AddAttachments(objMailMessage, v_objAttachments)

                If eResult <> ClassResult.RESULT_SUCESSFUL Then
                    ResolutionError.detailedError("Error creating" & CStr(eResult), "Sending Email - Adding attachment", False)
                    Return eResult
                End If
            End If

            ' The inner Try separates a failure of the send itself, logged with its whole
            ' inner-exception chain, from setup failures caught by the outer handler.
            Try
                SmtpMail.Send(objMailMessage)
                Return ClassResult.RESULT_SUCESSFUL

            Catch expsendFinal As Exception
                errorMessage = expsendFinal.ToString()
                ResolutionError.detailedError(expsendFinal.Message, "Final Sending Email", False)
                ' Reassigning expsendFinal moves one level down per pass, writing each nested
                ' exception until the innermost one, whose InnerException is Nothing.
                While Not expsendFinal.InnerException Is Nothing
                    ResolutionError.WriteErrorOnly(expsendFinal.InnerException.ToString(), "InnerException details")
                    expsendFinal = expsendFinal.InnerException

                End While
                Return ClassResult.RESULT_ERROR_MESSAGE_SEND
            End Try
        Catch exp As Exception
            ' Setup failures are only stored in errorMessage, not logged, and share the
            ' RESULT_ERROR_MESSAGE_SEND code with send failures.
            errorMessage = exp.ToString()
            Return ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try

    End Function
    ''' <summary>
    ''' Sets the text of the first element named v_XMLElementname whose ancestors match v_parentage,
    ''' nearest first, from column v_field of r_objDataReader. For parentage Applicant|Proposal and
    ''' element Name, a Name qualifies only if its parent is Applicant and its grandparent Proposal,
    ''' ignoring case; the element name itself matches case-sensitively. Only one node is written
    ''' even when several qualify.
    ''' </summary>
    Public Shared Function addDetailsPlanning(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_field As String, ByRef r_objDataReader As OleDb.OleDbDataReader, ByVal v_XMLElementname As String, ByVal v_parentage As String)
        Dim k As Integer, i As Integer
        Dim foundit As Boolean
        Dim nodex As XmlNode
        Dim nodesx As XmlNodeList
        Dim originalplace As XmlNode

        Try

            ' Empty segments from leading, trailing or doubled pipes are skipped below, so
            ' |Applicant| checks just the parent.
            Dim partsArray As Object = v_parentage.Split("|")

            nodesx = r_objResolutionXMLDoc.GetElementsByTagName(v_XMLElementname)

            ' With no element of that name the outer loop never runs, foundit stays True and nodex
            ' stays Nothing, so the write below throws and the catch logs the mismatch message.
            foundit = True
            For k = 0 To nodesx.Count - 1

                nodex = nodesx.Item(k)

                'long version with array
                foundit = True
                ' originalplace climbs a level only after a segment matches; once one fails it
                ' stays put and foundit cannot become True again for this node.
                originalplace = nodex.ParentNode
                For i = 0 To partsArray.length - 1

                    If partsArray(i) <> "" Then

                        If UCase(originalplace.Name.ToString) = UCase(partsArray(i)) Then
                            originalplace = originalplace.ParentNode
                        Else
                            foundit = False
                        End If
                    End If

                Next

                ' Leaving on the first full match keeps nodex on that node; if the last candidate
                ' fails, foundit ends False and nothing is written.
                If foundit Then
                    Exit For
                End If

            Next


            If foundit Then
                nodex.InnerText = r_objDataReader(v_field).ToString()
            End If

        Catch expexs As Exception
            ' Any failure, a column missing from r_objDataReader included, is logged with this
            ' mismatch wording and swallowed.
            ResolutionError.detailedError(expexs.Message, "Adding " & v_field & ". Field name (" & v_field & ") does not match XML field (" & v_XMLElementname & " - " & v_parentage & ")", False)
        End Try

    End Function

    ''' <summary>
    ''' Writes v_valuetoInsert into every element named r_elementname whose four nearest ancestors
    ''' carry exactly the four given names, case included. The nested Ifs climb further only after
    ''' the nearer ancestor matched, and the first exception stops the loop, leaving later elements
    ''' unwritten.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String, ByRef r_GreatGreatGrandParentName As String)
        Dim k As Integer
        Dim nodex As XmlNode
        Dim nodesx As XmlNodeList

        Try

            nodesx = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For k = 0 To nodesx.Count - 1

                If nodesx.Item(k).ParentNode.Name.ToString() = r_parentName Then
                    If nodesx.Item(k).ParentNode.ParentNode.Name.ToString() = r_grandParentName Then
                        If nodesx.Item(k).ParentNode.ParentNode.ParentNode.Name.ToString() = r_GreatGrandParentName Then
                            If nodesx.Item(k).ParentNode.ParentNode.ParentNode.ParentNode.Name.ToString() = r_GreatGreatGrandParentName Then
                                nodex = nodesx.Item(k)
                                nodex.InnerText = v_valuetoInsert.ToString()
                            End If

                        End If
                    End If
                End If
            Next


        Catch expexs As Exception
            ResolutionError.detailedError(expexs.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function


    ''' <summary>
    ''' Three-ancestor form of the same exact, case-sensitive test; every matching element is
    ''' written, not only the first.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String, ByRef r_GreatGrandParentName As String)
        Dim k As Integer
        Dim nodex As XmlNode
        Dim nodesx As XmlNodeList

        Try

            nodesx = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For k = 0 To nodesx.Count - 1

                If nodesx.Item(k).ParentNode.Name.ToString() = r_parentName Then
                    If nodesx.Item(k).ParentNode.ParentNode.Name.ToString() = r_grandParentName Then
                        If nodesx.Item(k).ParentNode.ParentNode.ParentNode.Name.ToString() = r_GreatGrandParentName Then
                            nodex = nodesx.Item(k)
                            nodex.InnerText = v_valuetoInsert.ToString()
                        End If
                    End If
                End If
            Next


        Catch expexs As Exception
            ResolutionError.detailedError(expexs.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function

    ''' <summary>
    ''' Two-ancestor form: parent and grandparent names must equal the given names exactly.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String, ByRef r_grandParentName As String)
        Dim k As Integer
        Dim nodex As XmlNode
        Dim nodesx As XmlNodeList

        Try

            nodesx = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For k = 0 To nodesx.Count - 1

                If nodesx.Item(k).ParentNode.Name.ToString() = r_parentName Then
                    If nodesx.Item(k).ParentNode.ParentNode.Name.ToString() = r_grandParentName Then
                        nodex = nodesx.Item(k)
                        nodex.InnerText = v_valuetoInsert.ToString()
                    End If
                End If
            Next


        Catch expexs As Exception
            ResolutionError.detailedError(expexs.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function

    ''' <summary>
    ''' The only overload comparing the parent name case-insensitively, so a RefNum under PROPOSAL
    ''' matches parent Proposal.
    ''' </summary>
    Public Shared Function addDetailsdirect(ByRef r_objResolutionXMLDoc As XmlDocument, ByVal v_valuetoInsert As String, ByRef r_elementname As String, ByRef r_parentName As String)
        Dim k As Integer
        Dim nodex As XmlNode
        Dim nodesx As XmlNodeList

        Try

            nodesx = r_objResolutionXMLDoc.GetElementsByTagName(r_elementname)

            For k = 0 To nodesx.Count - 1

                If UCase(nodesx.Item(k).ParentNode.Name.ToString()) = UCase(r_parentName) Then
                    nodex = nodesx.Item(k)
                    nodex.InnerText = v_valuetoInsert.ToString()
                End If
            Next


        Catch expexs As Exception
            ResolutionError.detailedError(expexs.Message, "Trying to add database value: " & v_valuetoInsert & " to XML field: " & r_elementname, False)
        End Try

    End Function

    ''' <summary>
    ''' For the current row's serial number, packs each archive image into a CAB file, stores the
    ''' CAB and image paths back in that archive row, and adds a FileAttachment entry per file
    ''' through Common.addfileAttachmentLeavesPP. The first FileName element then receives
    ''' r_XMLFilename. Errors go to message boxes rather than the log, and any failure returns
    ''' False.
    ''' </summary>
    Public Shared Function PopulateFileAttachmentLeaves(ByRef r_ConnString As String, _
                                                        ByRef r_objDataReader As OleDb.OleDbDataReader, _
                                                        ByVal v_objXMLdocument As XmlDocument, _
                                                        ByRef r_XMLFilename As String, _
                                                        ByVal v_apptype As String) As Boolean
        Dim dbconn As OleDb.OleDbConnection
        Dim dbconn1 As OleDb.OleDbConnection

        Try
            Dim dbreader As OleDb.OleDbDataReader
            Dim dbcmd As OleDb.OleDbCommand

            dbconn = New OleDb.OleDbConnection
            dbconn.ConnectionString = r_ConnString
            dbconn.Open()

            ' A second connection on the same string runs the per-row updates while dbconn stays
            ' busy with the open archive reader; it is opened and closed once per row.
            dbconn1 = New OleDb.OleDbConnection
            dbconn1.ConnectionString = r_ConnString

            Dim strsql As String
            strsql = "select * from archive where [serialnumber] = ?"


            dbcmd = New OleDb.OleDbCommand(strsql, dbconn)
            dbcmd.CommandType = CommandType.Text
            dbcmd.Parameters.AddWithValue("?", r_objDataReader("serialnumber").ToString())
            dbreader = dbcmd.ExecuteReader

            Dim mailserver As String = ConfigurationSettings.AppSettings("Capture.EmailErrorLocation")
            Dim CABARCDirectory As String = ConfigurationSettings.AppSettings("Capture.CABARCDirectory")
            ' emailof is typed Object, so GetCABFileFullPath and CreateCABFile are resolved by
            ' late binding at run time.
            Dim emailof As Object = New SMTPEMail(mailserver, "Capture", CABARCDirectory)

            Dim dbCABcmd As OleDb.OleDbCommand
            Dim strCABCommand As String
            Dim mem01 As String
            Dim FileName As String
            Dim strCheckFileName As String
            Dim CABFileName As String
            Dim CreateCAB As Boolean
            Dim lngCABResult As Long

            While dbreader.Read
                ' The setting and imagereference are joined with no separator added, so a bare
                ' file name in the column needs the setting to end with one.
                strCheckFileName = ConfigurationSettings.AppSettings("Capture.FileLocation") & dbreader("imagereference")
                mem01 = dbreader("mem01").ToString()

                FileName = System.IO.Path.GetFileName(strCheckFileName)
                ' The XML entry gets the bare name after CheckDocumentName, while the archive row
                ' keeps the full path.
                FileName = SAPApplication.CheckDocumentName(FileName)

                CABFileName = emailof.GetCABFileFullPath(strCheckFileName)

                If strCheckFileName <> "" Then

                    lngCABResult = emailof.CreateCABFile(CABFileName, strCheckFileName)
                    ' Any result of CreateCABFile but success returns False at once.
                    ' CAB files, archive updates and XML attachments from earlier rows stay in
                    ' place.
                    If lngCABResult <> ClassResult.RESULT_SUCESSFUL Then
                        MsgBox("Error creating CAB file")
                        CreateCAB = False
                        Return False
                    End If

                    CreateCAB = True

                Else
                    CreateCAB = False
                    Return False
                End If

                If CreateCAB Then

                    If dbconn1.State <> ConnectionState.Open Then
                        dbconn1.Open()
                    End If

                    strCABCommand = "update archive set cabfilename=?, filename = ? where recordid = ?"
                    Dim dbCABTransaction As System.Data.OleDb.OleDbTransaction
                    ' Each row's update runs in its own ReadCommitted transaction. More than one
                    ' affected row is rolled back; zero still commits; either way the attachment
                    ' entry below is still added.
                    dbCABTransaction = dbconn1.BeginTransaction(IsolationLevel.ReadCommitted)
                    dbCABcmd = New OleDb.OleDbCommand(strCABCommand, dbconn1, dbCABTransaction)
                    dbCABcmd.CommandType = CommandType.Text
                    ' Parameters follow placeholder order: CAB path, image path, recordid; a
                    ' Nothing CAB path is sent as an empty string.
                    dbCABcmd.Parameters.AddWithValue("?", If(CABFileName, ""))
                    dbCABcmd.Parameters.AddWithValue("?", strCheckFileName)
                    dbCABcmd.Parameters.AddWithValue("?", dbreader("recordid"))
                    Dim Totaloc As Integer = dbCABcmd.ExecuteNonQuery

                    If Totaloc > 1 Then
                        dbCABTransaction.Rollback()
                        MsgBox("too many records affected - cancelling process")
                    Else
                        dbCABTransaction.Commit()
                    End If

                    dbCABcmd.Dispose()
                    dbconn1.Close()

                    ' The entry's description comes from the row's mem01 column.
                    Dim cCommon As New Common()
                    cCommon.addfileAttachmentLeavesPP(v_objXMLdocument, FileName, mem01, CABFileName, v_apptype)
                End If
            End While
            dbreader.Close()

            Dim tmpNode As XmlNode

            ' Only the first FileName element in document order is set; with none present Item(0)
            ' is Nothing and the exception returns False after the message boxes.
            tmpNode = v_objXMLdocument.GetElementsByTagName("FileName").Item(0)
            tmpNode.InnerText = r_XMLFilename


            dbconn.Close()

            PopulateFileAttachmentLeaves = True

        Catch exp As Exception
            MsgBox(exp.Message)
            MsgBox(exp.Source)
            PopulateFileAttachmentLeaves = False
        Finally
            ' Closing the connection also ends its reader on the early returns.
            If Not dbconn Is Nothing Then dbconn.Close()
            If Not dbconn1 Is Nothing Then dbconn1.Close()


        End Try

    End Function

    ''' <summary>
    ''' Fills named children of the first child of the first element called v_apptype. Drawing
    ''' number, revision and sheet are always 1, a and 1; addnodevalue writes only the first match
    ''' of each name and silently skips missing ones.
    ''' </summary>
    Public Function addapplicationformLeaves(ByVal v_objXMLdocument As XmlDocument, _
                                             ByVal v_strCheckFileName As String, _
                                             ByVal v_filedescription As String, _
                                             ByVal v_apptype As String, _
                                             ByVal v_CabFileName As String)
        Try
            Dim ParentNode As XmlNode
            Dim CurrentNode As XmlNode

            ParentNode = v_objXMLdocument.GetElementsByTagName(v_apptype).Item(0)

            ' If that first child is not an element, such as a comment, none of the names below
            ' match it.
            CurrentNode = ParentNode.FirstChild

            ' populate file-specific fields
            addnodevalue("FileName", CurrentNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", CurrentNode, v_filedescription)
            addnodevalue("CABFilename", CurrentNode, System.IO.Path.GetFileName(v_CabFileName))
            ' need to get drawing numbers, sheet numbers & revision number 
            addnodevalue("DrawingNumber", CurrentNode, "1")
            addnodevalue("RevisionNumber", CurrentNode, "a")
            addnodevalue("SheetNumber", CurrentNode, "1")
            ' Get the type of application from a list - can be populated in InitialiseVariables with a list of application types
            addnodevalue("AssociatedApplication", CurrentNode, v_apptype)

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' v_nodename is an XPath expression relative to r_node, so a plain name selects direct
    ''' children with that exact, case-sensitive name. With no match Item(0) is Nothing, the
    ''' assignment throws and the empty Catch discards it, leaving the node unchanged without a log.
    ''' </summary>
    Private Function addnodevalue(ByVal v_nodename As String, ByRef r_node As XmlNode, ByVal v_nodevalue As String)
        Try
            Dim tmpNodeList As XmlNodeList
            tmpNodeList = r_node.SelectNodes(v_nodename)
            Dim tmpNode As XmlNode
            tmpNode = tmpNodeList.Item(0)
            tmpNode.InnerText = v_nodevalue
        Catch

        End Try

    End Function

    ''' <summary>
    ''' Case-insensitive counterpart of addnodevalue: compares names of r_node's direct children
    ''' literally, not as XPath, and writes only the first match; a name with no matching child
    ''' leaves the node unchanged and any exception is discarded silently.
    ''' </summary>
    Private Function addnodevaluePP(ByVal v_nodename As String, ByRef r_node As XmlNode, ByVal v_nodevalue As String)
        Try
            Dim i As Integer
            Dim nodesx As XmlNodeList
            nodesx = r_node.ChildNodes
            For i = 0 To nodesx.Count

                If UCase(nodesx.Item(i).Name) = UCase(v_nodename) Then
                    Dim nodex As XmlNode
                    nodex = nodesx.Item(i)
                    nodex.InnerText = v_nodevalue

                    Exit For
                End If
            Next

        Catch

        End Try

    End Function

    ''' <summary>
    ''' Removes the r_index-th element named v_nodename, counted from zero in document order:
    ''' RemoveAll clears its children and attributes, then it is detached. With no Try, a missing
    ''' node or an index past the end raises an exception in the caller.
    ''' </summary>
    Public Function deletenode(ByVal v_objXMLdocument As XmlDocument, ByVal v_nodename As String, ByRef r_index As Integer)
        Dim nodeapplicant As XmlNode
        nodeapplicant = v_objXMLdocument.GetElementsByTagName(v_nodename).Item(r_index)
        nodeapplicant.RemoveAll()
        nodeapplicant.ParentNode.RemoveChild(nodeapplicant)

    End Function

    ''' <summary>
    ''' Adds one FileAttachment per call by deep-cloning the first FileAttachment and appending the
    ''' clone to the first FileAttachments element. The clone starts with all of that template's
    ''' values, so any child not found below keeps the template's text.
    ''' </summary>
    Public Function addfileAttachmentLeavesPP(ByVal v_objXMLdocument As XmlDocument, _
                                                ByVal v_strCheckFileName As String, _
                                                ByVal v_filedescription As String, _
                                                ByVal v_CABFileName As String, _
                                                ByVal v_Applicationtype As String)

        Try

            Dim ParentNode As XmlNode
            Dim CurrentNode As XmlNode
            Dim NewNode As XmlNode

            ParentNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            ' Item(0) is always the original first entry, so every call copies the same template
            ' and never a clone added earlier.
            CurrentNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            'Add the new node at this location

            NewNode = CurrentNode.CloneNode(True)
            ' The clone is attached before filling, so the writes below change the live document.
            ParentNode.AppendChild(NewNode)

            ' populate file-specific fields
            addnodevaluePP("FileName", NewNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevaluePP("Description", NewNode, v_filedescription)
            addnodevaluePP("CABFilename", NewNode, System.IO.Path.GetFileName(v_CABFileName))
            ' need to get drawing numbers, sheet numbers & revision number 
            addnodevaluePP("DrawingNumber", NewNode, "1")
            addnodevaluePP("RevisionNumber", NewNode, "a")
            addnodevaluePP("SheetNumber", NewNode, "1")
            ' Get the type of application from a list - can be populated in InitialiseVariables with a list of application types
            addnodevaluePP("AssociatedApplication", NewNode, v_Applicationtype)

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' Same clone-and-append steps as addfileAttachmentLeavesPP, but drawing, sheet and revision
    ''' come from the caller and child names go through addnodevalue, so their case must match
    ''' exactly.
    ''' </summary>
    Public Function addfileAttachmentLeaves(ByVal v_objXMLdocument As XmlDocument, _
                                                ByVal v_strCheckFileName As String, _
                                                ByVal v_filedescription As String, _
                                                ByVal v_CABFileName As String, _
                                                ByVal v_Applicationtype As String, _
                                                ByVal v_DrawingNumber As String, _
                                                ByVal v_SheetNumber As String, _
                                                ByVal v_RevisionNumber As String)

        Try

            Dim ParentNode As XmlNode
            Dim CurrentNode As XmlNode
            Dim NewNode As XmlNode

            ParentNode = v_objXMLdocument.GetElementsByTagName("FileAttachments").Item(0)
            CurrentNode = v_objXMLdocument.GetElementsByTagName("FileAttachment").Item(0)
            'Add the new node at this location

            NewNode = CurrentNode.CloneNode(True)
            ParentNode.AppendChild(NewNode)

            ' populate file-specific fields
            addnodevalue("FileName", NewNode, System.IO.Path.GetFileName(v_strCheckFileName))
            addnodevalue("Description", NewNode, v_filedescription)
            addnodevalue("CABFilename", NewNode, System.IO.Path.GetFileName(v_CABFileName))
            addnodevalue("DrawingNumber", NewNode, v_DrawingNumber)
            addnodevalue("RevisionNumber", NewNode, v_RevisionNumber)
            addnodevalue("SheetNumber", NewNode, v_SheetNumber)
            ' Get the type of application from a list - can be populated in InitialiseVariables with a list of application types
            addnodevalue("AssociatedApplication", NewNode, v_Applicationtype)

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Populating Wrapper file attachment leaves", False)
        End Try

    End Function

    ''' <summary>
    ''' Pads the serial with leading zeros to eight characters after DC-: 1234 gives DC-00001234,
    ''' while 123456789 is already longer and gives DC-123456789.
    ''' </summary>
    Private Function formatRefNo(ByVal v_serialnumber) As String
        formatRefNo = "DC-" & v_serialnumber.padleft(8, "0")
    End Function

    ''' <summary>
    ''' Fills the proposal wrapper: fixed attachment values under ProposalXML, the row's
    ''' SerialNumber and its formatted form under DSPlanningPortalProposal1_1, and r_nameofform as
    ''' both ContactsFrom and Description. Every wrapper question of form r_appformid then copies a
    ''' column of r_objDataReader through addDetailsPlanning. Any exception, such as a non-numeric
    ''' r_appformid in its conversion to Integer, is logged and ends filling there.
    ''' </summary>
    Public Function populateWrapperFields(ByRef XMLDoc As XmlDocument, ByRef XMLFileName As String, ByRef r_objDataReader As OleDb.OleDbDataReader, ByRef r_strUID As String, ByRef r_nameofform As String, ByRef r_appformid As String)
        'add file name ***
        Dim formattedrefno As String
        Dim WrapperQuestionDataReader As OleDb.OleDbDataReader
        Try
            addDetailsdirect(XMLDoc, XMLFileName, "FileName", "ProposalXML")
            addDetailsdirect(XMLDoc, "FullPlanningProposal.CAB", "CABFilename", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "DrawingNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "a", "RevisionNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "1", "SheetNumber", "ProposalXML")
            addDetailsdirect(XMLDoc, "Capture Proposal Complete XML", "Description", "ProposalXML")

            addDetailsdirect(XMLDoc, r_objDataReader("SerialNumber"), "RefNum", "DSPlanningPortalProposal1_1")
            formattedrefno = formatRefNo(r_objDataReader("SerialNumber"))
            addDetailsdirect(XMLDoc, formattedrefno, "FormattedRefNum", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "ContactsFrom", "DSPlanningPortalProposal1_1")
            addDetailsdirect(XMLDoc, r_nameofform, "Description", "DSPlanningPortalProposal1_1")

            'Get rest of questions
            WrapperQuestionDataReader = GetWrapperQuestions(r_appformid)

            ' Unlike PopulateGenericItems, rows are not screened, so a DBNull name or parentage
            ' throws in its String conversion and ends the loop in the catch; a Nothing reader
            ' from GetWrapperQuestions also throws here.
            While WrapperQuestionDataReader.Read
                addDetailsPlanning(XMLDoc, WrapperQuestionDataReader("ScanImageFieldName"), r_objDataReader, WrapperQuestionDataReader("XMLelementName"), WrapperQuestionDataReader("XMLParentage"))
            End While
            WrapperQuestionDataReader.Close()

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Populating Wrapper Fields", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns column v_field as a String, or v_DefaultValue when it holds DBNull or cannot be read
    ''' at all, for example when no such column exists.
    ''' </summary>
    Public Function GetField(ByVal v_objdatareader As OleDb.OleDbDataReader, ByVal v_field As String, ByVal v_DefaultValue As String) As String
        Try
            If IsDBNull(v_objdatareader(v_field)) Then
                GetField = v_DefaultValue
                Exit Function
            Else
                GetField = v_objdatareader(v_field)
            End If
        Catch
            GetField = v_DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns column v_fieldname, description by default, or an empty string for DBNull. A missing
    ''' templateID column is logged and yields Nothing; a missing description column is swallowed by
    ''' the inner Try and also yields Nothing, not an empty string.
    ''' </summary>
    Public Function GetFileDescription(ByVal v_objdatareader As OleDb.OleDbDataReader, Optional ByVal v_fieldname As String = "description")
        Try

            Dim strTemplateID As String
            Dim strThisValue As String

            strTemplateID = v_objdatareader("templateID")

            Try
                If IsDBNull(v_objdatareader(v_fieldname)) Then
                    strThisValue = ""
                    GetFileDescription = strThisValue
                    Exit Function
                Else
                    strThisValue = v_objdatareader(v_fieldname)
                End If
            Catch
            End Try

            GetFileDescription = strThisValue
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Getting File attachment description", False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the column named r_fieldname of the application form owning page template
    ''' r_templateID. The name is written into the SQL text, so it must be a column of
    ''' applicationforms; the template id is a parameter, Nothing sent as an empty string. With no
    ''' row, dbreader(0) throws, is logged, and the result is Nothing.
    ''' </summary>
    Public Function GetApplicationFormInfo(ByRef r_templateID As String, ByRef r_fieldname As String) As String
        Dim dbconn As OleDb.OleDbConnection
        Try
            Dim dbcmd As OleDb.OleDbCommand
            Dim dbreader As OleDb.OleDbDataReader
            Dim strsql As String
            Dim strformvalue As String

            dbconn = MakeMetaDataConnection()
            strsql = "select " & r_fieldname & " from applicationforms where id_appform = (select id_appform from appformpages where templateid=?)"

            dbcmd = New OleDb.OleDbCommand(strsql, dbconn)
            dbcmd.CommandType = CommandType.Text
            dbcmd.Parameters.AddWithValue("?", If(r_templateID, ""))
            dbreader = dbcmd.ExecuteReader

            dbreader.Read()

            strformvalue = dbreader(0)

            dbconn.Close()

            GetApplicationFormInfo = strformvalue

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Getting application form information", False)
        Finally
            If Not dbconn Is Nothing Then dbconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the template id of page 1, compared as the text '1', of the same application form as
    ''' r_templateID. No row gives the fixed id 10001; an error gives Nothing after logging, and
    ''' closing the connection in Finally ends the reader.
    ''' </summary>
    Public Function GetmasterTemplateID(ByRef r_templateID) As String
        Dim dbconn As OleDb.OleDbConnection
        Try
            Dim dbcmd As OleDb.OleDbCommand
            Dim dbreader As OleDb.OleDbDataReader
            Dim strsql As String

            dbconn = MakeMetaDataConnection()
            strsql = "select templateid from appformpages where id_appform = " & _
                     "(select id_appform from appformpages where templateid=?) and pagenumber='1'"

            dbcmd = New OleDb.OleDbCommand(strsql, dbconn)
            dbcmd.CommandType = CommandType.Text
            dbcmd.Parameters.AddWithValue("?", Convert.ToString(r_templateID))
            dbreader = dbcmd.ExecuteReader

            dbreader.Read()

            ' HasRows reports whether the query returned anything; the value read is the first
            ' row's templateid.
            If dbreader.HasRows Then
                GetmasterTemplateID = dbreader(0)
            Else
                GetmasterTemplateID = "10001"
            End If

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Getting master Template ID", False)
        Finally
            If Not dbconn Is Nothing Then dbconn.Close()
        End Try
    End Function

    ''' <summary>
    ''' For each template id in Capture.templateIDs, split on ||, takes each unconsolidated archive
    ''' row and fills it from every row with the same serial number and a different template. Each
    ''' source row is reread by recordid, and every field passing checkfieldname with a non-empty
    ''' value overwrites the target's field, so a later source row overwrites an earlier one. Any
    ''' exception is logged and stops the whole run.
    ''' </summary>
    Public Function consolidate(ByVal m_strconnection As String)

        Dim templateids As Object
        templateids = Split(ConfigurationSettings.AppSettings("Capture.templateIDs"), "||")

        Dim i As Integer
        Dim strtemplateid As String
        Dim strsql As String
        Dim rowdatareader As OleDb.OleDbDataReader
        Dim row2reader As OleDb.OleDbDataReader
        Dim j As Integer
        Dim rowreader As OleDb.OleDbDataReader
        Dim okfld As Boolean
        Dim fieldname As String

        Try

            For i = 0 To templateids.length - 1
                strtemplateid = templateids(i)
                'get serial numbers for all documents not yet consolidated
                strsql = "select serialnumber,recordid from archive where consolidated = 0 and templateid = ?"
                rowdatareader = getArchiveDataSet(strsql, m_strconnection, strtemplateid.ToString)
                While rowdatareader.Read
                    strsql = "select * from archive where serialnumber = ? and templateid <> ?"
                    ' Each nested reader holds its own connection, so the innermost update runs
                    ' with up to four archive connections open at once.
                    row2reader = getArchiveDataSet(strsql, m_strconnection, rowdatareader("serialnumber").ToString, strtemplateid.ToString)
                    'get all documents that have the same serial number and are in order of recordid - based from the condition 
                    'that recordids can only get higher - therefore always fill in empty fields from first to last
                    While row2reader.Read
                        strsql = "select * from archive where recordid = ?"
                        rowreader = getArchiveDataSet(strsql, m_strconnection, row2reader("recordid"))
                        rowreader.Read()
                        'select all fields with blanks - populate from the list - with blanks
                        For j = 0 To rowreader.FieldCount - 1
                            fieldname = rowreader.GetName(j)
                            If checkfieldname(fieldname) Then
                                If IsDBNull(rowreader(j)) Then
                                    'nothing
                                Else
                                    okfld = True
                                    ' AndAlso compares with zero only a NUM field, so text in other
                                    ' fields is never converted. NUM fields holding zero count as
                                    ' empty.
                                    If UCase(Left(fieldname, 3)) = "NUM" AndAlso rowreader(j) = 0 Then
                                        okfld = False
                                    End If

                                    If okfld Then
                                        ' The field name comes from the source reader's column
                                        ' list and passed checkfieldname, so it goes into the SQL
                                        ' text while value and recordid are parameters; closing
                                        ' the returned reader at once releases this update's
                                        ' connection.
                                        strsql = "update archive set " & fieldname & " = ? where recordid = ?"
                                        getArchiveDataSet(strsql, m_strconnection, rowreader(j), rowdatareader("recordid")).Close()
                                    End If
                                End If

                            End If

                        Next
                        rowreader.Close()

                    End While
                    row2reader.Close()

                End While
                rowdatareader.Close()
            Next
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "consolidating fields", False)
        End Try
    End Function

    ''' <summary>
    ''' Treats DBNull and a Double equal to zero as empty, matching on the upper-cased type name:
    ''' value 0 gives False, 2.5 gives True. Any other type falls through the Select and returns the
    ''' Boolean default, False.
    ''' </summary>
    Private Function checkfieldvalue(ByRef r_type As Type, ByRef r_value As String) As Boolean
        Dim str As String = UCase(r_type.FullName)
        Select Case str
            Case "SYSTEM.DBNULL"
                Return False
            Case "SYSTEM.DOUBLE"
                If CDbl(r_value) = 0 Then
                    Return False
                End If
                Return True

        End Select

    End Function

    ''' <summary>
    ''' Accepts names starting with FLD, NUM, MEM or YN, ignoring case: Num12 and yn_flag pass,
    ''' recordid and serialnumber do not. Only such columns are copied by consolidate.
    ''' </summary>
    Private Function checkfieldname(ByRef r_fldname As String) As Boolean
        Dim strfld As String
        Dim strnum As String
        Try

            strfld = UCase(Left(r_fldname, 3))
            strnum = UCase(Left(r_fldname, 2))

            Select Case strfld
                Case "FLD"
                    Return True
                Case "NUM"
                    Return True
                Case "MEM"
                    Return True
            End Select

            If strnum = "YN" Then
                Return True
            End If

            Return False

        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Performing field name check", False)

        End Try

    End Function

    ''' <summary>
    ''' Runs r_strsql on the caller's open connection; closing the reader leaves that connection
    ''' open, so the caller owns both. On failure it logs and returns Nothing.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDb.OleDbConnection) As OleDb.OleDbDataReader
        Try
            Dim dbcmdnew As New OleDb.OleDbCommand(r_strsql, r_dbconn)
            dbcmdnew.CommandType = CommandType.Text
            Dim dataread As OleDb.OleDbDataReader
            dataread = dbcmdnew.ExecuteReader
            getMetaDataSet = dataread
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Carrying out SQL action against metadata", False)

        End Try

    End Function
    ''' <summary>
    ''' Values fill the ? placeholders in the order given.
    ''' </summary>
    Private Function getMetaDataSet(ByRef r_strsql As String, ByRef r_dbconn As OleDb.OleDbConnection, ByVal ParamArray v_values() As Object) As OleDb.OleDbDataReader
        Try
            Dim dbcmdnew As New OleDb.OleDbCommand(r_strsql, r_dbconn)
            dbcmdnew.CommandType = CommandType.Text
            For Each value As Object In v_values
                dbcmdnew.Parameters.AddWithValue("?", value)
            Next
            getMetaDataSet = dbcmdnew.ExecuteReader
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Carrying out SQL action against metadata", False)

        End Try

    End Function
    ''' <summary>
    ''' Opens a new archive connection for each call, which closing the returned reader closes.
    ''' Returns Nothing after logging on failure.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String) As OleDb.OleDbDataReader
        Try
            Dim dbconnc1 As OleDb.OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim dbcmdnewc As New OleDb.OleDbCommand(r_strsql, dbconnc1)
            dbcmdnewc.CommandType = CommandType.Text
            Dim datareadArchive As OleDb.OleDbDataReader
            datareadArchive = dbcmdnewc.ExecuteReader(CommandBehavior.CloseConnection)
            getArchiveDataSet = datareadArchive
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Carrying out SQL action against archive database", False)

        End Try

    End Function
    ''' <summary>
    ''' Same per-call connection as the overload above, with the values filling ? placeholders in
    ''' order.
    ''' </summary>
    Private Function getArchiveDataSet(ByRef r_strsql As String, ByRef r_connstring As String, ByVal ParamArray v_values() As Object) As OleDb.OleDbDataReader
        Try
            Dim dbconnc1 As OleDb.OleDbConnection = MakeArchiveDataConnection(r_connstring)
            Dim dbcmdnewc As New OleDb.OleDbCommand(r_strsql, dbconnc1)
            dbcmdnewc.CommandType = CommandType.Text
            For Each value As Object In v_values
                dbcmdnewc.Parameters.AddWithValue("?", value)
            Next
            getArchiveDataSet = dbcmdnewc.ExecuteReader(CommandBehavior.CloseConnection)
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Carrying out SQL action against archive database", False)

        End Try

    End Function


    ''' <summary>
    ''' Returns scan field name, question text, XML element name and parentage for every field on
    ''' every page of form v_appformID; the integer id is written into the SQL text. On failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Private Function GetWrapperQuestions(ByVal v_appformID As Integer) As OleDb.OleDbDataReader
        Try
            Dim dbconn As OleDb.OleDbConnection
            dbconn = MakeMetaDataConnection()
            Dim strsql As String
            strsql = "SELECT Fields.ScanImageFieldName, AppFormPages.ID_AppForm, Fields.QuestionText, XMLdocFields.XMLElementName, XMLdocFields.XMLParentage  FROM (AppFormPages INNER JOIN Fields ON AppFormPages.ID_AppFormPage = Fields.ID_AppFormPage) INNER JOIN XMLdocFields ON Fields.ID_XMLDocField = XMLdocFields.ID_XMLDocField WHERE (((AppFormPages.ID_AppForm)=" & v_appformID & "));"
            ' Closing the returned reader closes this connection.
            GetWrapperQuestions = New OleDb.OleDbCommand(strsql, dbconn).ExecuteReader(CommandBehavior.CloseConnection)
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Getting Wrapper Questions", False)
        End Try
    End Function


    ''' <summary>
    ''' Opens a new metadata connection on every call, which the caller must close. On failure it
    ''' logs the error with the connection string and returns Nothing, so commands built on it fail
    ''' later.
    ''' </summary>
    Public Function MakeMetaDataConnection() As OleDb.OleDbConnection
        Try

            Dim v_dbconnMeta As New OleDb.OleDbConnection(m_strMetaDataConnString)

            v_dbconnMeta.Open()

            MakeMetaDataConnection = v_dbconnMeta
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message & exp.StackTrace, "Error Connecting to MetaData Database (no connection string specified - general " & m_strMetaDataConnString & ")", False)
        End Try
    End Function

    ''' <summary>
    ''' Opens a fresh connection from r_connstring on each call; failures are logged and yield
    ''' Nothing.
    ''' </summary>
    Private Function MakeArchiveDataConnection(ByRef r_connstring As String) As OleDb.OleDbConnection
        Try

            Dim dbconnc As New OleDb.OleDbConnection(r_connstring)

            dbconnc.Open()

            MakeArchiveDataConnection = dbconnc
        Catch exp As Exception
            ResolutionError.detailedError(exp.Message, "Error Connecting to MetaData Database (with archive connection string)", False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the scan field name mapped to an XML element and parentage, comparing v_idappform
    ''' with templateid. Returns description when no row matches and fld1 on any exception, a
    ''' Nothing reader included. r_dbconn must already be open and stays open.
    ''' </summary>
    Public Function GetFldnameGivenXMLInfo(ByVal v_XMLelementName As String, ByVal v_XMLParentage As String, ByVal v_idappform As Integer, ByRef r_dbconn As OleDb.OleDbConnection) As String
        Dim dbreader As OleDb.OleDbDataReader
        Dim strresult As String
        Dim strsql As String

        Try
            strsql = "select scanimagefieldname from fields " & _
                     " inner join appformpages on appformpages.id_appformpage = fields.id_appformpage " & _
                     " where templateid = ? and  xmlelementname = ? and xmlparentage = ?"


            dbreader = getMetaDataSet(strsql, r_dbconn, v_idappform.ToString(), If(v_XMLelementName, ""), If(v_XMLParentage, ""))
            dbreader.Read()
            ' When several fields share the element and parentage, only the first row is used.
            If dbreader.HasRows Then
                strresult = dbreader(0)
                dbreader.Close()
                Return strresult
            Else
                dbreader.Close()

                Return "description"
            End If
        Catch
            Return "fld1"
        Finally

        End Try
    End Function

End Class
