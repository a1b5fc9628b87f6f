' Reports an error by optionally showing a modal DisplayError dialog and by appending an Error
' entry through a new RSObject on each call. Settings are read from AppSettings, and both
' functions apply the same defaults for the log directory and system name.
Imports System.Configuration

Public Class ResolutionError
    ''' <summary>
    ''' Declared without a return type, so it returns Object; since nothing is ever assigned to it,
    ''' callers get Nothing.
    ''' </summary>
    Public Shared Function detailedError(ByVal Msg As String, ByVal where As String, Optional ByVal r_OverideVerbose As Boolean = False)

        'Determine if we are using Verbose
        Dim verbose As Boolean
        Dim ErrorLogLocation As String
        Dim SystemName As String
        Dim errorLog As Object

        Try
            ' A value that CBool cannot convert is caught below, and that turns the dialog on.
            verbose = CBool(ConfigurationSettings.AppSettings("Resolution.Verbose"))
        Catch

            'If we get an error break into the top level
            verbose = True
        End Try


        ' r_OverideVerbose forces the dialog even when the setting is False.
        If verbose Or r_OverideVerbose Then
            Dim errObj As New DisplayError
            errObj.LblWhereErrorOccured.Text = where
            errObj.LblDetailedErrorMsg.Text = Msg
            errObj.ShowDialog()
            errObj.Dispose()

        End If

        ErrorLogLocation = ConfigurationSettings.AppSettings("ErrorFileLocation")
        ' A missing key returns Nothing, which Visual Basic treats as equal to "", so a missing or
        ' empty setting both fall back to the default.
        If ErrorLogLocation = "" Then
            ErrorLogLocation = "C:/program files/resolution/"
        End If

        SystemName = ConfigurationSettings.AppSettings("SystemName")
        If SystemName = "" Then
            SystemName = "General"
        End If

        'write the error to the error log
        errorLog = New RSObject("Error", ErrorLogLocation, SystemName)
        ' errorLog is typed Object, so WriteError is bound at run time. The entry goes to
        ' Error.Log in ErrorLogLocation, for example C:/program files/resolution/Error.Log, and
        ' SystemName becomes the root only when the file is new.
        errorLog.WriteError(Msg + " " + vbNewLine + where)
        errorLog = Nothing

    End Function

    Public Shared Function WriteErrorOnly(ByVal Msg As String, ByVal where As String) As String

        Dim ErrorLogLocation As String
        Dim SystemName As String
        Dim errorLog As Object

        ErrorLogLocation = ConfigurationSettings.AppSettings("ErrorFileLocation")
        If ErrorLogLocation = "" Then
            ErrorLogLocation = "C:/program files/resolution/"
        End If

        SystemName = ConfigurationSettings.AppSettings("SystemName")
        If SystemName = "" Then
            SystemName = "General"
        End If

        'write the error to the error log without a message box
        errorLog = New RSObject("Error", ErrorLogLocation, SystemName)
        errorLog.WriteError(Msg + " " + vbNewLine + where)
        errorLog = Nothing

        ' Returns the directory actually used, after the default has been applied.
        Return ErrorLogLocation

    End Function

End Class
