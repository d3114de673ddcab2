' GetSettingReg called in this process, as the program calls it. The profile is the one that
' CheckBusProfilo takes from this process's command line.
Public Class StdregTests
    Implements IDisposable

    Private ReadOnly strProfile As String = CheckBusProfilo(Command())
    Private ReadOnly strUser As String = Environment.UserName

    Public Sub New()
        Stdreg.PrcConn = ConnString
        Stdreg.GetSettingRegPerUser = 9
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetRow("*", "*", "SystemInst", Nothing)
    End Sub

    <Fact>
    Public Sub CheckBusProfiloTakesTheFirstWordOrBusiness()
        Assert.Equal("Business", CheckBusProfilo(""))
        Assert.Equal("Business", CheckBusProfilo(" . x"))
        Assert.Equal("Prova", CheckBusProfilo(" Prova altro "))
    End Sub

    <Fact>
    Public Sub EncodedConnectionStringComesBackWhole()
        Dim strConn As String = ConnString
        Assert.True(Codifica(strConn))
        Assert.NotEqual(ConnString, strConn)
        Assert.True(Decodifica(strConn))
        Assert.Equal(ConnString, strConn)
    End Sub

    <Fact>
    Public Sub SystemInst1ReadsTheMachineRowElseTheDefault()
        SetRow("*", "*", "SystemInst", "1")
        SetRow("Business", "Prova", "Valore", "uno")
        SetRow("Business", "Prova", "Valore", "dell'utente", strUser)
        Assert.Equal("uno", GetSettingReg("Business", "Business\Prova", "Valore", "def"))
        Assert.Equal("def", GetSettingReg("Business", "Business\Prova", "Assente", "def"))
    End Sub

    <Fact>
    Public Sub SystemInst0ReadsTheRegistryAndGivesTheConnectionBack()
        SetRow("*", "*", "SystemInst", "0")
        Stdreg.PrcConn = ConnString & ";Max Pool Size=1;Connect Timeout=2"
        Dim tBox = Answer("Messaggio da BusSqlMan", nSeconds:=8)
        Assert.Equal("def", GetSettingReg("Business", "Business\Prova", "Valore", "def"))
        Assert.Equal("def", GetSettingReg("Business", "Business\Prova", "Valore", "def"))
        Assert.False(tBox.Result)
    End Sub

    <Fact>
    Public Sub SystemInst2ReadsTheUserRowOnly()
        SetRow("*", "*", "SystemInst", "2")
        SetRow("Business", "Prova", "Valore", "dell'utente", strUser)
        SetRow("Business", "Prova", "Macchina", "uno")
        Assert.Equal("dell'utente", GetSettingReg("Business", "Business\Prova", "Valore", "def"))
        Assert.Equal("def", GetSettingReg("Business", "Business\Prova", "Macchina", "def"))
    End Sub

    <Fact>
    Public Sub AlertServerOfTheBaseProfileIsCopiedToTheProfile()
        Assert.NotEqual("Business", strProfile)
        SetRow(strProfile, "BusServ", "AlertServer", Nothing)
        SetRow("Business", "BusServ", "AlertServer", "server-base")
        Assert.Equal("server-base", GetSettingReg("Business", "Business\BusServ", "AlertServer", " "))
        Assert.Equal("server-base", SqlValue("SELECT re_valprop FROM regedit WHERE re_pc = @p0 AND re_profil = @p1 AND re_nomprop = 'AlertServer'", Environment.MachineName, strProfile))
    End Sub

    <Fact>
    Public Sub AlertServerFoundNowhereIsAskedAndStored()
        SetRow(strProfile, "BusServ", "AlertServer", Nothing)
        SetRow("Business", "BusServ", "AlertServer", Nothing)
        Dim tBox = Answer("Business NET \(BUSSERV.EXE\)", "server-typed")
        Assert.Equal("server-typed", GetSettingReg("Business", "Business\BusServ", "AlertServer", " "))
        Assert.True(tBox.Result)
        Assert.Equal("server-typed", SqlValue("SELECT re_valprop FROM regedit WHERE re_pc = @p0 AND re_profil = @p1 AND re_nomprop = 'AlertServer'", Environment.MachineName, strProfile))
    End Sub

    <Fact>
    Public Sub UnreachableServerShowsAnErrorBox()
        Stdreg.PrcConn = "Server=localhost,1;Database=ARCPROC;User ID=sa;Password=x"
        Dim tBox = Answer("Messaggio da BusSqlMan")
        Assert.Equal("*-*", GetSettingReg("Business", "Business\Debug", "DisableMutex", "0"))
        Assert.True(tBox.Result)
    End Sub

    <Fact>
    Public Sub MissingCfgShowsAnErrorBoxThenReadsTheRegistry()
        Stdreg.PrcConn = ""
        Dim tBox = Answer("Messaggio da BusSqlMan")
        Assert.Equal("0", GetSettingReg("Business", "Business\Debug", "DisableMutex", "0"))
        Assert.True(tBox.Result)
        Assert.Equal("", Stdreg.PrcConn)
    End Sub
End Class
