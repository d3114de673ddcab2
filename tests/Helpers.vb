Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading.Tasks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the regedit rows of this machine through the SQL Server stand-in, the
' program started as a user starts it, and its windows seen and driven through xdotool and xclip.
Module Helpers
    Public ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly ConnString As String = File.ReadAllLines(Path.Combine(Dir, "Business.cfg"))(0)
    Public Const MainTitle As String = "^   Alert di Business"

    Function SqlValue(strSql As String, ParamArray values() As Object) As String
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand(strSql, cn)
            cn.Open()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ' Sets one regedit row of this machine for software Business; Nothing removes it.
    Sub SetRow(strProfile As String, strDetail As String, strName As String, strValue As String, Optional strUser As String = "*")
        SqlValue("DELETE FROM regedit WHERE re_pc = @p0 AND re_user = @p1 AND re_software = 'Business' AND re_profil = @p2 AND re_detail = @p3 AND re_nomprop = @p4",
                 Environment.MachineName, strUser, strProfile, strDetail, strName)
        If strValue IsNot Nothing Then
            SqlValue("INSERT INTO regedit VALUES (@p0, @p1, 'Business', @p2, @p3, @p4, @p5)",
                     Environment.MachineName, strUser, strProfile, strDetail, strName, strValue)
        End If
    End Sub

    Function WaitUntil(fnCondition As Func(Of Boolean), Optional nSeconds As Integer = 15) As Boolean
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(nSeconds)
        Do
            If fnCondition() Then Return True
            Threading.Thread.Sleep(200)
        Loop While DateTime.Now < dtEnd
        Return False
    End Function

    Function Run(strExe As String, strArgs As String) As String
        Dim psi As New ProcessStartInfo(strExe, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            Dim tOut As Task(Of String) = p.StandardOutput.ReadToEndAsync()
            p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(5000) Then p.Kill()
            Return tOut.Result.Trim()
        End Using
    End Function

    Function FindWindow(strName As String, Optional bVisible As Boolean = True) As String
        Return Run("xdotool", "search " & If(bVisible, "--onlyvisible ", "") & "--name """ & strName & """").Split(ControlChars.Lf)(0).Trim()
    End Function

    ' Waits for the dialog titled strTitle, types strTyped if given, and presses Return on it.
    Function Answer(strTitle As String, Optional strTyped As String = Nothing, Optional nSeconds As Integer = 15) As Task(Of Boolean)
        Return Task.Run(Function()
                            If Not WaitUntil(Function() FindWindow("^" & strTitle & "$") <> "", nSeconds) Then Return False
                            Threading.Thread.Sleep(500)
                            If strTyped IsNot Nothing Then Run("xdotool", "type --window " & FindWindow("^" & strTitle & "$") & " " & strTyped)
                            Run("xdotool", "key --window " & FindWindow("^" & strTitle & "$") & " Return")
                            Return True
                        End Function)
    End Function

    Function StartProgram() As Process
        Dim psi As New ProcessStartInfo("mono", "SytaVan.exe Business") With {.WorkingDirectory = Dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As Process = Process.Start(psi)
        Assert.True(WaitUntil(Function() Listening(1001) AndAlso FindWindow(MainTitle, False) <> "" AndAlso FindWindow(MainTitle) = ""), "the program did not start hidden on port 1001")
        Return p
    End Function

    Sub StopProgram(p As Process)
        If Not p.HasExited Then p.Kill()
        p.WaitForExit()
    End Sub

    Function Listening(nPort As Integer) As Boolean
        Try
            Using oClient As New TcpClient()
                Return oClient.ConnectAsync("localhost", nPort).Wait(1000)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub Send(strMessage As String)
        Using oClient As New TcpClient("localhost", 1001)
            Dim arb As Byte() = Text.Encoding.UTF8.GetBytes(strMessage)
            oClient.GetStream().Write(arb, 0, arb.Length)
        End Using
        Threading.Thread.Sleep(300)
    End Sub

    Function Title() As String
        Return Run("xdotool", "getwindowname " & FindWindow(MainTitle, False))
    End Function

    ' Clicks the program's icon in the tray that .ci/run starts (trayer, top right).
    Sub ClickTray(nButton As Integer)
        Dim nWidth As Integer = CInt(Run("xdotool", "getdisplaygeometry").Split(" "c)(0))
        Run("xdotool", "mousemove " & (nWidth - 12) & " 12 click " & nButton)
    End Sub

    ' Clicks the main window at a point given as fractions of its size (the form scales with its font).
    Sub ClickWindow(dX As Double, dY As Double)
        Dim strId As String = FindWindow(MainTitle)
        Dim arrSize() As String = Run("xdotool", "getwindowgeometry --shell " & strId).Split(ControlChars.Lf).Where(Function(s) s.StartsWith("WIDTH") Or s.StartsWith("HEIGHT")).Select(Function(s) s.Split("="c)(1)).ToArray()
        Run("xdotool", "mousemove --window " & strId & " " & CInt(CInt(arrSize(0)) * dX) & " " & CInt(CInt(arrSize(1)) * dY) & " click 1")
    End Sub

    ' The text of the window's alert box, copied through the clipboard as a user would.
    Function WindowText() As String
        Dim strText As String = ""
        WaitUntil(Function()
                      ClickWindow(0.2, 0.2)
                      Run("xdotool", "key --window " & FindWindow(MainTitle) & " ctrl+Home shift+ctrl+End ctrl+c")
                      Threading.Thread.Sleep(300)
                      strText = Run("xclip", "-o -selection clipboard").Replace(vbCr, "")
                      Return strText <> ""
                  End Function, 5)
        Return strText
    End Function

    Sub ShowWindow()
        ClickTray(1)
        Assert.True(WaitUntil(Function() FindWindow(MainTitle) <> ""), "the window was not shown")
        Threading.Thread.Sleep(500)
    End Sub
End Module
