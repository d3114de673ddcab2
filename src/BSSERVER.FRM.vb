Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32.Registry

Partial Class BsServer
    Inherits System.Windows.Forms.Form

    Private Const WM_USER As Short = &H400S
    Dim intMax As Integer
    ''' <summary>
    ''' Number of alerts counted since the window was last closed. cmdChiudi_Click resets it. The
    ''' tray text shows it as two characters: 7 gives " 7" and 123 gives "23".
    ''' </summary>
    Dim lCount As Integer
    ''' <summary>
    ''' Zero means no alert is pending. Any positive value makes Timer1 blink the tray icon, lets a
    ''' left click show the window and blocks the right-click exit. It is a Short, so Timer1 wraps
    ''' it at 30000.
    ''' </summary>
    Dim nIndice As Short
    ''' <summary>
    ''' Folder from which ModifyIcon loads the two alert icons. It is set at load to a subfolder of
    ''' the startup path.
    ''' </summary>
    Dim strChildImageDir As String = ""
    ''' <summary>
    ''' Index of the next edRemoto line to print. It is kept at form level so each printPage call
    ''' continues where the previous page stopped.
    ''' </summary>
    Dim nRigaPrint As Integer = 0
    ''' <summary>
    ''' Host contacted by AvvisaBn__etim on port 1002. It is read from the registry at load, with a
    ''' single space as the default.
    ''' </summary>
    Dim strAlertServer As String = ""

    ''' <summary>
    ''' Listener on port 1001, started at load and served by thServerEvent on its own thread.
    ''' </summary>
    Dim oTcpServer As TcpListener = Nothing
    Dim thServer As Thread
    ''' <summary>
    ''' Outgoing client reused across Timer2 ticks until the machine name is sent. AvvisaBn__etim
    ''' then closes it and sets it to Nothing.
    ''' </summary>
    Dim oTcpClient As TcpClient = New TcpClient
    ''' <summary>
    ''' Pending ConnectAsync task. Nothing means no connection attempt is in progress.
    ''' </summary>
    Dim tConnessione As Tasks.Task = Nothing

    ''' <summary>
    ''' Alert log text shared between threads. The listener thread appends to it, Timer1 copies it
    ''' into edRemoto, and edRemoto_TextChanged writes user edits back.
    ''' </summary>
    Public Shared strEdRemoto As String = ""
    ''' <summary>
    ''' Window title queued by the listener thread. Timer1 applies it on the form's thread and
    ''' clears it, so each title is applied once.
    ''' </summary>
    Public Shared strMeText As String = ""
    Public WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog


    Private Sub BsServer_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            Dim bExists As Boolean

            glSolnonexMutexGlobal = 0
            glSolnonexMutexLocal = 0

            '****************************************************************
            ' Controllo solo per la versione finale
            '****************************************************************
            If Val(GetSettingReg("Business", "Business\Debug", "DisableMutex", "0")) = 0 Then
                ' These checks run only when the DisableMutex registry value is 0 or missing. If
                ' the creation reports that the mutex already exists, the form closes before the
                ' listener starts.
                Call SolnonexMutexCrea("NtsBusServMutex", bExists)
                If bExists Then
                    MsgBox("Il programma BUSSERV.EXE è già in esecuzione. Impossibile avviarlo nuovamente.", MsgBoxStyle.Exclamation, "Messaggio di Business NET")
                    Me.Close()
                    Exit Sub
                End If

                ' These two mutexes are only looked up, never created here. Either one being
                ' present stops startup.
                If SolnonexMutexTrova("NtsBusSetupMutex") Then
                    MsgBox("Uno o più componenti di Business NET, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & _
                    "BUSSETUP.EXE (Installazione di Business NET) " & vbCrLf & vbCrLf & _
                    "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", MsgBoxStyle.Exclamation, "Messaggio di Business NET")
                    Me.Close()
                    Exit Sub
                End If

                If SolnonexMutexTrova("NtsBusAggMutex") Then
                    MsgBox("Uno o più componenti di Business NET, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & _
                    "BUSAGGN.EXE (Installazione aggiornamenti) " & vbCrLf & vbCrLf & _
                    "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", MsgBoxStyle.Exclamation, "Messaggio di Business NET")
                    Me.Close()
                    Exit Sub
                End If
            End If
            '*********************************************************************

            intMax = 0

            ' thServerEvent runs the blocking accept loop off the form's thread. Start is called
            ' without an argument, so its Object parameter receives Nothing.
            thServer = New Thread(AddressOf Me.thServerEvent)
            thServer.IsBackground = True '...The listener thread ends with the program
            ' The listener must be created and started before the thread starts, because
            ' thServerEvent calls AcceptTcpClient on it straight away.
            oTcpServer = New TcpListener(1001)

            oTcpServer.Start()
            thServer.Start()

            edRemoto.Text = ""

            lCount = 0
            NotifyIcon1.Text = "Programma di servizio di Business"
            nIndice = 0

            ' Once a second, Timer1 pushes the shared text and title to the form and blinks the
            ' icon.
            Timer1.Interval = 1000
            Timer1.Start()

            ' Timer2 advances the non-blocking connection in AvvisaBn__etim one step per second.
            Timer2.Interval = 1000
            Timer2.Start()


            strAlertServer = GetSettingReg("Business", "Business\BusServ", "AlertServer", " ")

            strChildImageDir = Application.StartupPath & "\BNImages"

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#Region "BsServer.Shown"
    ''' <summary>
    ''' Shown fires after Load, so the window is hidden and the tray state reset as soon as it first
    ''' appears. From then on the program lives in the tray.
    ''' </summary>
    Private Sub BsServer_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        Try
            '...Nasconde la finestra del programma
            Call cmdChiudi_Click(Me.cmdChiudi, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

    Private Sub BsServer_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If eventArgs.CloseReason = CloseReason.WindowsShutDown Then
                Me.Close()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#Region "BsServer.FormClosed"
    Private Sub BsServer_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            '...Elimina il mutex
            Call SolnonexMutexElimina()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Hides the window and clears all alert state: the log, the counter, the tray text, the icon
    ''' (index 3, the form's own) and nIndice. Clearing nIndice stops the blinking in Timer1.
    ''' </summary>
    Private Sub cmdChiudi_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdChiudi.Click
        Try
            Me.Visible = False
            edRemoto.Text = ""
            lCount = 0
            NotifyIcon1.Text = "Programma di servizio di Business"
            ModifyIcon("Programma di servizio di Business", 3)
            nIndice = 0
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cmdMemorizza_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMemorizza.Click

        Dim strNomeFile As String = ""
        Dim stDir As String = ""
        Dim stDirAlert As String = ""
        Dim stDefaultName As String = ""
        Dim swAlert As IO.StreamWriter

        Try
            stDir = GetSettingReg("Business", "Business", "Dir", "C:")
            ' Adds a trailing backslash unless the path already ends with / or \. For example,
            ' "C:" becomes "C:\", so the default alert folder becomes "C:\Alert" and then
            ' "C:\Alert\".
            If Strings.Right(Trim(stDir), Len("/")) <> "/" And Strings.Right(Trim(stDir), Len("\")) <> "\" Then stDir = RTrim(stDir) & "\"

            stDirAlert = GetSettingReg("Business", "Business\BusServ", "AlertDir", stDir & "Alert")
            If Strings.Right(Trim(stDirAlert), Len("/")) <> "/" And Strings.Right(Trim(stDirAlert), Len("\")) <> "\" Then stDirAlert = RTrim(stDirAlert) & "\"

            ' The proposed name is the alert folder, "AL [", the current time as dd-MM-yy
            ' HH-mm-ss, then "].txt". Each save made in a different second gets a distinct
            ' default.
            stDefaultName = stDirAlert & "AL [" & DateTime.Now.ToString("dd-MM-yy HH-mm-ss") & "].txt"

            SaveFileDialog1 = New SaveFileDialog
            SaveFileDialog1.CheckFileExists = False
            SaveFileDialog1.ShowHelp = False
            SaveFileDialog1.DefaultExt = "txt"
            SaveFileDialog1.Title = "File di testo per Business"
            SaveFileDialog1.Filter = "File di testo (*.txt)|*.txt"
            ' InitialDirectory is only a fallback, because FileName above already carries a full
            ' path.
            SaveFileDialog1.InitialDirectory = "C:\"

            SaveFileDialog1.FileName = stDefaultName
            If SaveFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            If SaveFileDialog1.FileName <> "" Then
                strNomeFile = SaveFileDialog1.FileName
            Else
                strNomeFile = ""
            End If

            If Trim(strNomeFile) = "" Then
                MsgBox("Nome del file obbligatorio.", MsgBoxStyle.Exclamation, "Messaggio di BusServ")
                Exit Sub
            End If

            Try
                ' Any existing file is deleted first because the StreamWriter below opens in
                ' append mode. The error raised when no file exists is ignored.
                Kill(strNomeFile)
            Catch Excp As Exception
            End Try

            Me.Refresh()

            swAlert = New StreamWriter(strNomeFile, True)
            ' Writes the whole log as shown in edRemoto, using StreamWriter's default UTF-8
            ' encoding.
            swAlert.Write(edRemoto.Text)

            swAlert.Flush() 'This writes the data and flushes the buffer'
            swAlert.Close() 'Can call close to remove StreamWriter

        Catch Excp As Exception
            MessageBox.Show(Excp.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub cmdStampa_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStampa.Click
        Dim pd As New System.Drawing.Printing.PrintDocument
        Dim dialog As New PrintDialog()

        Try

            dialog.Document = pd
            ' The handler is attached to a new PrintDocument on each click, so it serves only this
            ' print job.
            AddHandler pd.PrintPage, AddressOf Me.printPage

            Dim rValue As DialogResult = dialog.ShowDialog()
            If rValue = Windows.Forms.DialogResult.OK Then
                nRigaPrint = 0
                pd.Print()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' PAGINA DA STAMPARE
    ''' </summary>
    Private Sub printPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim linesPerPage As Single = 0
        Dim yPos As Single = 0
        Dim xPos As Single = 0
        Dim nMoltiplicatore As Single = 0
        Dim line As String = Nothing
        Dim nRigaPagina As Integer = 0

        'FONT CON CUI VIENE STAMPATO
        Dim printFont As New System.Drawing.Font("Arial", 10)
        Dim textLines As String() = Nothing
        Try
            e.PageSettings.Landscape = False
            ' Page capacity in lines. For example, a margin height of 900 and a line height of 16
            ' give 56.25, so the loop prints up to 57 lines (rows 0 to 56).
            linesPerPage = e.MarginBounds.Height / printFont.GetHeight(e.Graphics)
            ' CRLF pairs become LF before splitting, so either line ending yields one entry per
            ' line with no stray CR characters.
            textLines = edRemoto.Text.Replace(vbCrLf, vbLf).Split(vbLf)
            While nRigaPagina < linesPerPage

                If nRigaPrint <= textLines.Length - 1 Then
                    line = textLines(nRigaPrint)
                Else
                    ' Running past the last line sets line to Nothing, which ends this page and
                    ' also keeps the check below from asking for another.
                    line = Nothing
                End If

                If line Is Nothing Then
                    Exit While
                End If
                ' xPos and nMoltiplicatore stay 0, so drawing starts at the page origin rather
                ' than inside MarginBounds.
                yPos = nMoltiplicatore + (nRigaPagina * printFont.GetHeight(e.Graphics))
                e.Graphics.DrawString(line, printFont, Brushes.Black, xPos, yPos, New StringFormat())
                nRigaPrint += 1
                nRigaPagina += 1

            End While
            ' Another page is requested only when this page filled up and lines remain.
            ' PrintDocument then calls printPage again with nRigaPrint preserved.
            If Not line Is Nothing AndAlso nRigaPrint <= textLines.Length - 1 Then
                e.HasMorePages = True
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Index 1 loads alert.ico and index 2 loads alert_d.ico, both from strChildImageDir. Index 3
    ''' restores the form's icon, and any other value changes only the tooltip. Neither ByRef
    ''' argument is modified.
    ''' </summary>
    Private Sub ModifyIcon(ByRef sTooltip As String, ByRef lIndexImage As Integer)

        Try
            NotifyIcon1.Text = sTooltip
            Select Case lIndexImage
                Case 1
                    NotifyIcon1.Icon = New Icon(strChildImageDir & "\alert.ico")
                Case 2
                    NotifyIcon1.Icon = New Icon(strChildImageDir & "\alert_d.ico")
                Case 3
                    NotifyIcon1.Icon = Me.Icon
                Case Else

            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        Try
            Select Case e.Button
                ' A left click shows the window only while an alert is pending (nIndice not 0).
                Case MouseButtons.Left
                    '...Mostra la finestra del programma
                    If nIndice <> 0 Then
                        Me.Visible = True
                    End If
                Case MouseButtons.Right
                    '...Termina il programma con il tasto destro del mouse
                    If nIndice = 0 Then
                        ' Exit is offered only when no alert is pending. Close runs FormClosed,
                        ' which releases the mutex, before the process is killed.
                        If MsgBox("Sei sicuro di voler terminare l'applicazione?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Messaggio di Busserv") = MsgBoxResult.Yes Then
                            Me.Close()
                            Process.GetCurrentProcess().Kill()
                        End If
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        Try
            ' The text box is rewritten only when the shared log differs, so an unchanged log is
            ' not reassigned every second.
            If strEdRemoto <> edRemoto.Text Then
                edRemoto.Text = strEdRemoto
            End If

            If strMeText <> "" Then
                Me.Text = strMeText
                strMeText = ""
            End If

            If nIndice > 0 Then
                ' The wrap keeps the Short well below 32767: 30000 becomes 0, and the next line
                ' makes it 1.
                If nIndice = 30000 Then nIndice = 0
                nIndice = nIndice + 1
                ' Even counts show image 1 and odd counts show image 2, so the icon alternates
                ' each tick. For example, 1 becomes 2 (alert.ico), then 3 (alert_d.ico). IIf
                ' returns an Object, which is converted to Integer for ModifyIcon.
                ModifyIcon("Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")", IIf(nIndice Mod 2 = 0, 1, 2))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick
        Try
            ' Connection attempts run only while the window is hidden. Showing the window pauses
            ' them.
            If Me.Visible Then
                Exit Sub
            End If

            Call AvvisaBn__etim()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    'Questa procedura va a comunicare con il servizio di 
    'avviso di Business, comunicandogli il nome della macchina
    Private Sub AvvisaBn__etim()
        Dim lAttese As Integer = 0
        Dim oNetStreamB As NetworkStream
        Dim arbBuffer As Byte()

        Try
            ' A connected client with no pending attempt means the name was sent on an earlier
            ' tick. The client is then closed and released and Timer2 stopped, so the name is sent
            ' once per run.
            If oTcpClient.Connected AndAlso tConnessione Is Nothing Then
                oTcpClient.Close()
                oTcpClient = Nothing
                Timer2.Stop()
                Exit Sub
            End If

            '...Crea un nuovo oTcpClient
            '...The connection is awaited over the next ticks, not on the form's thread
            Try
                ' The first call starts the attempt, and later ticks return at once until it
                ' completes. A faulted attempt is cleared so the next tick starts a new one, and
                ' an exception from ConnectAsync also leads to ExitProc.
                If tConnessione Is Nothing Then tConnessione = oTcpClient.ConnectAsync(strAlertServer, 1002)
                If Not tConnessione.IsCompleted Then Exit Sub
                If tConnessione.IsFaulted Then tConnessione = Nothing : GoTo ExitProc
                tConnessione = Nothing
            Catch e As Exception
                GoTo ExitProc
            End Try

            lAttese = 1
            ' After a completed task the client is normally already connected, so this wait ends
            ' at once. Otherwise it polls every 10 ms, up to 31999 times (about 320 seconds), on
            ' the form's thread.
            While Not oTcpClient.Connected And lAttese < 32000
                lAttese = lAttese + 1
                Thread.Sleep(10)
            End While

            If oTcpClient.Connected Then
                Debug.Print("CONNESSO SUBITO")
                oNetStreamB = oTcpClient.GetStream()
                If oNetStreamB.CanWrite Then
                    ' Sends only the machine name, as UTF-8 bytes with no terminator. The
                    ' connection stays open until the next tick closes it.
                    arbBuffer = System.Text.Encoding.UTF8.GetBytes(Environment.MachineName)
                    oNetStreamB.Write(arbBuffer, 0, arbBuffer.Length)
                    Application.DoEvents()
                End If
            End If


ExitProc:
            ' On failure the client is kept, and the next Timer2 tick tries again.
            If Not oTcpClient.Connected Then
                Debug.Print("NON CONNESSO SUBITO")
                Err.Clear()
                Exit Sub
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub edRemoto_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles edRemoto.TextChanged
        Try
            ' Keeps the shared copy in step with user edits and with text set by Timer1 and
            ' cmdChiudi_Click.
            strEdRemoto = edRemoto.Text
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns strFile from its first underscore onward, underscore included. For example,
    ''' "ABC_DEF" gives "_DEF", which callers append to a fixed prefix. With no underscore, InStr
    ''' returns 0 and the result is empty.
    ''' </summary>
    Private Function RitornaNomeUtBub(ByVal strFile As String) As String
        Try
            Dim lIndice As Integer
            '...Nome del file: BBS_WHITEUSER_NTSWORK.BBS
            lIndice = InStr(1, strFile, "_")
            If lIndice Then
                '...Ritorna la stringa dalla posizione pari a lIndice fino alla sua
                '   fine. I primi 4 caratteri indicano il prefisso del file.
                '   Il nome utente Bn+ inizia dopo il carattere di _
                RitornaNomeUtBub = Mid(strFile, lIndice)
            Else
                '...Se non trova il carattere di "_" allora non cerca neppure di 
                '   risalire al nome utente.
                RitornaNomeUtBub = ""
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            RitornaNomeUtBub = ""
        End Try
    End Function

    '...Controlla che i parametri ricevuti non contengano virgolette o spazi
    Private Function ArgomentiValidi(ByVal ParamArray arrArgomenti() As String) As Boolean
        ' Rejects Nothing, meaning a field missing from the message, and any quote, space or tab.
        ' Each value is placed between spaces in a command line, so it must stay a single
        ' argument.
        For Each strArgomento As String In arrArgomenti
            If strArgomento Is Nothing OrElse strArgomento.IndexOfAny(New Char() {""""c, " "c, ControlChars.Tab}) >= 0 Then Return False
        Next
        Return True
    End Function

    Private Sub thServerEvent(ByVal oParameter As Object)
        Dim strAscoltato As String = ""
        ' An upper bound of 1024 gives 1025 bytes. A single message may need several reads.
        Dim arbBuffer(1024) As Byte
        Dim arrResults() As String = Nothing
        Dim strDir As String = ""
        Dim lBytesCount As Integer = 0
        Dim oNetStream As NetworkStream

        Dim oTcpClientRemoto As TcpClient

        Try
            While True
                ' Clients are served one at a time: the next accept runs only after this client
                ' has been read and closed.
                oTcpClientRemoto = oTcpServer.AcceptTcpClient()
                oNetStream = oTcpClientRemoto.GetStream

                ' The pause gives the sender time to deliver. The loop below reads only while
                ' DataAvailable is true and stops the first time nothing is pending.
                Thread.Sleep(50)
                strAscoltato = ""
                Do While oNetStream.DataAvailable
                    lBytesCount = oNetStream.Read(arbBuffer, 0, arbBuffer.Length)
                    strAscoltato = strAscoltato & System.Text.Encoding.UTF8.GetString(arbBuffer, 0, lBytesCount)
                Loop
                Debug.Print("Dati arrivati alle " & TimeOfDay & ":  " & vbCrLf & strAscoltato)

                ' Messages starting with "-*-" carry a seven-character command at positions 4 to
                ' 10, followed by semicolon fields. For example, "-*-BUSPICK;A;B;C" puts A, B and
                ' C at indices 1 to 3.
                If Strings.Left(strAscoltato, 3) = "-*-" Then
                    If Mid(strAscoltato, 4, 7) = "BUSPICK" Then
                        arrResults = strAscoltato.Split(";")
                        ' Padding to index 3 makes missing fields Nothing rather than causing an
                        ' index error. ArgomentiValidi then rejects them.
                        ReDim Preserve arrResults(Math.Max(3, UBound(arrResults))) '...Missing fields are Nothing
                        strDir = Application.StartupPath
                        If ArgomentiValidi(arrResults(1), arrResults(2), arrResults(3)) Then
                            ' The argument string is field 2, a dot, field 3, fixed words, then /B
                            ' and field 1. The program started is the one in the startup folder.
                            strParam = arrResults(2) & " . " & arrResults(3) & " Business BNPKSTET /B " & arrResults(1)
                            Call Process.Start(strDir & "\BusNet.exe", strParam)
                        End If
                    End If
                    If Mid(strAscoltato, 4, 7) = "BBSPICK" Then
                        arrResults = strAscoltato.Split(";")
                        ReDim Preserve arrResults(Math.Max(3, UBound(arrResults))) '...Missing fields are Nothing
                        strDir = Application.StartupPath
                        If ArgomentiValidi(arrResults(1), arrResults(2), arrResults(3)) Then
                            ' Same layout, but the /B value is SCHE_BBPKPICK followed by field 1
                            ' from its underscore onward, as returned by RitornaNomeUtBub.
                            strParam = arrResults(2) & " . " & arrResults(3) & " Business BNPKPICK /B SCHE_BBPKPICK" & RitornaNomeUtBub(arrResults(1))
                            Call Process.Start(strDir & "\BusNet.exe", strParam)
                        End If
                    End If

                    If Mid(strAscoltato, 4, 7) = "BBSRICM" Then
                        arrResults = strAscoltato.Split(";")
                        ReDim Preserve arrResults(Math.Max(3, UBound(arrResults))) '...Missing fields are Nothing
                        strDir = Application.StartupPath
                        If ArgomentiValidi(arrResults(1), arrResults(2), arrResults(3)) Then
                            ' Same as the branch above, with the RICM program and schedule prefix.
                            strParam = arrResults(2) & " . " & arrResults(3) & " Business BNPKRICM /B SCHE_BBPKRICM" & RitornaNomeUtBub(arrResults(1))
                            Call Process.Start(strDir & "\BusNet.exe", strParam)
                        End If
                    End If
                Else
                    ' Messages starting with "--*" are alerts. Those with the eight-character tag
                    ' at position 4 carry sender, subject and optional text in fields 1 to 3.
                    If Strings.Left(strAscoltato, 3) = "--*" Then
                        'Alert di Business
                        If Mid(strAscoltato, 4, 8) = "BS__SIAL" Then
                            ' Every alert in this branch is counted. The tray switches to alert
                            ' state only for the first alert since the log was last cleared.
                            lCount = lCount + 1
                            If strEdRemoto = "" Then
                                '...The tray icon is changed on the form's own thread
                                Me.Invoke(Sub()
                                              NotifyIcon1.Text = "Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")"
                                              ModifyIcon("Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")", 1)
                                          End Sub)
                                Beep()
                                nIndice = 1
                            End If
                            arrResults = strAscoltato.Split(";")
                            ReDim Preserve arrResults(Math.Max(3, UBound(arrResults)))
                            ' "*--" in field 3 marks an alert with no body, so only sender and
                            ' subject are logged. Labels are cut to 10 characters, so "Mittente:"
                            ' plus padding becomes "Mittente: " and all values line up in one
                            ' column.
                            If arrResults(3) = "*--" Then
                                strEdRemoto = strEdRemoto & Strings.Left("Mittente:          ", 10) & arrResults(1) & vbCrLf & Strings.Left("Oggetto:          ", 10) & arrResults(2) & vbCrLf & vbCrLf
                            Else
                                strEdRemoto = strEdRemoto & Strings.Left("Mittente:          ", 10) & arrResults(1) & vbCrLf & Strings.Left("Oggetto:          ", 10) & arrResults(2) & vbCrLf & Strings.Left("Testo:          ", 10) & arrResults(3) & vbCrLf & vbCrLf
                            End If
                            ' Queues the title for Timer1: the two-character count, padding, then
                            ' the current date and time.
                            strMeText = "   Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")                                                    " & Now
                            ' Shows a balloon for 5000 ms with the sender and subject. Invoke is
                            ' needed because this code runs on the listener thread.
                            Me.Invoke(Sub() NotifyIcon1.ShowBalloonTip(5000, "Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")", "Mittente: " & arrResults(1) & vbCrLf & "Oggetto: " & arrResults(2), ToolTipIcon.Info))
                        Else
                            ' Other "--*" messages are counted only when the log is empty, so here
                            ' the counter marks just the first pending alert.
                            If strEdRemoto = "" Then
                                lCount = lCount + 1
                                Me.Invoke(Sub()
                                              NotifyIcon1.Text = "Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")"
                                              ModifyIcon("Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")", 1)
                                          End Sub)
                                Beep()
                                nIndice = 1
                            End If
                            ' Only the text before the first semicolon is logged, prefix included.
                            ' Padding to index 1 covers messages with no semicolon: field 1 is
                            ' then Nothing, which never equals "*--".
                            arrResults = Split(strAscoltato, ";")
                            ReDim Preserve arrResults(Math.Max(1, UBound(arrResults)))
                            ' If field 1 is "*--", a blank line follows the entry. Otherwise the
                            ' entry runs straight into the next one.
                            If arrResults(1) = "*--" Then
                                strEdRemoto = strEdRemoto & arrResults(0) & vbCrLf + vbCrLf
                            Else
                                strEdRemoto = strEdRemoto & arrResults(0)
                            End If
                            strMeText = "   Alert di Business (" & Strings.Right(" " & CStr(lCount), 2) & ")                                                    " & Now
                        End If
                    End If
                End If
                ' The connection is closed after each message without sending any reply.
                oTcpClientRemoto.Close()
            End While
        Catch ex As Exception
            ' The Try encloses the whole While loop, so any exception ends the loop and this
            ' thread once the message box is dismissed.
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
