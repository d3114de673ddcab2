Option Explicit On
Option Strict On 'richiede dichiarazione esplicita di tutte le variabili e delle conversioni di tipo.
Option Compare Binary

Imports System
Imports System.Windows.Forms.Application
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module basMutex

    ''' <summary>
    ''' Each of these names is used by SolnonexMutexCrea and SolnonexMutexTrova both as it is and
    ''' with the "Global\" prefix.
    ''' </summary>
    Public Const bsMTXBus As String = "SolnonexBusinessMutex"
    Public Const bsMTXUtl As String = "SolnonexBusUtilMutex"
    Public Const bsMTXSet As String = "SolnonexBusSetupMutex"
    Public Const bsMTXAgg As String = "SolnonexBusAggMutex"
    Public Const bsMTXSrv As String = "SolnonexBusServMutex"

    Public bBatch As Boolean = False

    ''' <summary>
    ''' Evaluated once, when the module is initialized.
    ''' </summary>
    Public DirP As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

    Public strParam As String = ""

    'WINDOWS API DICHIARAZIONI
    Private Const SECURITY_DESCRIPTOR_REVISION As Integer = 1
	'come restituzione delle API
    Private Const ERROR_ALREADY_EXISTS As Long = 183&

    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Private Const SYNCHRONIZE As Integer = &H100000
    Private Const MUTANT_QUERY_STATE As Integer = &H1
    ''' <summary>
    ''' &amp;HF0000 Or &amp;H100000 Or &amp;H1 gives &amp;H1F0001, the access that
    ''' SolnonexMutexTrova requests from OpenMutex.
    ''' </summary>
    Private Const MUTEX_ALL_ACCESS As Integer = (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or MUTANT_QUERY_STATE)

    ''' <summary>
    ''' Handles kept by the last SolnonexMutexCrea call, or 0 when there is none.
    ''' SolnonexMutexElimina releases, closes and zeroes them.
    ''' </summary>
    Public glSolnonexMutexGlobal, glSolnonexMutexLocal As Integer

    Private Const LOGON_WITH_PROFILE As Integer = &H1
    Private Const CREATE_DEFAULT_ERROR_MODE As Integer = &H4000000


    'OPENMUTEX
    Private Declare Function CreateMutex Lib "kernel32" Alias "CreateMutexA" (ByRef lpMutexAttributes As SECURITY_ATTRIBUTES, ByVal bInitialOwner As Integer, ByVal lpName As String) As Integer
    Private Declare Function OpenMutex Lib "kernel32" Alias "OpenMutexA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
    Private Declare Function ReleaseMutex Lib "kernel32" (ByVal hMutex As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    ' FUNZIONI DI CHIAMATA
    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal bDaclPresent As Integer, ByVal pDacl As Byte, ByVal bDaclDefaulted As Integer) As Integer
    'INIZIALIZZA DESCRITTORE ATTRIBUTO DI SICUREZZA
    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal dwRevision As Integer) As Integer

    ' TIPI
    Private Structure ACL
        Dim AclRevision As Byte
        Dim Sbz1 As Byte
        Dim AclSize As Integer
        Dim AceCount As Integer
        Dim Sbz2 As Integer
    End Structure

    ''' <summary>
    ''' Only its size and zeroed contents are used. They size and fill the unmanaged buffer that
    ''' InitializeSecurityDescriptor then formats.
    ''' </summary>
    Private Structure SECURITY_DESCRIPTOR
        Dim Revision As Byte
        Dim Sbz1 As Byte
        Dim Control As Integer
        Dim Owner As Integer
        Dim Group As Integer
        Dim sACL As ACL
        Dim Dacl As ACL
    End Structure

    ''' <summary>
    ''' Passed ByRef to CreateMutex. Here lpSecurityDescriptor holds the address of the unmanaged
    ''' buffer as an Integer.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer 'Variable used to hold the length of this structure
        Dim lpSecurityDescriptor As Integer 'Pointer to a SECURITY_DESCRIPTOR structure
        Dim bInheritHandle As Integer 'The handle is inherited when a new process created
    End Structure

    ''' <summary>
    ''' Returns True only when no debugger is attached. IsDebugMode negates it, so IsDebugMode is
    ''' True exactly when a debugger is attached.
    ''' </summary>
    Function IsDesignMode() As Boolean
        If Diagnostics.Debugger.IsAttached Then
            Return False
        End If
        Return True
    End Function

    Function IsDebugMode() As Boolean
        Return Not IsDesignMode()
    End Function

    ''' <summary>
    ''' Creates two mutexes with the same base name. The one in the Global\ namespace is owned by
    ''' the calling thread from creation, and the unprefixed one is created without ownership.
    ''' bExist reports only whether the global one already existed. Under a debugger the function
    ''' returns False and creates nothing. Both handle fields are set to 0 without closing earlier
    ''' handles, so SolnonexMutexElimina has to run before a second call.
    ''' </summary>
    Public Function SolnonexMutexCrea(ByVal strMutexName As String, ByRef bExist As Boolean) As Boolean

        Dim lpSecurityDescriptor As IntPtr

        Dim SolnonexSD As SECURITY_DESCRIPTOR
        Dim SA As SECURITY_ATTRIBUTES

        Dim ret1 As Long
        Dim res2 As Long

        bExist = False

        glSolnonexMutexGlobal = 0
        glSolnonexMutexLocal = 0

        If IsDebugMode() Then Return False

        lpSecurityDescriptor = Marshal.AllocCoTaskMem(Marshal.SizeOf(SolnonexSD))
        ' Copies the zeroed structure, so the buffer starts out filled with zeros.
        Marshal.StructureToPtr(SolnonexSD, lpSecurityDescriptor, False)

        'DESCRITTORE SICUREZZA
        ret1 = InitializeSecurityDescriptor(lpSecurityDescriptor, SECURITY_DESCRIPTOR_REVISION)
        res2 = Err.LastDllError

        ' Every early return frees the buffer first, so no unmanaged memory is left allocated.
        If ret1 = 0 Then Marshal.FreeCoTaskMem(lpSecurityDescriptor) : Return False

        ' Setting DACL present with a zero pointer gives a null DACL. This places no access
        ' restriction on the mutex, so processes of other users and sessions can open it.
        ret1 = SetSecurityDescriptorDacl(lpSecurityDescriptor, 1, 0, 0)
        res2 = Err.LastDllError

        If ret1 = 0 Then Marshal.FreeCoTaskMem(lpSecurityDescriptor) : Return False

        SA.lpSecurityDescriptor = CInt(lpSecurityDescriptor)
        SA.bInheritHandle = 1 'True

        SA.nLength = Len(SA)

        ' Crea semaforo globale (per HKEY_LOCAL_MACHINE)
        ret1 = CreateMutex(SA, 1, "Global\" & strMutexName)
        res2 = Err.LastDllError
        ' Only the global mutex is checked for ERROR_ALREADY_EXISTS. The second CreateMutex call
        ' overwrites res2 without it being tested.
        If res2 = ERROR_ALREADY_EXISTS Then bExist = True
        glSolnonexMutexGlobal = CInt(ret1)

        ' Crea semaforo locale (per HKEY_CURRENT_USER)
        ret1 = CreateMutex(SA, 0, strMutexName)
        res2 = Err.LastDllError
        glSolnonexMutexLocal = CInt(ret1)
        ' The descriptor buffer is freed only after both CreateMutex calls have used it.
        Marshal.FreeCoTaskMem(lpSecurityDescriptor)

        Return True

    End Function

    ''' <summary>
    ''' Releases and closes each non-zero handle and then zeroes its field, so a repeated call does
    ''' nothing. API return values are ignored, and False is returned only when a managed exception
    ''' is caught.
    ''' </summary>
    Public Function SolnonexMutexElimina() As Boolean
        Dim ret As Boolean = False

        Try

            If glSolnonexMutexGlobal <> 0 Then
                ReleaseMutex(glSolnonexMutexGlobal)
                CloseHandle(glSolnonexMutexGlobal)
                glSolnonexMutexGlobal = 0
            End If

            If glSolnonexMutexLocal <> 0 Then
                ReleaseMutex(glSolnonexMutexLocal)
                CloseHandle(glSolnonexMutexLocal)
                glSolnonexMutexLocal = 0
            End If

            ret = True

        Catch ex As Exception
            ret = False
        End Try


        Return ret
    End Function

    ''' <summary>
    ''' Returns True if a mutex with this name exists unprefixed or under "Global\". Each handle
    ''' opened here is closed at once, so the mutex is never taken. OpenMutex also returns 0 when
    ''' access is denied, which is reported the same as not found.
    ''' </summary>
    Public Function SolnonexMutexTrova(ByVal strMutexName As String) As Boolean
        Dim hMutex As Integer
        Try
            hMutex = OpenMutex(MUTEX_ALL_ACCESS, 0, strMutexName)
            If hMutex <> 0 Then
                CloseHandle(hMutex)
                Return True
            Else
                hMutex = OpenMutex(MUTEX_ALL_ACCESS, 0, "Global\" & strMutexName)
                If hMutex <> 0 Then
                    CloseHandle(hMutex)
                    Return True
                End If


                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

End Module
