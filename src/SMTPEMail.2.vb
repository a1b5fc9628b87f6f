' Builds and sends email through System.Web.Mail, and can first pack given paths into CAB archives
' with an external CABARC.EXE before attaching them. Send checks the recipient and sender, gets a
' base message from CreateBaseMailMessage, adds the CAB attachments and then the plain
' attachments, and finally hands the message to SmtpMail.Send. Each CAB is made in three steps:
' GetCABFileFullPath picks the archive path, GetCABARCCommandLine builds the command, and
' CreateCABFile runs it. Public methods catch exceptions and signal failure with a ClassResult
' code, an empty string or Nothing, and store the exception text in errormessage.
Option Strict Off
Option Explicit On 

Imports System.Web.Mail
Public Class SMTPEMail
    
#Region "Declarations and Constructors"
    ''' <summary>
    ''' Body format given to every message that CreateBaseMailMessage builds; the constructor sets
    ''' it to plain text.
    ''' </summary>
    Private m_lngMailFormat As System.Web.Mail.MailFormat
    ''' <summary>
    ''' Folder expected to hold CABARC.EXE; CABARCPath joins it with the file name on every access.
    ''' </summary>
    Private m_strCABARCDirectory As String
    Private Const m_lngDEFAULT_MAIL_FORMAT As System.Web.Mail.MailFormat = System.Web.Mail.MailFormat.Text
    Private Const m_strCABARC_FILE_NAME As String = "CABARC.EXE"
    ''' <summary>
    ''' Holds the last exception text, or the last CABARC command that was run, even when that run
    ''' succeeded; nothing in the class clears it.
    ''' </summary>
    Dim errormessage As String

    Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String, ByVal v_strCABARCDirectory As String)
        MyBase.New()
        MailFormat = System.Web.Mail.MailFormat.Text
        m_strCABARCDirectory = v_strCABARCDirectory
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Success is 1 and every failure is negative, so callers can test the sign; Send passes back
    ''' the code of whichever step failed first.
    ''' </summary>
    Public Enum ClassResult
        RESULT_SUCESSFUL = 1
        RESULT_ERROR_GENERAL = -1
        RESULT_ERROR_MESSAGE_CREATING_BASE = -2
        RESULT_ERROR_MESSAGE_TO_NOT_SET = -3
        RESULT_ERROR_MESSAGE_FROM_NOT_SET = -4
        RESULT_ERROR_MESSAGE_SEND = -5
        RESULT_ERROR_ATTACHMENT_NOT_FOUND = -6
        RESULT_ERROR_ATTACHMENT_ADD = -7
        RESULT_ERROR_CREATING_CAB = -8
        RESULT_ERROR_CABARC_NOT_FOUND = -9
        RESULT_ERROR_CABARC_COMMAND_LINE = -10
        RESULT_ERROR_MESSAGE_ACCESSING_CDO = -11
    End Enum


    ''' <summary>
    ''' Steps run in a fixed order, and the first failure returns at once, so nothing is sent when a
    ''' check, the base message or any attachment step fails.
    ''' </summary>
    Public Function Send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, _
            ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, ByVal v_objCABAttachments As ArrayList, _
            ByVal v_objAttachments As ArrayList) As ClassResult

        Dim lngResult As ClassResult
        Dim msgApplicationEMail As System.Web.Mail.MailMessage

        Try
            ' In VB a Nothing string compares equal to "", so a Nothing recipient is rejected here
            ' too; the same holds for the sender below.
            If v_strTo = "" Then
                Send = ClassResult.RESULT_ERROR_MESSAGE_TO_NOT_SET
                Exit Function
            End If

            If v_strFrom = "" Then
                Send = ClassResult.RESULT_ERROR_MESSAGE_FROM_NOT_SET
                Exit Function
            End If

            ' CreateBaseMailMessage also sets the shared SmtpMail.SmtpServer, which affects every
            ' later send in the process, not only this message.
            msgApplicationEMail = CreateBaseMailMessage(v_strSMTPServer)
            If msgApplicationEMail Is Nothing Then
                Send = ClassResult.RESULT_ERROR_MESSAGE_CREATING_BASE
                Exit Function
            End If

            msgApplicationEMail.To = v_strTo
            msgApplicationEMail.From = v_strFrom
            msgApplicationEMail.Subject = v_strSubject
            msgApplicationEMail.Body = v_strEMailBody

            ' A Nothing list skips its step; CAB archives are attached before the plain files.
            If Not v_objCABAttachments Is Nothing Then
                lngResult = AddCABAttachments(msgApplicationEMail, v_objCABAttachments)
                If lngResult <> ClassResult.RESULT_SUCESSFUL Then
                    Send = lngResult
                    Exit Function
                End If
            End If

            If Not v_objAttachments Is Nothing Then
                lngResult = AddAttachments(msgApplicationEMail, v_objAttachments)
                If lngResult <> ClassResult.RESULT_SUCESSFUL Then
                    Send = lngResult
                    Exit Function
                End If
            End If

            SmtpMail.Send(msgApplicationEMail)

            Send = ClassResult.RESULT_SUCESSFUL
        Catch e As Exception
            errormessage = e.ToString
            Send = ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try

    End Function

    ''' <summary>
    ''' Each list entry is used as a file path. An exception stops the loop and returns
    ''' RESULT_ERROR_GENERAL, and attachments already added stay on the message. An empty list adds
    ''' nothing and still reports success.
    ''' </summary>
    Public Function AddAttachments(ByRef r_msgApplicationEMail As MailMessage, ByVal v_strAttachements As ArrayList) As ClassResult

        Dim objEMailAttachment As MailAttachment
        Dim bResult As Boolean
        Dim lngIndex As Integer
        Dim strAttachmentPath As String

        Try

            For lngIndex = 0 To v_strAttachements.Count - 1
                strAttachmentPath = v_strAttachements(lngIndex)

                objEMailAttachment = New MailAttachment(strAttachmentPath)

                If objEMailAttachment Is Nothing Then
                    bResult = True
                Else
                    r_msgApplicationEMail.Attachments.Add(objEMailAttachment)
                End If

            Next lngIndex

            AddAttachments = ClassResult.RESULT_SUCESSFUL
        Catch e As Exception
            errormessage = e.ToString
            AddAttachments = ClassResult.RESULT_ERROR_GENERAL
        End Try
    End Function

    ''' <summary>
    ''' Each entry is the path to compress, and its archive is written beside it. For example,
    ''' C:\Data\Logs gives C:\Data\Logs.CAB, which is then attached.
    ''' </summary>
    Public Function AddCABAttachments(ByRef r_msgApplicationEMail As System.Web.Mail.MailMessage, ByVal v_strCABAttachements As ArrayList) As ClassResult

        Dim objEMailAttachment As MailAttachment
        Dim bResult As Boolean
        Dim lngIndex As Integer
        Dim lngCABResult As ClassResult
        Dim strCABAttachmentDirectory As String
        Dim strAttachmentPath As String

        Try
            ' Existence is checked once here and then again inside CreateCABFile for each item.
            If CABARCExists = True Then
                For lngIndex = 0 To v_strCABAttachements.Count - 1
                    strCABAttachmentDirectory = v_strCABAttachements(lngIndex)

                    strAttachmentPath = GetCABFileFullPath(strCABAttachmentDirectory)

                    lngCABResult = CreateCABFile(strAttachmentPath, strCABAttachmentDirectory)
                    Select Case lngCABResult
                        Case ClassResult.RESULT_SUCESSFUL
                            objEMailAttachment = New MailAttachment(strAttachmentPath)
                            If objEMailAttachment Is Nothing Then
                                bResult = True
                            Else

                                r_msgApplicationEMail.Attachments.Add(objEMailAttachment)
                            End If
                        ' Returns the first failing CAB code; archives attached earlier in the
                        ' loop stay on the message.
                        Case Else
                            AddCABAttachments = lngCABResult
                            Exit Function
                    End Select
                Next lngIndex
                AddCABAttachments = ClassResult.RESULT_SUCESSFUL
            Else
                AddCABAttachments = ClassResult.RESULT_ERROR_CABARC_NOT_FOUND
            End If

        Catch e As Exception
            errormessage = e.ToString
            AddCABAttachments = ClassResult.RESULT_ERROR_GENERAL
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on an exception, which Send reports as RESULT_ERROR_MESSAGE_CREATING_BASE.
    ''' </summary>
    Public Function CreateBaseMailMessage(ByVal v_strSMTPServer As String) As System.Web.Mail.MailMessage

        Try
            Dim MSG As New System.Web.Mail.MailMessage
            MSG.BodyFormat = MailFormat
            SmtpMail.SmtpServer = v_strSMTPServer
            CreateBaseMailMessage = MSG
            Exit Function
        Catch e As Exception
            errormessage = e.ToString
            CreateBaseMailMessage = Nothing

        End Try
    End Function
#End Region

#Region "CABARC"
    ''' <summary>
    ''' Success is judged only by whether the archive file exists after CABARC finishes, so a file
    ''' already at that path also counts as success.
    ''' </summary>
    Public Function CreateCABFile(ByVal v_strCABFullPath As String, ByVal v_strFileToCompressFullPath As String) As ClassResult

        Try
            If CABARCExists = True Then
                Dim v_lngResult As Integer
                Dim strCABCommand As String

                strCABCommand = GetCABARCCommandLine(v_strCABFullPath, v_strFileToCompressFullPath)
                If strCABCommand = "" Then
                    errormessage = ClassResult.RESULT_ERROR_CABARC_COMMAND_LINE.ToString
                    CreateCABFile = ClassResult.RESULT_ERROR_CABARC_COMMAND_LINE
                    Exit Function
                End If

                ' The wait flag makes Shell block until CABARC exits, so the existence check below
                ' sees the finished archive; the returned value is not examined.
                v_lngResult = Shell(strCABCommand, AppWinStyle.MinimizedFocus, True)
                errormessage = strCABCommand
                If System.IO.File.Exists(v_strCABFullPath) = True Then
                    CreateCABFile = ClassResult.RESULT_SUCESSFUL
                Else
                    CreateCABFile = ClassResult.RESULT_ERROR_CREATING_CAB
                End If
            Else
                errormessage = ClassResult.RESULT_ERROR_CABARC_NOT_FOUND.ToString
                CreateCABFile = ClassResult.RESULT_ERROR_CABARC_NOT_FOUND
            End If
        Catch e As Exception
            errormessage = e.ToString
            CreateCABFile = ClassResult.RESULT_ERROR_GENERAL
        End Try

    End Function


    ''' <summary>
    ''' Swaps the extension for .CAB, so "report.txt" gives "report.CAB". It is shared and needs no
    ''' instance, and an invalid path gives "".
    ''' </summary>
    Public Shared Function GetCABFileName(ByVal v_strFileName As String) As String

        Try
            GetCABFileName = System.IO.Path.GetFileNameWithoutExtension(v_strFileName) & _
                ".CAB"
        Catch
            GetCABFileName = ""
        End Try
    End Function

    ''' <summary>
    ''' Puts the CAB beside the source path. Any exception is recorded and gives "", which leaves
    ''' CreateCABFile to report the failure.
    ''' </summary>
    Public Function GetCABFileFullPath(ByVal v_strFileFullPath As String) As String

        Try
            Dim strCABFileName As String
            Dim strCabFilePath As String

            strCABFileName = GetCABFileName(v_strFileFullPath)
            strCabFilePath = System.IO.Path.GetDirectoryName(v_strFileFullPath)

            GetCABFileFullPath = System.IO.Path.Combine(strCabFilePath, strCABFileName)
        Catch ex As Exception
            errormessage = ex.ToString
            GetCABFileFullPath = ""
        End Try
    End Function

    ''' <summary>
    ''' Produces "&lt;folder&gt;\CABARC.EXE" n "&lt;cab&gt;" "&lt;source&gt;", with each path
    ''' wrapped in Chr(34) quotes so paths with spaces stay single arguments.
    ''' </summary>
    Public Function GetCABARCCommandLine(ByVal v_strCABFullPath As String, ByVal v_strFileToCompressFullPath As String) As String
        Dim strBaseCommand As String

        Try

            strBaseCommand = Chr(34) & CABARCPath & Chr(34) & " n"
            strBaseCommand = strBaseCommand & " " & Chr(34) & v_strCABFullPath & Chr(34) & " " & Chr(34) & v_strFileToCompressFullPath & Chr(34)

            GetCABARCCommandLine = strBaseCommand
        Catch e As Exception
            errormessage = e.ToString
            GetCABARCCommandLine = ""
        End Try
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' Protected, so subclasses can change the body format used by messages created afterwards.
    ''' </summary>
    Protected Property MailFormat() As System.Web.Mail.MailFormat
        Get
            MailFormat = m_lngMailFormat
        End Get
        Set(ByVal Value As System.Web.Mail.MailFormat)
            m_lngMailFormat = Value
        End Set
    End Property

    Private ReadOnly Property CABARCDirectory() As String
        Get

            CABARCDirectory = m_strCABARCDirectory
        End Get
    End Property

    Private ReadOnly Property CABARCPath() As String
        Get
            Dim strCABARCFullPath As String

            strCABARCFullPath = System.IO.Path.Combine(CABARCDirectory, m_strCABARC_FILE_NAME)
            CABARCPath = strCABARCFullPath
        End Get
    End Property

    ''' <summary>
    ''' Checks the disk on every read, so a CABARC.EXE added or removed while running is picked up.
    ''' </summary>
    Private ReadOnly Property CABARCExists() As Boolean
        Get

            CABARCExists = System.IO.File.Exists(CABARCPath)
        End Get
    End Property

#End Region

End Class
