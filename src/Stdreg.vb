Option Strict On
Module Stdreg

    ''' <summary>
    ''' Caption used by every message box that MsgBoxErr and MsgBoxInfo show.
    ''' </summary>
    Public Const TTLMSG As String = "Messaggio da BusSqlMan"

    ''' <summary>
    ''' Mode shared by every call of GetSettingReg. The value 9 means it has not been resolved yet,
    ''' and the first database read replaces it with 0, 1 or 2. With 0, reads go to the Windows
    ''' registry. With 1, rows whose re_user is "*" are matched. With 2, rows for the current
    ''' Windows user name are matched.
    ''' </summary>
    Public GetSettingRegPerUser As Integer = 9
    ''' <summary>
    ''' Cached connection string. It stays empty until GetSettingReg loads it from the profile .cfg
    ''' file, and while it is empty every call falls through to the Windows registry.
    ''' </summary>
    Public PrcConn As String = ""

    'velocizza la lettura del registro di windows perchè tiene 
    'in memoria (variabile globale PrcConn) la connessione al database 
    'per un successivo uso (la prima volta impiega qualche secondo).

    Sub MsgBoxErr(ByVal strMsg As String)
        MessageBox.Show(strMsg, TTLMSG, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Sub MsgBoxInfo(ByVal strMsg As String)
        MessageBox.Show(strMsg, TTLMSG, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Changes strPwd in place. Each character code is XORed with the string length, and then the
    ''' character's index is added (istr Mod Length always equals istr here). For a string of length
    ''' 3, code 65 at index 1 gives 65 Xor 3 = 66, plus 1 = 67. An empty string stays empty and
    ''' returns True. On any exception a message is shown, strPwd is left untouched and Exit
    ''' Function returns False.
    ''' </summary>
    Function Codifica(ByRef strPwd As String) As Boolean
        Dim istr As Integer, vAsc As Integer, _
            vChr As String = ""
        Try
            For istr = 0 To strPwd.Length - 1
                vAsc = Asc(strPwd.Chars(istr)) Xor strPwd.Length
                vAsc += (istr Mod strPwd.Length)
                vChr = vChr + Chr(vAsc)
            Next
            strPwd = vChr
        Catch ex As Exception
            MsgBox("Error in CLN__STD.Codifica" & vbCrLf & "Error: " & ex.ToString, MsgBoxStyle.Exclamation, "Messaggio da Bus.Net")
            Exit Function
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Inverse of Codifica, with its steps in reverse order: first subtract the index, then XOR
    ''' with the length, which encoding does not change. Continuing the example, 67 - 1 = 66 and 66
    ''' Xor 3 = 65. GetSettingReg applies this to a .cfg line that does not contain "SERVER".
    ''' </summary>
    Function Decodifica(ByRef strPwd As String) As Boolean
        Dim istr As Integer, vAsc As Integer, _
            vChr As String = ""
        Try
            For istr = 0 To strPwd.Length - 1
                vAsc = Asc(strPwd.Chars(istr)) - (istr Mod strPwd.Length)
                vAsc = vAsc Xor strPwd.Length
                vChr = vChr + Chr(vAsc)
            Next
            strPwd = vChr
        Catch ex As Exception
            MsgBox("Error in CLN__STD.Decodifica" & vbCrLf & "Error: " & ex.ToString, MsgBoxStyle.Exclamation, "Messaggio da Bus.Net")
            Exit Function
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns the first space-delimited token of the trimmed text. It returns "Business" when the
    ''' text is blank or Nothing, or when the token is ".". For example, "  Prova /x" yields
    ''' "Prova", while ". /x" yields "Business". Only spaces split tokens, so a tab stays part of
    ''' the name.
    ''' </summary>
    Function CheckBusProfilo(ByVal strComando As String) As String
        Dim strProfilo As String = "Business"
        If Len(Trim(strComando)) = 0 Then
        Else
            Dim s As String = strComando.Trim
            If s.IndexOf(" ") > -1 Then
                strProfilo = s.Substring(0, s.IndexOf(" ")).Trim
            Else
                strProfilo = s.Trim
            End If
            If strProfilo = "." Or strProfilo = "" Then strProfilo = "Business"
        End If
        Return strProfilo
    End Function


    Private Sub ImpostaParametri(ByVal scm As SqlClient.SqlCommand, ByVal re_pc As String, ByVal re_user As String, _
                                 ByVal re_software As String, ByVal re_profil As String, ByVal re_detail As String, _
                                 ByVal re_nomprop As String)
        scm.Parameters.Clear()
        scm.Parameters.AddWithValue("@re_pc", If(re_pc, ""))
        scm.Parameters.AddWithValue("@re_user", If(re_user, ""))
        scm.Parameters.AddWithValue("@re_software", If(re_software, ""))
        scm.Parameters.AddWithValue("@re_profil", If(re_profil, ""))
        scm.Parameters.AddWithValue("@re_detail", If(re_detail, ""))
        scm.Parameters.AddWithValue("@re_nomprop", If(re_nomprop, ""))
    End Sub


    ''' <summary>
    ''' Returns setting strValuename for software strkey1 and section strkey2. It reads the regedit
    ''' SQL table when a connection string is available and the Windows registry otherwise. It
    ''' returns strDefault when nothing is found or an exception is caught.
    ''' </summary>
    Function GetSettingReg(ByVal strkey1 As String, ByVal strkey2 As String, ByVal strValuename As String, ByVal strDefault As String) As String

        Dim Key As Microsoft.Win32.RegistryKey
        Dim SystemInst As String = "-1"
        Dim strSubKey As String = ""
        Dim strSOLNONEX As String = ""
        Dim re_valprop As String = ""

        Dim re_pc As String = "*"

        Dim StrCNSERV As String = Environment.MachineName
        Dim strCNUser As String = Environment.UserName
        Dim re_software As String = strkey1
        Dim strIn As String = strkey2
        Dim re_detail As String = "*"

        Try
            ' The text after the first backslash of strkey2 becomes re_detail, and the text before
            ' it becomes the profile used in table lookups. For example, "Main\Grid" gives profile
            ' "Main" and detail "Grid". Without a backslash, re_detail stays "*".
            If strIn.IndexOf("\") > -1 Then
                re_detail = strIn.Substring(strIn.IndexOf("\") + 1)
                strIn = strIn.Substring(0, strIn.IndexOf("\"))
            End If

            ' The connection string is loaded only while PrcConn is empty. It is the first line of
            ' <startup folder>\<profile>.cfg, where the profile comes from the process command
            ' line through CheckBusProfilo. A line containing "SERVER" in any letter case is used
            ' as it is, and any other line is first passed through Decodifica.
            If PrcConn = "" Then
                'IN APPLICATION.STARTUPPATH CERCO IL FILE NOMEPROFILO.CFG
                If IO.File.Exists(Application.StartupPath & "\" & CheckBusProfilo(Command) & ".cfg") Then
                    Dim SR As IO.StreamReader
                    SR = New IO.StreamReader(Application.StartupPath & "\" & CheckBusProfilo(Command) & ".cfg")
                    PrcConn = SR.ReadLine()
                    SR.Close()
                    SR.Dispose()
                    If PrcConn.ToUpper.IndexOf("SERVER") = -1 Then
                        Decodifica(PrcConn)
                    End If
                Else
                    ' PrcConn stays empty, so this call and later ones read the registry, and this
                    ' message appears again on each call.
                    MsgBoxErr("GetSettingReg: File '" & Application.StartupPath & "\" & CheckBusProfilo(Command) & ".cfg' non found!")
                    PrcConn = ""
                End If
            End If

            If PrcConn <> "" Then
                ' Because the result starts as strDefault, a lookup that finds no row returns the
                ' default.
                re_valprop = strDefault
                Dim cn As New SqlClient.SqlConnection(PrcConn)
                Dim scm As SqlClient.SqlCommand
                Dim dr As SqlClient.SqlDataReader = Nothing
                scm = New SqlClient.SqlCommand
                Try
                    cn.Open()
                Catch ex As Exception
                    MsgBoxErr("Error reading ARCPROC.REGEDIT: Si è verificato un errore in fase di collegamento con SQL SERVER. " & _
                              "Il server potrebbe essere non raggiungibile, USERNAME o PWD errati, " & _
                              "oppure il firewall del PC server blocca le connessioni SQL Server client. " & vbCrLf & vbCrLf & _
                              "Dettaglio errore: " & ex.Message)
                    ' A connection failure before the mode is resolved returns the marker "*-*"
                    ' instead of strDefault.
                    If GetSettingRegPerUser = 9 Then
                        Return "*-*"
                    Else
                        Return strDefault
                    End If
                End Try

                scm.Connection = cn

                ' On the first working connection, the SystemInst row for this machine is read,
                ' with "*" for user, profile and detail. Its value then fixes the mode for the
                ' rest of the process.
                If GetSettingRegPerUser = 9 Then
                    scm.CommandText = "SELECT TOP 1 re_valprop FROM regedit " & _
                                      " WHERE re_pc = @re_pc" & _
                                      " AND re_user = @re_user" & _
                                      " AND re_software = @re_software" & _
                                      " AND re_profil = @re_profil" & _
                                      " AND re_detail = @re_detail" & _
                                      " AND re_nomprop = @re_nomprop" & _
                                      " ORDER BY re_user DESC"
                    ImpostaParametri(scm, StrCNSERV, "*", re_software, "*", "*", "SystemInst")
                    scm.Connection = cn
                    Try
                        dr = scm.ExecuteReader
                    Catch ex As Exception
                        cn.Close()
                        ' The mode stays 9 and this call reads the registry, so the next call
                        ' tries the database again.
                        GoTo LeggiRegistro
                    End Try
                    If dr.HasRows Then
                        dr.Read()
                        ' Val takes the leading number of the text. "2" gives 2, and "7" is out of
                        ' range and becomes 1. Text with no leading digits gives 0, which selects
                        ' the registry.
                        GetSettingRegPerUser = CInt(Val(dr.Item("re_valprop").ToString))
                        If GetSettingRegPerUser <> 0 And GetSettingRegPerUser <> 1 And GetSettingRegPerUser <> 2 Then
                            GetSettingRegPerUser = 1
                        End If
                    Else
                        ' When there is no SystemInst row for this machine, mode 1 applies and
                        ' rows shared by all users are matched.
                        GetSettingRegPerUser = 1
                    End If
                    dr.Close()
                End If

                If GetSettingRegPerUser = 0 Then
                    ' leggo da LOCALMACHINE
                    cn.Close()
                    GoTo LeggiRegistro
                End If

                ' AlertServer and AlertDir are first looked up under the command-line profile,
                ' then under the profile taken from strkey2. A value found in the second lookup is
                ' inserted under the command-line profile so the next call finds it directly. If
                ' both are blank, the user is asked for the server name. These fallbacks run only
                ' when the value so far, which starts as strDefault, is blank.
                If strValuename = "AlertServer" Or strValuename = "AlertDir" Then
                    scm.CommandText = "SELECT TOP 1 re_valprop FROM regedit " & _
                                      " WHERE re_pc = @re_pc" & _
                                      " AND re_user = @re_user" & _
                                      " AND re_software = @re_software" & _
                                      " AND re_profil = @re_profil" & _
                                      " AND re_detail = @re_detail" & _
                                      " AND re_nomprop = @re_nomprop" & _
                                      " ORDER BY re_user DESC"
                    ' Mode 2 matches rows for the current Windows user, and any other mode matches
                    ' the shared "*" user.
                    ImpostaParametri(scm, StrCNSERV, If(GetSettingRegPerUser = 2, strCNUser, "*"), re_software, _
                                     CheckBusProfilo(Command()), re_detail, strValuename)
                    scm.Connection = cn
                    dr = scm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        re_valprop = dr.Item("re_valprop").ToString
                    End If
                    dr.Close()

                    If re_valprop.Trim = "" Then
                        scm.CommandText = "SELECT TOP 1 re_valprop FROM regedit " & _
                                  " WHERE re_pc = @re_pc" & _
                                  " AND re_user = @re_user" & _
                                  " AND re_software = @re_software" & _
                                  " AND re_profil = @re_profil" & _
                                  " AND re_detail = @re_detail" & _
                                  " AND re_nomprop = @re_nomprop" & _
                                  " ORDER BY re_user DESC"
                        ImpostaParametri(scm, StrCNSERV, If(GetSettingRegPerUser = 2, strCNUser, "*"), re_software, _
                                         strIn, re_detail, strValuename)
                        scm.Connection = cn
                        dr = scm.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            re_valprop = dr.Item("re_valprop").ToString
                        End If
                        dr.Close()

                        If re_valprop.Trim <> "" Then
                            scm.CommandText = "INSERT INTO regedit (re_pc, re_user, re_software, re_profil, re_detail, re_nomprop, re_valprop) " & _
                                              "VALUES (@re_pc, @re_user, @re_software, @re_profil, @re_detail, @re_nomprop, @re_valprop)"
                            ImpostaParametri(scm, StrCNSERV, If(GetSettingRegPerUser = 2, strCNUser, "*"), re_software, _
                                             CheckBusProfilo(Command()), re_detail, strValuename)
                            scm.Parameters.AddWithValue("@re_valprop", re_valprop)
                            scm.ExecuteNonQuery()
                        Else
                            ' The prompt offers the connection's WorkstationId as its default. If
                            ' the user cancels, InputBox returns an empty string, so nothing is
                            ' inserted and the empty string is returned. Single quotes are doubled
                            ' only in the prompt text.
                            re_valprop = InputBox("Sul profilo corrente '" & CheckBusProfilo(Command()).Replace("'", "''") & "' non è stato trovato il nome del server" & vbCrLf & _
                                                  "che distribuisce gli alert (BUSSERV\AlertServer), inserire il nome della macchina server:", "Business NET (BUSSERV.EXE)", cn.WorkstationId, -1, -1)
                            If re_valprop.Trim <> "" Then
                                scm.CommandText = "INSERT INTO regedit (re_pc, re_user, re_software, re_profil, re_detail, re_nomprop, re_valprop) " & _
                                                  "VALUES (@re_pc, @re_user, @re_software, @re_profil, @re_detail, @re_nomprop, @re_valprop)"
                                ImpostaParametri(scm, StrCNSERV, If(GetSettingRegPerUser = 2, strCNUser, "*"), re_software, _
                                                 CheckBusProfilo(Command()), re_detail, strValuename)
                                scm.Parameters.AddWithValue("@re_valprop", re_valprop)
                                scm.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    cn.Close()
                    Return re_valprop
                Else
                    ' Every other setting name is found with a single lookup under the profile
                    ' taken from strkey2.
                    scm.CommandText = "SELECT TOP 1 re_valprop FROM regedit " & _
                                      " WHERE re_pc = @re_pc" & _
                                      " AND re_user = @re_user" & _
                                      " AND re_software = @re_software" & _
                                      " AND re_profil = @re_profil" & _
                                      " AND re_detail = @re_detail" & _
                                      " AND re_nomprop = @re_nomprop" & _
                                      " ORDER BY re_user DESC"
                    ImpostaParametri(scm, StrCNSERV, If(GetSettingRegPerUser = 2, strCNUser, "*"), re_software, _
                                     strIn, re_detail, strValuename)
                    scm.Connection = cn
                    dr = scm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        re_valprop = dr.Item("re_valprop").ToString
                    End If
                    dr.Close()
                    cn.Close()
                    Return re_valprop
                End If
            End If

' The registry is read here, and execution also arrives here directly when PrcConn is empty.
' SystemInst under the HKLM SOLNONEX key for strkey1 picks the location. "-1" reads the HKLM
' subkey named by the whole of strkey2, backslash included. Any other value, or a missing value
' (treated as "0"), reads the HKCU key where VB's SaveSetting stores values. A missing key or
' value returns strDefault.
LeggiRegistro:
            Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE" & strSubKey & "\SOLNONEX\" & strkey1, False)

            If Key Is Nothing Then
                Return strDefault
            End If

            SystemInst = CType(Key.GetValue("SystemInst"), String)
            Key.Close()

            If SystemInst Is Nothing Then
                SystemInst = "0"
            End If

            If SystemInst = "-1" Then
                strSOLNONEX = "SOFTWARE" & strSubKey & "\SOLNONEX\" & strkey1 & "\" & strkey2
                Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strSOLNONEX, False)
            Else
                strSOLNONEX = "Software\VB and VBA Program Settings\" & _
                  strkey1 & "\" & strkey2
                Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strSOLNONEX, False)
            End If

            If Key Is Nothing Then
                Return strDefault
            End If

            re_valprop = CType(Key.GetValue(strValuename), String)

            If re_valprop Is Nothing Then
                Key.Close()
                Return strDefault
            End If

            Key.Close()
            Return re_valprop

        Catch ex As Exception
            ' Any exception from the file, the database or the registry shows this message and
            ' falls back to strDefault.
            MsgBoxErr("Error reading Windows registry" & vbCrLf & "Error: " & ex.Message)
            Return strDefault
        End Try

    End Function


End Module
