' Builds and sends a System.Web.Mail message. Files can be attached as they are, or first packed
' into CAB archives by running CABARC.EXE from the directory given to the constructor. Send checks
' the addresses and asks CreateBaseMailMessage for a message, which also sets the process-wide
' SmtpMail.SmtpServer. It then runs AddCABAttachments before AddAttachments and sends. Each CAB
' file goes through GetCABFileFullPath, GetCABARCCommandLine and CreateCABFile. Outcomes come back
' as ClassResult codes, and detail text is kept in errormessage, where each later step overwrites
' what the earlier one wrote.
Option Explicit On 

Imports System.Web.Mail.MailFormat
Imports System.ComponentModel

Public Class SMTPEMail
    ''' <summary>
    ''' Success is 1 and every failure code is negative, so callers compare against RESULT_SUCESSFUL
    ''' rather than testing the sign of any particular failure.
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
    Private Const m_lngDEFAULT_MAIL_FORMAT = MailFormat.Text
    ''' <summary>
    ''' CABARCPath joins this file name to CABARCDirectory, and CABARCExists then tests that full
    ''' path.
    ''' </summary>
    Private Const m_strCABARC_FILE_NAME As String = "CABARC.EXE"


    Private m_lngMailFormat As MailFormat
    Private m_strCABARCDirectory As String

    ''' <summary>
    ''' Holds the latest exception text, an enum name, or the CABARC command line. CreateCABFile
    ''' writes the command line even when it succeeds, so a value here does not by itself mean a
    ''' failure.
    ''' </summary>
    Private errormessage As String


    ''' <summary>
    ''' Fixes the body format to text and keeps the CABARC directory that every later CAB step
    ''' depends on.
    ''' </summary>
    Public Sub New(ByVal v_strErrorLogDirectory As String, ByVal v_strApplicationName As String, ByVal v_strCABARCDirectory As String)
        MailFormat = MailFormat.Text
        m_strCABARCDirectory = v_strCABARCDirectory
    End Sub

    Public Function Send(ByVal v_strTo As String, ByVal v_strFrom As String, ByVal v_strSubject As String, ByVal v_strEMailBody As String, ByVal v_strSMTPServer As String, ByVal v_objCABAttachments As ArrayList, ByVal v_objAttachments As ArrayList) As ClassResult

        Try
            ' In Visual Basic, Nothing compares equal to "", so a null address also returns here
            ' before any message is built.
            If v_strTo = "" Then
                Return ClassResult.RESULT_ERROR_MESSAGE_TO_NOT_SET
            End If

            If v_strFrom = "" Then
                Return ClassResult.RESULT_ERROR_MESSAGE_FROM_NOT_SET
            End If


            '//Create the Base  email
            Dim l_msgApplicationEMail As System.Web.Mail.MailMessage
            ' CreateBaseMailMessage reports its own exceptions by returning Nothing rather than
            ' throwing.
            l_msgApplicationEMail = CreateBaseMailMessage(v_strSMTPServer)
            If l_msgApplicationEMail Is Nothing Then
                Return ClassResult.RESULT_ERROR_MESSAGE_CREATING_BASE
            End If

            l_msgApplicationEMail.To = v_strTo
            l_msgApplicationEMail.From = v_strFrom
            l_msgApplicationEMail.Subject = v_strSubject
            l_msgApplicationEMail.Body = v_strEMailBody

            ' CAB attachments are handled first. Any failure there returns that code before plain
            ' attachments are added, and nothing is sent.
            If Not (v_objCABAttachments Is Nothing) Then
                Dim l_Result As ClassResult

                l_Result = AddCABAttachments(l_msgApplicationEMail, v_objCABAttachments)
                If l_Result <> ClassResult.RESULT_SUCESSFUL Then
                    Return l_Result
                End If
            End If

            If Not (v_objAttachments Is Nothing) Then
                Dim l_Result As ClassResult

                l_Result = AddAttachments(l_msgApplicationEMail, v_objAttachments)
                If l_Result <> ClassResult.RESULT_SUCESSFUL Then
                    Return l_Result
                End If
            End If


            '' Send the message.
            System.Web.Mail.SmtpMail.Send(l_msgApplicationEMail)
            Return ClassResult.RESULT_SUCESSFUL


        Catch e As Exception
            ' Exceptions from any step in the Try, including the send itself, are all reported as
            ' RESULT_ERROR_MESSAGE_SEND.
            errormessage = e.ToString
            Return ClassResult.RESULT_ERROR_MESSAGE_SEND
        End Try

    End Function
    ''' <summary>
    ''' Treats each list element as a file path. If an exception occurs partway through the list,
    ''' the attachments already added stay on the message, and the method returns
    ''' RESULT_ERROR_GENERAL.
    ''' </summary>
    Public Function AddAttachments(ByRef r_msgApplicationEMail As System.Web.Mail.MailMessage, ByVal v_strAttachements As ArrayList) As ClassResult


        Try
            Dim lngCount As Integer, l_ObjAttachement As System.Web.Mail.MailAttachment
            Dim l_strAttachment As String
            For lngCount = 0 To v_strAttachements.Count - 1
                l_strAttachment = v_strAttachements(lngCount)
                l_ObjAttachement = New System.Web.Mail.MailAttachment(l_strAttachment)
                If l_ObjAttachement Is Nothing Then
                    Continue For
                Else
                    r_msgApplicationEMail.Attachments.Add(l_ObjAttachement)
                End If
            Next
            Return ClassResult.RESULT_SUCESSFUL
        Catch e As Exception
            errormessage = e.ToString
            Return ClassResult.RESULT_ERROR_GENERAL
        End Try
    End Function

    ''' <summary>
    ''' Each path is turned into a CAB file beside the original, for example C:\data\report.txt into
    ''' C:\data\report.CAB. The CAB file is then attached. The first step that does not succeed
    ''' returns its own code, leaving earlier CAB attachments on the message.
    ''' </summary>
    Public Function AddCABAttachments(ByRef r_msgApplicationEMail As System.Web.Mail.MailMessage, ByVal v_strCABAttachements As ArrayList) As ClassResult
        Try
            If CABARCExists Then
                Dim lngCount As Integer, l_ObjAttachement As System.Web.Mail.MailAttachment
                Dim l_Result As ClassResult
                Dim l_strCABAttachment As String, l_strCABAttachmentPath As String

                For lngCount = 0 To v_strCABAttachements.Count - 1
                    l_strCABAttachment = v_strCABAttachements(lngCount)
                    l_strCABAttachmentPath = GetCABFileFullPath(l_strCABAttachment)
                    l_Result = CreateCABFile(l_strCABAttachmentPath, l_strCABAttachment)


                    Select Case l_Result
                        Case ClassResult.RESULT_SUCESSFUL
                            l_ObjAttachement = New System.Web.Mail.MailAttachment(l_strCABAttachmentPath)
                            If l_ObjAttachement Is Nothing Then
                                Continue For
                            Else
                                r_msgApplicationEMail.Attachments.Add(l_ObjAttachement)
                            End If
                        Case Else
                            Return l_Result
                    End Select
                Next
                Return ClassResult.RESULT_SUCESSFUL
            Else
                Return ClassResult.RESULT_ERROR_CABARC_NOT_FOUND
            End If


        Catch e As Exception

            errormessage = e.ToString
            Return ClassResult.RESULT_ERROR_GENERAL

        End Try
    End Function


    ''' <summary>
    ''' SmtpServer is a shared setting, so assigning it here changes the server used by every later
    ''' SmtpMail.Send in the process, not only for this message.
    ''' </summary>
    Public Function CreateBaseMailMessage(ByVal v_strSMTPServer As String) As System.Web.Mail.MailMessage
        Try

            '// Create a new message.
            Dim l_ObjNewMail As New System.Web.Mail.MailMessage
            '// Set the message format
            l_ObjNewMail.BodyFormat = MailFormat
            '//Set Smtp Server to use for sending ASCII email messages
            System.Web.Mail.SmtpMail.SmtpServer = v_strSMTPServer
            Return l_ObjNewMail

        Catch e As Exception

            errormessage = e.ToString
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Runs CABARC through Shell with Wait set to True, so the call blocks until the process exits.
    ''' The exit code is not checked; success is judged only by whether the CAB file exists
    ''' afterward.
    ''' </summary>
    Public Function CreateCABFile(ByVal v_strCABFullPath As String, ByVal v_strFileToCompressFullPath As String) As ClassResult

        Try

            If CABARCExists Then
                Dim l_lngPID As Integer, l_strShellCommand As String

                l_strShellCommand = GetCABARCCommandLine(v_strCABFullPath, v_strFileToCompressFullPath)

                If (l_strShellCommand = "") Then
                    ' Stores the enum member name as text, for example
                    ' "RESULT_ERROR_CABARC_COMMAND_LINE", because there is no exception to record
                    ' here.
                    errormessage = ClassResult.RESULT_ERROR_CABARC_COMMAND_LINE.ToString
                    Return ClassResult.RESULT_ERROR_CABARC_COMMAND_LINE
                End If
                l_lngPID = Shell(l_strShellCommand, AppWinStyle.MinimizedFocus, True)
                errormessage = l_strShellCommand
                If System.IO.File.Exists(v_strCABFullPath) Then
                    Return ClassResult.RESULT_SUCESSFUL
                Else
                    Return ClassResult.RESULT_ERROR_CREATING_CAB
                End If
            Else
                errormessage = ClassResult.RESULT_ERROR_CABARC_NOT_FOUND.ToString
                Return ClassResult.RESULT_ERROR_CABARC_NOT_FOUND
            End If


        Catch e As Exception

            errormessage = e.ToString
            Return ClassResult.RESULT_ERROR_GENERAL

        End Try

    End Function
    ''' <summary>
    ''' Keeps only the base name and adds ".CAB", so "C:\data\report.txt" becomes "report.CAB". Any
    ''' exception, such as one caused by an invalid path, yields "".
    ''' </summary>
    Public Shared Function GetCABFileName(ByVal v_strFileName As String) As String
        Try
            '/// get the file name without any extension            
            Return System.IO.Path.GetFileNameWithoutExtension(v_strFileName) & ".CAB"
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Puts the CAB name in the same directory as the source file. As a result, two sources that
    ''' differ only by extension, such as a.txt and a.log, both map to a.CAB.
    ''' </summary>
    Public Function GetCABFileFullPath(ByVal v_strFileFullPath As String) As String
        Try
            Dim l_strFileNameCAB As String
            Dim l_strDirectoryPath As String

            l_strFileNameCAB = GetCABFileName(v_strFileFullPath)
            l_strDirectoryPath = System.IO.Path.GetDirectoryName(v_strFileFullPath)

            Return System.IO.Path.Combine(l_strDirectoryPath, l_strFileNameCAB)

        Catch e As Exception
            errormessage = e.ToString
            Return ""
        End Try
    End Function

    Public Function GetCABARCCommandLine(ByVal v_strCABFullPath As String, ByVal v_strFileToCompressFullPath As String) As String
        Try
            Dim l_strCommand As String

            ' Quotes each path so that spaces survive. The result has the form "<dir>\CABARC.EXE"
            ' n "C:\data\report.CAB" "C:\data\report.txt".
            l_strCommand = """" & CABARCPath & """ n"
            l_strCommand = l_strCommand + " """ + v_strCABFullPath + """ """ + v_strFileToCompressFullPath + """"

            Return l_strCommand
        Catch e As Exception

            errormessage = e.ToString
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Declared Protected so that subclasses can change the format. CreateBaseMailMessage reads it
    ''' when it sets BodyFormat.
    ''' </summary>
    Protected Property MailFormat() As MailFormat
        Get
            MailFormat = m_lngMailFormat
        End Get
        Set(ByVal v_lngMailFormat As MailFormat)
            m_lngMailFormat = v_lngMailFormat
        End Set
    End Property

    Private ReadOnly Property CABARCDirectory() As String
        Get
            Return m_strCABARCDirectory
        End Get
    End Property
    Private ReadOnly Property CABARCPath() As String
        Get
            ' Recomputed on every read, so CABARCExists checks the disk again each time it is
            ' evaluated.
            CABARCPath = System.IO.Path.Combine(CABARCDirectory, m_strCABARC_FILE_NAME)
        End Get
    End Property

    Private ReadOnly Property CABARCExists() As Boolean
        Get
            CABARCExists = System.IO.File.Exists(CABARCPath)
        End Get
    End Property
End Class
