' STAND-IN for the ERP's alert service, which is not on this machine. Without arguments it listens
' on port 1002 and prints each machine name that registers there; "send <host> <message>" sends
' one message to that host's port 1001, as the service sends alerts and commands.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program
    Sub Main(args As String())
        If args.Length = 3 AndAlso args(0) = "send" Then
            Using oClient As New TcpClient(args(1), 1001)
                Dim arbMsg As Byte() = Encoding.UTF8.GetBytes(args(2))
                oClient.GetStream().Write(arbMsg, 0, arbMsg.Length)
            End Using
            Return
        End If
        Dim oListener As New TcpListener(IPAddress.Any, 1002)
        oListener.Start()
        Console.WriteLine("Alert service stand-in listening on port 1002")
        While True
            Using oClient As TcpClient = oListener.AcceptTcpClient()
                Dim arbBuf(1023) As Byte
                Dim n As Integer = oClient.GetStream().Read(arbBuf, 0, arbBuf.Length)
                Console.WriteLine("Registered: " & Encoding.UTF8.GetString(arbBuf, 0, n))
            End Using
        End While
    End Sub
End Module
