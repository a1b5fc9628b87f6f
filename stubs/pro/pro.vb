' Stand-in for the scanning utility (pro.exe), a host program that is not on this machine. It
' records the database path it was started with, on its output and in pro.args.txt beside it,
' and exits.
Imports System.IO

Module pro
    Sub Main(ByVal args() As String)
        Dim line As String = String.Join(" ", args)
        Console.WriteLine(line)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pro.args.txt"), line & Environment.NewLine)
    End Sub
End Module
