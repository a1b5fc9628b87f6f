' Keeps an application log as an XML document on disk: each Error, Info or Warning call appends
' one element holding the message, date and time under the root, then rewrites the whole file. A
' constructor runs Initialise, which records the log name and directory, loads the existing file
' or starts a new document whose root is the application name, and saves it straight away.
' WriteEntry builds each entry through GetErrorNode, SetDetailsNode and GetSetNode before calling
' Save. Failures are caught and turned into False, Nothing or an invalid Status, and assigning
' ErrorMessage also logs the text as an Error entry.
Imports System.Xml

Public Class RSObject
#Region "Declarations"

    'properties
    Private m_strErrorMessage As String
    Private m_strErrorLogDirectory As String
    Private m_lngStatus As ClassStatus
    ''' <summary>
    ''' Nothing when loading or creating the log failed; WriteEntry checks this and then writes
    ''' nothing.
    ''' </summary>
    Private m_objErrorLog As XmlDocument
    Private m_strErrorLogName As String

    'initialisation static variables
    Private Const m_strERROR_LOG_FILE_NAME_EXTENSION As String = ".Log"
    ''' <summary>
    ''' Log name used by the two-argument constructor, which gives a file called Error.Log.
    ''' </summary>
    Private Const m_strERROR_LOG_FILE_NAME As String = "Error"

    'document low level stuff
    Private Const m_strNODE_ERROR As String = "Error"
    Private Const m_strNODE_INFO As String = "Info"
    Private Const m_strNODE_WARNING As String = "Warning"
    ''' <summary>
    ''' Message holds its text in a CDATA section, while Date and Time hold plain text.
    ''' </summary>
    Private Const m_strNODE_MESSAGE As String = "Message"
    Private Const m_strNODE_DATE As String = "Date"
    Private Const m_strNODE_TIME As String = "Time"

#Region "ENUMS"
    Enum ClassResult
        RESULT_SUCESSFUL = 1
        RESULT_ERROR_GENERAL = -1
    End Enum

    Enum ClassStatus
        STATUS_VALID = 1
        STATUS_INVALID = -1
    End Enum
#End Region

#End Region

#Region "Constructors and Destructors"

    'Constructor 
    Public Sub New( _
    ByVal v_strErrorLogName As String, _
    ByVal v_strErrorLogDirectory As String, _
    ByVal v_strApplicationName As String)

        Try
            ' Initialise catches its own exceptions and its Boolean result is not kept, so callers
            ' learn the outcome from Status.
            Initialise(v_strErrorLogName, v_strErrorLogDirectory, v_strApplicationName)
        Catch Exc As Exception
            SetError(Exc.ToString)
        End Try

    End Sub

    'Constructor 
    Public Sub New( _
    ByVal v_strErrorLogDirectory As String, _
    ByVal v_strApplicationName As String)

        Try
            ' Same as the three-argument form, with the log name fixed to Error.
            Initialise(m_strERROR_LOG_FILE_NAME, v_strErrorLogDirectory, v_strApplicationName)
        Catch Exc As Exception
            SetError(Exc.ToString)
        End Try

    End Sub

#End Region

#Region "Functions"

    'sets the status to invalid and sets the error message for this object
    'called whenever a function in this object encounters an error
    Protected Sub SetError(ByVal v_strErrorMessage As String)

        ' Assigning ErrorMessage also calls WriteError, so the message is appended as an Error
        ' entry if the log is loaded.
        Status = ClassStatus.STATUS_INVALID
        ErrorMessage = v_strErrorMessage

    End Sub

    Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean
        Return WriteEntry(m_strNODE_ERROR, v_strErrorMessage)
    End Function

    ''' <summary>
    ''' Each wrapper only fixes the element name. For example, WriteInfo("Started") adds
    ''' &lt;Info&gt;&lt;Message&gt;&lt;![CDATA[Started]]&gt;&lt;/Message&gt;&lt;Date&gt;…&lt;/Date&gt;&lt;Time&gt;…&lt;/Time&gt;&lt;/Info&gt;
    ''' under the root.
    ''' </summary>
    Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean
        Return WriteEntry(m_strNODE_INFO, v_strInfoMessage)
    End Function

    Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean
        Return WriteEntry(m_strNODE_WARNING, v_strWarningMessage)
    End Function

    ''' <summary>
    ''' Appends an Error, Info or Warning entry and saves the log.
    ''' </summary>
    Private Function WriteEntry(ByVal v_strNodeName As String, ByVal v_strMessage As String) As Boolean
        Dim objErrorNode As XmlNode
        Try

            ' Nothing here means Initialise could not load or create the document.
            If m_objErrorLog Is Nothing Then
                Return False
            End If

            ' Date and time come from two separate reads of DateTime.Now, formatted with the
            ' current culture's long date and long time patterns.
            objErrorNode = GetErrorNode(m_objErrorLog.DocumentElement, v_strNodeName, v_strMessage, DateTime.Now.ToLongDateString(), DateTime.Now.ToLongTimeString())

            If objErrorNode Is Nothing Then
                Return False
            End If

            m_objErrorLog.DocumentElement.AppendChild(objErrorNode)
            ' The whole document is rewritten for each entry; False comes back if the save throws.
            Return Save()
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function Initialise( _
    ByVal v_strErrorLogName As String, _
    ByVal v_strErrorLogDirectory As String, _
    ByVal v_strApplicationName As String) As Boolean

        Try
            m_strErrorLogName = v_strErrorLogName
            m_strErrorLogDirectory = v_strErrorLogDirectory

            ' GetErrorLog builds the file path from the two fields above, so they must be assigned
            ' before this call.
            m_objErrorLog = GetErrorLog(v_strApplicationName)

            If m_objErrorLog Is Nothing Then
                Status = ClassStatus.STATUS_INVALID
                Return False
            End If

            ' Saving at once creates the file on disk before any entry is written; Save's result
            ' does not change Status.
            Save()
            Status = ClassStatus.STATUS_VALID

            Return True

        Catch ex As Exception
            SetError(ex.ToString)
            Return False
        End Try

    End Function

    'create and return the path of the error log namefile
    Private Function ErrorLogPath() As String
        Try

            ' With the directory C:/program files/resolution/ and the name Error, this gives
            ' C:/program files/resolution/Error.Log. Path.Combine throws on a Nothing argument,
            ' and that case returns an empty path here.
            Return System.IO.Path.Combine(ErrorLogDirectory, ErrorLogFileName)

        Catch Ex As Exception
            Return ""
        End Try
    End Function

    'create new xml errorlog document
    'if errorlog already exists then return the existing document
    Private Function GetErrorLog( _
    ByVal v_strApplicationName As String) As XmlDocument

        Try

            GetErrorLog = New XmlDocument
            ' With no resolver, loading does not fetch external resources, such as a DTD, that the
            ' file refers to.
            GetErrorLog.XmlResolver = Nothing

            'load or create error log xml file
            If System.IO.File.Exists(ErrorLogPath) Then
                ' An existing file keeps its own root element, so v_strApplicationName is used
                ' only for a new log, and ApplicationName reports the file's root.
                GetErrorLog.Load(ErrorLogPath)
            Else
                'create new root node
                Dim objRootNode As XmlNode
                ' CreateElement throws if the name is not a valid XML name, for example when it is
                ' empty or contains a space. The whole function then returns Nothing.
                objRootNode = GetErrorLog.CreateElement(v_strApplicationName)
                ' With Nothing as the reference node, InsertAfter places the root at the start of
                ' the document's children.
                GetErrorLog.InsertAfter(objRootNode, Nothing)
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function GetErrorNode( _
    ByVal v_objParentNode As XmlNode, _
    ByVal v_strNodeName As String, _
    ByVal v_strMessage As String, _
    ByVal v_strDate As String, _
    ByVal v_strTime As String) As XmlNode

        Dim objErrorLog As XmlElement
        Dim objNodeError As XmlNode
        Dim objNodeDate As XmlNode
        Dim objNodeTime As XmlNode

        Try

            'errors node
            objNodeError = GetSetNode(v_objParentNode.OwnerDocument, v_strNodeName, "", False)

            If objNodeError Is Nothing Then
                Return Nothing
            End If

            ' The entry element was created with no value; SetDetailsNode fills it, and the caller
            ' appends it to the root.
            If SetDetailsNode(objNodeError, v_strMessage, v_strDate, v_strTime) Then
                Return objNodeError
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'add an error node
    Private Function SetDetailsNode( _
    ByVal v_objParent As XmlNode, _
    ByVal v_strMessage As String, _
    ByVal v_strDate As String, _
    ByVal v_strTime As String) As Boolean

        Dim objNodeMessage As XmlNode
        Dim objNodeDate As XmlNode
        Dim objNodeTime As XmlNode

        Try

            'header nodes
            objNodeMessage = GetSetNode(v_objParent.OwnerDocument, m_strNODE_MESSAGE, v_strMessage, True)
            objNodeDate = GetSetNode(v_objParent.OwnerDocument, m_strNODE_DATE, v_strDate, False)
            objNodeTime = GetSetNode(v_objParent.OwnerDocument, m_strNODE_TIME, v_strTime, False)

            'create header nodes
            v_objParent.AppendChild(objNodeMessage)
            ' A Nothing from GetSetNode makes AppendChild throw, and that becomes False here.
            v_objParent.AppendChild(objNodeDate)
            v_objParent.AppendChild(objNodeTime)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function GetSetNode( _
    ByVal v_objErrorLog As XmlDocument, _
    ByVal v_strNodeName As String, _
    ByVal v_NodeValue As String, _
    ByVal v_blnCDATA As Boolean) As XmlNode

        Dim objNodeCDATA As XmlNode
        Dim objNode As XmlNode

        Try

            'create node
            objNode = v_objErrorLog.CreateElement(v_strNodeName)

            If objNode Is Nothing Then
                Return Nothing
            End If

            ' In Visual Basic a Nothing string compares equal to "", so both leave the element
            ' with no content.
            If v_NodeValue <> "" Then

                ' Without CDATA the value is parsed by InnerXml, so text containing < or & throws
                ' and the function returns Nothing.
                If v_blnCDATA Then

                    'create and add the cdata section to the new node
                    objNodeCDATA = v_objErrorLog.CreateCDataSection(v_NodeValue)
                    objNode.AppendChild(objNodeCDATA)

                Else

                    'assign the value to the node
                    objNode.InnerXml = v_NodeValue

                End If

            End If

            Return objNode

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'saves what ever is in the errorlog to the appropriate place
    Private Function Save() As Boolean
        Try
            ' The path is rebuilt on each save from the current directory and name fields.
            m_objErrorLog.Save(ErrorLogPath)
            Return True
        Catch Exc As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property ErrorLogName() As String
        Get
            Return m_strErrorLogName
        End Get
    End Property

    Public ReadOnly Property ErrorLogDirectory() As String
        Get
            Return m_strErrorLogDirectory
        End Get
    End Property


    Public ReadOnly Property ErrorLogFileName() As String
        Get
            ' For example, the name Error gives Error.Log.
            Return ErrorLogName & m_strERROR_LOG_FILE_NAME_EXTENSION
        End Get
    End Property

    Public Property ErrorMessage() As String
        Get
            Try
                Return m_strErrorMessage
            Catch Exc As Exception
                Return "Error getting error message"
            End Try
        End Get
        Set(ByVal Value As String)
            ' Every assignment is also written to the log as an Error entry, which is how SetError
            ' logs its message.
            m_strErrorMessage = Value
            WriteError(Value)
        End Set
    End Property

    Public Property Status() As ClassStatus
        Get
            Try
                Return m_lngStatus
            Catch Ex As Exception
                Return ClassStatus.STATUS_INVALID
            End Try
        End Get
        Set(ByVal Value As ClassStatus)

            Try
                m_lngStatus = Value
            Catch Exc As Exception
                ErrorMessage = Exc.ToString
                m_lngStatus = ClassStatus.STATUS_INVALID
            End Try

        End Set
    End Property

    Public ReadOnly Property ApplicationName() As String
        Get
            Try
                ' The root element's name, or an empty string when there is no document.
                Return m_objErrorLog.DocumentElement.Name
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

#End Region

End Class
