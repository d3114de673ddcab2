Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection

' The fmPath dialog as a caller uses it, and the printing of BsServer's window text.
Public Class FormTests
    Private ReadOnly strFolder As String = Path.GetTempPath().TrimEnd("/"c)

    Public Sub New()
        Stdreg.PrcConn = ConnString
        Stdreg.GetSettingRegPerUser = 9
        SetRow(CheckBusProfilo(Command()), "BusServ", "AlertDir", "/sytavan-missing/")
    End Sub

    <Fact>
    Public Sub SalvaRefusesAnEmptyNameOrAMissingFolder()
        Using f As New fmPath
            f.Show()
            Assert.StartsWith("/sytavan-missing/AL [", f.edPath.Text)
            For Each strName As String In {" ", "/sytavan-missing/nota"}
                f.edPath.Text = strName
                Dim tBox = Answer("Messaggio di BusServ")
                f.cmdGo.PerformClick()
                Assert.True(tBox.Result)
                Assert.Null(f.gstrPath)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SalvaAddsTxtToANameInAFolderThatExists()
        Using f As New fmPath
            f.Show()
            f.edPath.Text = strFolder & "/nota"
            Dim tBox = Answer("Messaggio di BusServ", nSeconds:=3)
            f.cmdGo.PerformClick()
            Assert.False(tBox.Result)
            Assert.False(f.gbAnnullato)
            Assert.Equal(strFolder & "/nota.txt", f.gstrPath)
        End Using
    End Sub

    <Fact>
    Public Sub AnnullaSetsGbAnnullato()
        Using f As New fmPath
            f.Show()
            f.cmdChiudi.PerformClick()
            Assert.True(f.gbAnnullato)
        End Using
    End Sub

    <Fact>
    Public Sub PrintPageGoesOnToASecondPageAndDrawsEveryLineOnce()
        Using oForm As New BsServer, pd As New PrintDocument
            oForm.edRemoto.Text = String.Join(vbCrLf, Enumerable.Range(1, 100).Select(Function(i) "riga " & i))
            Dim fiRiga As FieldInfo = GetType(BsServer).GetField("nRigaPrint", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim arrPrinted As New List(Of Integer)
            pd.PrintController = New PreviewPrintController
            AddHandler pd.PrintPage, CType([Delegate].CreateDelegate(GetType(PrintPageEventHandler), oForm, "printPage"), PrintPageEventHandler)
            AddHandler pd.PrintPage, Sub(s, e) arrPrinted.Add(CInt(fiRiga.GetValue(oForm)))
            fiRiga.SetValue(oForm, 0)
            pd.Print()
            Assert.Equal(2, arrPrinted.Count)
            Assert.InRange(arrPrinted(0), 30, 99)
            Assert.Equal(100, arrPrinted(1))
        End Using
    End Sub
End Class
