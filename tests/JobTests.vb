Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The program started as a user starts it (mono SytaVan.exe Business, beside Business.cfg and
' BusNet.exe), fed on port 1001 as the alert service feeds it, and looked at on the display.
Public Class JobTests
    Implements IDisposable

    Private ReadOnly oProgram As Process
    Private ReadOnly strAlertDir As String = Path.Combine(Path.GetTempPath(), "sytavan-alert-" & Guid.NewGuid().ToString("N")) & "/"

    Public Sub New()
        SetRow("Business", "Debug", "DisableMutex", "1")
        SetRow("Business", "BusServ", "AlertServer", "localhost")
        SetRow("Business", "BusServ", "AlertDir", strAlertDir)
        Directory.CreateDirectory(strAlertDir)
        oProgram = StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram(oProgram)
    End Sub

    <Fact>
    Public Sub StartsHiddenInTheTrayListeningOnPort1001()
        Threading.Thread.Sleep(2000)
        Assert.False(oProgram.HasExited)
        Assert.True(Listening(1001))
        Assert.Equal("", FindWindow(MainTitle))
    End Sub

    <Fact>
    Public Sub RegistersTheMachineNameWithTheAlertServer()
        Dim oListener As New TcpListener(IPAddress.IPv6Any, 1002)
        oListener.Server.DualMode = True
        oListener.Start()
        Try
            Assert.True(WaitUntil(Function() oListener.Pending()), "nothing reached port 1002")
            Using oClient As TcpClient = oListener.AcceptTcpClient()
                Dim arb(255) As Byte
                Threading.Thread.Sleep(300)
                Assert.Equal(Environment.MachineName, Text.Encoding.UTF8.GetString(arb, 0, oClient.GetStream().Read(arb, 0, arb.Length)))
            End Using
        Finally
            oListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StructuredAlertsFillTheWindowAndTheCount()
        Send("--*BS__SIAL;mario;ordine 12;arrivato;*--")
        Send("--*BS__SIAL;anna;fattura;*--")
        Assert.True(WaitUntil(Function() Title().StartsWith("Alert di Business ( 2)")), Title())
        ShowWindow()
        Assert.Equal("Mittente: mario" & vbLf & "Oggetto:  ordine 12" & vbLf & "Testo:    arrivato" & vbLf & vbLf &
                     "Mittente: anna" & vbLf & "Oggetto:  fattura", WindowText())
    End Sub

    <Fact>
    Public Sub PlainAlertsAreAppended()
        Send("--*Magazzino chiuso;*--")
        Send("--*Riapre lunedi;*--")
        Assert.True(WaitUntil(Function() Title().StartsWith("Alert di Business ( 1)")), Title())
        ShowWindow()
        Assert.Equal("--*Magazzino chiuso" & vbLf & vbLf & "--*Riapre lunedi", WindowText())
    End Sub

    <Fact>
    Public Sub CommandsStartBusNetWithTheirArguments()
        Dim strLog As String = Path.Combine(Dir, "BusNet.log")
        File.Delete(strLog)
        Send("-*-BUSPICK;BBS_CORTO")
        Send("-*-BUSPICK;BBS_WHITE_X;azienda1;op1")
        Send("-*-BBSPICK;BBS_WHITEUSER_NTSWORK.BBS;az;op")
        Send("-*-BUSPICK;a""b;az;op")
        Send("-*-BBSRICM;x y;az;op")
        Assert.True(WaitUntil(Function() File.Exists(strLog) AndAlso File.ReadAllLines(strLog).Length = 2))
        Threading.Thread.Sleep(2000)
        Dim arrLines() As String = File.ReadAllLines(strLog)
        Array.Sort(arrLines)
        Assert.Equal({"az . op Business BNPKPICK /B SCHE_BBPKPICK_WHITEUSER_NTSWORK.BBS", "azienda1 . op1 Business BNPKSTET /B BBS_WHITE_X"}, arrLines)
    End Sub

    <Fact>
    Public Sub AnAlertServerThatDoesNotAnswerLeavesTheWindowFree()
        ' A listener with a full queue leaves the program's connection attempt unanswered.
        Dim oListener As New TcpListener(IPAddress.IPv6Any, 1002)
        oListener.Server.DualMode = True
        oListener.Start(0)
        Dim arrQueue = Enumerable.Range(0, 3).Select(Function(i) New TcpClient().ConnectAsync("127.0.0.1", 1002)).ToArray()
        Try
            Threading.Thread.Sleep(2000)
            Send("--*BS__SIAL;mario;ordine 12;*--")
            Assert.True(WaitUntil(Function() Title().StartsWith("Alert di Business ( 1)")), Title())
        Finally
            oListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TrayClicksWithNoAlertLeaveItHiddenOrEndIt()
        ClickTray(1)
        Threading.Thread.Sleep(1500)
        Assert.Equal("", FindWindow(MainTitle))
        Dim tBox = Answer("Messaggio di Busserv")
        ClickTray(3)
        Assert.True(tBox.Result)
        Assert.True(oProgram.WaitForExit(10000), "the program did not end")
    End Sub

    <Fact>
    Public Sub CloseButtonHidesAndClearsTheAlerts()
        Send("--*BS__SIAL;mario;primo;*--")
        Send("--*BS__SIAL;mario;secondo;*--")
        ShowWindow()
        ClickWindow(0.926, 0.933)
        Assert.True(WaitUntil(Function() FindWindow(MainTitle) = ""), "the window was not hidden")
        Send("--*BS__SIAL;anna;terzo;*--")
        Assert.True(WaitUntil(Function() Title().StartsWith("Alert di Business ( 1)")), Title())
        ShowWindow()
        Assert.Equal("Mittente: anna" & vbLf & "Oggetto:  terzo", WindowText())
    End Sub

    <Fact>
    Public Sub SaveButtonWritesTheAlertsToTheFileProposed()
        Send("--*BS__SIAL;mario;ordine 12;arrivato;*--")
        ShowWindow()
        Dim tBox = Answer("File di testo per Business")
        ClickWindow(0.798, 0.933)
        Assert.True(tBox.Result)
        Assert.True(WaitUntil(Function() Directory.GetFiles(strAlertDir).Length = 1))
        Dim strFile As String = Directory.GetFiles(strAlertDir)(0)
        Assert.Matches("AL \[\d\d-\d\d-\d\d \d\d-\d\d-\d\d\]\.txt$", strFile)
        Assert.Equal("Mittente: mario" & vbCrLf & "Oggetto:  ordine 12" & vbCrLf & "Testo:    arrivato" & vbCrLf & vbCrLf, File.ReadAllText(strFile))
    End Sub
End Class
