' STAND-IN for BusNet.exe, the ERP's main program, which is not on this machine. It appends the
' arguments it was started with, as one line, to BusNet.log beside itself.
Imports System.IO

Module Program
    Sub Main(args As String())
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(GetType(Program).Assembly.Location), "BusNet.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
