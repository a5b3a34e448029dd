Imports System.Net
Imports TestCash.SolvanoNetworkDriver.Source

''' <summary>TestCash's jobs, from its window and its command line, against the device stand-in.</summary>
Public Class TestCashTests
    Private Function TestCash(Optional ByVal riga As String = "", Optional ByVal cartella As String = "") As Processo
        ' The default is the program's own build output, which holds the retail.ini it ships with.
        If cartella = "" Then cartella = Uscita("002_TestCash/src")
        ' The quotes keep a command line such as "VERSAMENTO|1500" as one argument.
        Return New Processo(Path.Combine(cartella, "TestCash.exe"), If(riga = "", "", """" & riga & """"), cartella)
    End Function

    ' Waits for the window, optionally ticks Debug, and types the amount into Importo.
    Private Sub Prepara(ByVal debug As Boolean, ByVal importo As String)
        Finestra("SolvaNo")
        If debug Then Clicca("Debug")
        If importo <> "" Then
            ' Clicks 20,45 from the Importo window's corner to give it focus, so the keystrokes
            ' typed next land in it.
            Clicca("Importo", 20, 45)
            Xdotool("type " & importo)
        End If
    End Sub

    ' The program has stopped reading the device's status: no read in three of its 500 ms ticks.
    Private Sub LetturaFerma(ByVal dispositivo As Processo)
        ' Counts log lines containing TRANSACTION_STATUS, waits 1500 ms and requires the count
        ' unchanged.
        Dim letture As Integer = dispositivo.Conta("TRANSACTION_STATUS")
        Thread.Sleep(1500)
        Assert.Equal(letture, dispositivo.Conta("TRANSACTION_STATUS"))
    End Sub

    <Fact>
    Public Sub RichiediImporto_ConDebug_SegueIlPagamentoFinoA51ELaFinestraResta()
        ' A Using with two resources disposes them in reverse order: the program first, then the
        ' device process.
        Using dispositivo As Processo = StandIn("CashDevice", ""), programma As Processo = TestCash()
            Prepara(True, "1500")
            Clicca("Richiedi importo")
            Assert.True(dispositivo.Attendi("status=51 requested=1500 paid=1500 dispensed=0 notdispensed=0 doc=1"))
            LetturaFerma(dispositivo)
            ' After status 51 the program must still be running: the window stays and no exit
            ' happens.
            Assert.False(programma.P.HasExited)
            Assert.Contains("RX START_TRANSACTION amount=00001500 currency=58 doc=1", dispositivo.Log())
        End Using
    End Sub

    <Fact>
    Public Sub Preleva_EsegueIlPrelievoEFinisceDaSolo()
        Using dispositivo As Processo = StandIn("CashDevice", ""), programma As Processo = TestCash()
            Prepara(False, "700")
            Clicca("Preleva")
            ' Preleva must end the program by itself within Finito's 30 s.
            Assert.True(programma.Finito())
            Assert.Contains("RX START_WITHDRAWAL amount=00000700 currency=58 doc=0", dispositivo.Log())
            Assert.Equal(1, dispositivo.Conta("status=51 requested=700 paid=0 dispensed=700"))
        End Using
    End Sub

    <Fact>
    Public Sub Versa_SegueIlVersamentoEFinisceDaSolo()
        ' With "2000" passed to CashDevice, the deposit must finish with requested=0 and
        ' paid=2000.
        Using dispositivo As Processo = StandIn("CashDevice", "2000"), programma As Processo = TestCash()
            Prepara(False, "")
            Clicca("Versa")
            Assert.True(programma.Finito())
            Assert.Equal(1, dispositivo.Conta("RX START_REFIL"))
            Assert.Equal(1, dispositivo.Conta("status=51 requested=0 paid=2000"))
        End Using
    End Sub

    <Fact>
    Public Sub Annulla_AnnullaIlPagamentoELeggeLoStatoUnaVolta()
        ' The customer puts in only 500 of 1500, so the payment stays under way.
        Using dispositivo As Processo = StandIn("CashDevice", "500"), programma As Processo = TestCash()
            Prepara(True, "1500")
            Clicca("Richiedi importo")
            ' Waits for status 41 with 500 paid before cancelling, so Annulla acts on a payment
            ' still under way.
            Assert.True(dispositivo.Attendi("status=41 requested=1500 paid=500"))
            Clicca("Annulla")
            ' Status 50 with the same amounts is the line that must follow the cancel.
            Assert.True(dispositivo.Attendi("status=50 requested=1500 paid=500"))
            LetturaFerma(dispositivo)
            Assert.Equal(2, dispositivo.Conta("RX CANCEL_TRANSACTION"))
        End Using
    End Sub

    <Theory>
    <InlineData("VERSAMENTO|1500", "RX START_TRANSACTION amount=00001500", "status=51 requested=1500 paid=1500")>
    <InlineData("PRELIEVO|700", "RX START_WITHDRAWAL amount=00000700", "status=51 requested=700 paid=0 dispensed=700")>
    Public Sub RigaDiComando_AvviaLOperazioneEFinisceDaSolo(ByVal riga As String, ByVal comando As String, ByVal fine As String)
        ' No clicks: the command line alone must start the operation and end the program. Each
        ' expected line must appear exactly once.
        Using dispositivo As Processo = StandIn("CashDevice", ""), programma As Processo = TestCash(riga)
            Assert.True(programma.Finito())
            Assert.Equal(1, dispositivo.Conta(comando))
            Assert.Equal(1, dispositivo.Conta(fine))
        End Using
    End Sub

    <Fact>
    Public Sub ChiaveDiRetailIni_FirmaIComandi()
        ' A copy of the program whose retail.ini gives the key of a device set to another one.
        Dim cartella As String = Copia("002_TestCash/src", "retail.ini", "[RENDIRESTO]" & vbLf & "ip=127.0.0.1" & vbLf & "chiave=un_altra_chiave" & vbLf)
        ' CashDevice gets the key from its arguments. The program's only source for it is the
        ' written retail.ini, so status 51 shows the commands carried that key.
        Using dispositivo As Processo = StandIn("CashDevice", "-1 un_altra_chiave"), programma As Processo = TestCash("VERSAMENTO|1500", cartella)
            Assert.True(programma.Finito())
            Assert.Equal(1, dispositivo.Conta("status=51 requested=1500 paid=1500"))
        End Using
    End Sub

    <Fact>
    Public Sub Avvio_AnnullaLaTransazioneInSospeso()
        Using dispositivo As Processo = StandIn("CashDevice", "500")
            ' Chiave is shared by every SolvanoCommand in this process. It is set to the shipped
            ' retail.ini's key so this test's own commands match what the program sends.
            SolvanoCommand.Chiave = New Global.TestCash.Form1().IniRead(Path.Combine(Uscita("002_TestCash/src"), "retail.ini"), "RENDIRESTO", "chiave")
            Dim comando As New SolvanoCommand(IPAddress.Loopback, 50100)
            ' Leaves a transaction open before TestCash starts. CashDevice, started with "500",
            ' pays only 500 of the 1500.
            Assert.True(comando.StartTransaction(1500, 58, 1))
            Using programma As Processo = TestCash()
                ' Once the window is shown, the open transaction must already read &H50. The
                ' Annulla test sees status 50 after a cancel.
                Finestra("SolvaNo")
                Dim richiesto, versato, erogato, mancato, documento As Integer
                Dim stato As Byte
                Assert.True(comando.GetTransactionStatus(richiesto, versato, erogato, mancato, documento, stato))
                Assert.Equal(&H50, stato)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportoVuoto_RifiutatoDalDispositivo_FermaLaLettura()
        Using dispositivo As Processo = StandIn("CashDevice", ""), programma As Processo = TestCash()
            Prepara(False, "")
            Clicca("Richiedi importo")
            ' An empty Importo is sent as amount 00000000. The device must then see exactly one
            ' status read, with none in the next 1500 ms, and the program must still be running.
            Assert.True(dispositivo.Attendi("RX START_TRANSACTION amount=00000000"))
            Thread.Sleep(1500)
            Assert.Equal(1, dispositivo.Conta("TRANSACTION_STATUS"))
            Assert.False(programma.P.HasExited)
        End Using
    End Sub
End Class
