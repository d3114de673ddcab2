' Lets the user pick the full path of a .txt alert file, defaulting to a time-stamped name in a
' folder read from the registry. The path is typed in the box or its folder part is swapped via
' the Windows folder dialog, while the file name is kept. The caller reads gbAnnullato and
' gstrPath after the form closes. The fields strPath and strName are scratch state that
' SeparatePathAndFileName overwrites on each use.
Imports System.Runtime.InteropServices

Partial Friend Class fmPath
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set True by the close button and False only after cmdGo has validated the box, so it tells
    ''' the caller whether gstrPath holds an accepted path.
    ''' </summary>
    Public gbAnnullato As Boolean
    Public gstrPath As String
    Private strBus As String
    ''' <summary>
    ''' Reused: the load step puts the default folder here, and later SeparatePathAndFileName
    ''' overwrites it with the folder part of the box.
    ''' </summary>
    Private strPath As String
    Private strName As String

    'Constant declarations for SHBrowseForFolder API
    Const BIF_RETURNONLYFSDIRS As Short = 1
    Const BIF_DONTGOBELOWDOMAIN As Short = 2
    Const BIF_STATUSTEXT As Short = 4
    Const BIF_RETURNFSANCESTORS As Short = 8
    Const BIF_EDITBOX As Short = 10
    Const BIF_BROWSEFORCOMPUTER As Short = 4096
    Const BIF_BROWSEFORPRINTER As Short = 8192
    Const BIF_BROWSEINCLUDEFILES As Short = 16384
    Const MAX_PATH As Short = 260

    ''' <summary>
    ''' Passed by reference to SHBrowseForFolder, with its pointer and handle fields held as 32-bit
    ''' Integer values.
    ''' </summary>
    Private Structure BrowseInfo
        Dim hWndOwner As Integer
        Dim pIDLRoot As Integer
        Dim pszDisplayName As Integer
        Dim lpszTitle As Integer
        Dim ulFlags As Integer
        Dim lpfnCallback As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

    'API declaration for shell32.dll
    Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
    Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer

    Private Sub cmdChiudi_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdChiudi.Click
        gbAnnullato = True
        Me.Close()
    End Sub

    Private Sub cmdGo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGo.Click
        Try
            If Trim(edPath.Text) = "" Then
                MsgBox("Nome del file obbligatorio.", MsgBoxStyle.Exclamation, "Messaggio di BusServ")
                edPath.Focus()
                Exit Sub
            End If
            AddDirSep((edPath.Text))
            ' The check ignores case, so "C:\Alert\x.TXT" is kept while "C:\Alert\x" becomes
            ' "C:\Alert\x.txt".
            If LCase(Strings.Right(edPath.Text, 4)) <> ".txt" Then edPath.Text = edPath.Text + ".txt"
            SeparatePathAndFileName(edPath.Text, strPath, strName)
            ' Only the folder part must exist; the file itself does not need to.
            If Not IO.Directory.Exists(strPath) Then
                MsgBox("Percorso: " + strPath + " inesistente.", MsgBoxStyle.Exclamation, "Messaggio di BusServ")
                edPath.Focus()
                Exit Sub
            End If
            gbAnnullato = False
            gstrPath = edPath.Text
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub fmPath_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try
            ' Each registry value gets a trailing backslash unless it already ends in "/" or "\",
            ' so the folder and the file name can be joined directly.
            strBus = GetSettingReg("Business", "Business", "Dir", "C:")
            If Strings.Right(Trim(strBus), Len("/")) <> "/" And Strings.Right(Trim(strBus), Len("\")) <> "\" Then
                strBus = RTrim(strBus) & "\"
            End If
            strPath = GetSettingReg("Business", "Business\BusServ", "AlertDir", strBus & "Alert")
            If Strings.Right(Trim(strPath), Len("/")) <> "/" And Strings.Right(Trim(strPath), Len("\")) <> "\" Then
                strPath = RTrim(strPath) & "\"
            End If
            ' The timestamp uses hyphens instead of slashes and colons, giving a name like "AL
            ' [dd-MM-yy HH-mm-ss].txt" that is valid as a file name.
            strName = strPath & "AL [" & System.DateTime.Now.ToString("dd-MM-yy HH-mm-ss") & "].txt"
            edPath.Text = strName
            Me.StartPosition = FormStartPosition.CenterScreen
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
        Try
            NetBrowse(edPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub NetBrowse(ByRef edCont As System.Windows.Forms.Control)
        Dim lpIDList As Integer
        Dim BI As BrowseInfo
        Dim strFolder, strTitle As String
        Dim pTitle As IntPtr
        Try
            strTitle = vbCrLf & "Selezionare la directory di destinazione."
            BI.hWndOwner = Me.Handle.ToInt32
            ' The title is copied as ANSI text into unmanaged memory, and it is freed as soon as
            ' the modal dialog returns.
            pTitle = Marshal.StringToHGlobalAnsi(strTitle)
            BI.lpszTitle = pTitle.ToInt32
            BI.ulFlags = BIF_RETURNONLYFSDIRS
            lpIDList = SHBrowseForFolder(BI)
            Marshal.FreeHGlobal(pTitle)
            ' A zero result means the dialog was cancelled, and the box is then left unchanged.
            If lpIDList Then
                ' The API fills a buffer of MAX_PATH spaces, and only the text before the first
                ' null character is kept.
                strFolder = Space(MAX_PATH)
                SHGetPathFromIDList(lpIDList, strFolder)
                Marshal.FreeCoTaskMem(New IntPtr(lpIDList))
                strFolder = Strings.Left(strFolder, InStr(strFolder, vbNullChar) - 1)
                ' An empty result means the chosen item has no file-system path.
                If strFolder = "" Then
                    MsgBox("Percorso non valido.", MsgBoxStyle.Exclamation, "Messaggio di RegAll")
                    Exit Sub
                End If
                ' The chosen folder takes the place of the folder in the box; the file name stays.
                SeparatePathAndFileName(edPath.Text, strPath, strName)
                edPath.Text = strFolder & "\" & strName
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub SeparatePathAndFileName(ByRef FullPath As String, Optional ByRef Path As String = "", Optional ByRef FileName As String = "")
        ' Route Path & Name
        'variable declaration
        Dim n, x As Integer
        Dim IsColon As Boolean
        Try
            'initialize variables
            n = InStrRev(FullPath, "\")
            x = InStrRev(FullPath, "/")
            If x > n Then n = x
            'check first for Novell path
            x = InStrRev(FullPath, ":")
            If x > n Then n = x : IsColon = True
            'check if a path is given
            If n = 0 Then
                Path = CurDir()
                FileName = FullPath
            Else
                'set directory name
                If IsColon Then Path = Strings.Left(FullPath, n) Else Path = Strings.Left(FullPath, n - 1)
                FileName = Mid(FullPath, n + 1)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Messaggio da BusServ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Trailing spaces are dropped before the backslash is added, so "C:\Data  " becomes
    ''' "C:\Data\", while a value already ending in a separator is left as it is.
    ''' </summary>
    Public Sub AddDirSep(ByRef strPathName As String)
        ' Add to String at end of the String
        If Strings.Right(Trim(strPathName), Len("/")) <> "/" And Strings.Right(Trim(strPathName), Len("\")) <> "\" Then
            strPathName = RTrim(strPathName) + "\"
        End If
    End Sub
End Class
