Imports System.Configuration
Imports System.IO

''' <summary>
''' Reports from Common and functions. An error goes the way CaptureCommon reports one, through
''' ResolutionError.detailedError; any other trace is appended to the file named by where, in the
''' folder where ResolutionError writes its log.
''' </summary>
Public Class Tracer
    Public Shared Sub Trace(ByVal message As String, ByVal isError As Boolean, ByVal where As String, ByVal overrideVerbose As Boolean)
        If isError Then
            ResolutionError.detailedError(message, where, overrideVerbose)
            Return
        End If
        Dim folder As String = ConfigurationManager.AppSettings("ErrorFileLocation")
        If folder = "" Then folder = "C:/program files/resolution/"
        File.AppendAllText(Path.Combine(folder, where), message & vbNewLine)
    End Sub
End Class
