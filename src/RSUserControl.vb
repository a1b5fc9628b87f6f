''' <summary>
''' UserControl that keeps an XML error log through one RSObject created in its constructor, passing
''' every log write, error message and status change on to it. Each public member catches its own
''' exceptions and falls back to a fixed value, so callers see False, an empty string or an invalid
''' status instead of an exception. Until the RSObject exists, the log name and directory come from
''' the running application. After that they are read back from the RSObject.
''' </summary>
Public Class RSUserControl
    Inherits System.Windows.Forms.UserControl

#Region "Declarations"

    Private m_objRSObject As RSObject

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

    'constructor
    Public Sub New()

        MyBase.New()
        Try

            ' The arguments are evaluated while m_objRSObject is still Nothing, so the log is
            ' named after Application.ProductName and placed in the executable's folder. A product
            ' named Sales gives Sales.Log there, with a Sales root.
            m_objRSObject = New RSObject(ErrorLogName, ErrorLogDirectory, ApplicationName)
            ' This replaces whatever status RSObject set during Initialise.
            Status = ClassStatus.STATUS_VALID

        Catch Ex As Exception
            ' With no RSObject, the Status setter fails and its catch tries to set ErrorMessage,
            ' which also fails silently, so nothing is recorded.
            Status = ClassStatus.STATUS_INVALID

        End Try

    End Sub

#End Region

#Region "Functions"

    'sets the status to invalid and sets the error message for this object
    'called whenever a function in this object encounters an error
    Protected Sub SetError(ByVal v_strErrorMessage As String)

        Try
            Status = ClassStatus.STATUS_INVALID
            ' RSObject's ErrorMessage setter also writes an Error entry, so this both stores and
            ' logs the message.
            ErrorMessage = v_strErrorMessage
        Catch Ex As Exception

        End Try

    End Sub

    Public Function WriteError(ByVal v_strErrorMessage As String) As Boolean
        Try
            ' True means only that no exception escaped; RSObject's Boolean result is discarded,
            ' here and in the two functions below.
            m_objRSObject.WriteError(v_strErrorMessage)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public Function WriteInfo(ByVal v_strInfoMessage As String) As Boolean
        Try
            m_objRSObject.WriteInfo(v_strInfoMessage)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public Function WriteWarning(ByVal v_strWarningMessage As String) As Boolean
        Try
            m_objRSObject.WriteWarning(v_strWarningMessage)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property ErrorLogName() As String
        Get
            Try
                ' After construction this is the log's root element name, which for a file already
                ' on disk may differ from the product name.
                Return ApplicationName
            Catch Ex As Exception
                Return "ErrorLog"
            End Try
        End Get

    End Property

    Public ReadOnly Property ErrorLogDirectory() As String
        Get
            Try
                ' Checking for Nothing lets the constructor read this property before the RSObject
                ' is assigned.
                If m_objRSObject Is Nothing Then
                    ErrorLogDirectory = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
                Else
                    ErrorLogDirectory = m_objRSObject.ErrorLogDirectory
                End If
            Catch Ex As Exception
                ErrorLogDirectory = "C:\"
            End Try
        End Get
    End Property

    Public ReadOnly Property ApplicationName() As String
        Get
            Try
                If m_objRSObject Is Nothing Then
                    ApplicationName = System.Windows.Forms.Application.ProductName
                Else
                    ApplicationName = m_objRSObject.ApplicationName
                End If
            Catch Ex As Exception
                ApplicationName = "Resolution.Product"
            End Try
        End Get
    End Property

    Public Property ErrorMessage() As String
        Get
            Try
                ErrorMessage = m_objRSObject.ErrorMessage
            Catch Ex As Exception
                ErrorMessage = "Error getting error message"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                m_objRSObject.ErrorMessage = Value
            Catch Ex As Exception
            End Try
        End Set
    End Property

    Public Property Status() As ClassStatus
        Get
            Try
                ' Statuses are matched by number, 1 and -1 in both enums. A missing RSObject gives
                ' invalid through the catch, and any other stored value leaves the result at zero.
                Select Case m_objRSObject.Status
                    Case ClassStatus.STATUS_INVALID
                        Status = ClassStatus.STATUS_INVALID
                    Case ClassStatus.STATUS_VALID
                        Status = ClassStatus.STATUS_VALID
                End Select
            Catch Exc As Exception
                Status = ClassStatus.STATUS_INVALID
            End Try
        End Get
        Set(ByVal Value As ClassStatus)

            Try
                Select Case Value
                    Case ClassStatus.STATUS_VALID
                        m_objRSObject.Status = RSObject.ClassStatus.STATUS_VALID
                    Case ClassStatus.STATUS_INVALID
                        m_objRSObject.Status = RSObject.ClassStatus.STATUS_INVALID
                End Select
            Catch Exc As Exception
                ' Reached when there is no RSObject; the ErrorMessage setter then swallows its own
                ' failure.
                ErrorMessage = Exc.ToString
            End Try

        End Set
    End Property

    Public ReadOnly Property ErrorLogFileName() As String
        Get
            Try
                ' Empty when there is no RSObject.
                Return m_objRSObject.ErrorLogFileName
            Catch Ex As Exception
                Return ""
            End Try
        End Get
    End Property

#End Region

End Class
