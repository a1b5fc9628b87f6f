' Stand-in for CABARC.EXE, the Windows cabinet tool. It takes the one command GUI gives it,
' CABARC n "<cabinet>" "<file>", and makes that cabinet with Debian's gcab. Exit code: gcab's.
Imports System.Diagnostics

Module CABARC
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 OrElse args(0).ToLowerInvariant() <> "n" Then
            Console.Error.WriteLine("usage: CABARC n <cabinet> <file>")
            Return 1
        End If
        Dim start As New ProcessStartInfo("gcab")
        start.Arguments = "-c -n """ & args(1).Replace("\", "/") & """ """ & args(2).Replace("\", "/") & """"
        start.UseShellExecute = False
        Using gcab As Process = Process.Start(start)
            gcab.WaitForExit()
            Return gcab.ExitCode
        End Using
    End Function
End Module
