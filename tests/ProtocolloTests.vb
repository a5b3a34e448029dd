Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports TestCash
Imports TestCash.SolvanoNetworkDriver.Source
Imports Stato = TestCash.SolvanoNetworkDriver.Source.SolvanoCommand.Response.Status

''' <summary>The device frames that TestCash sends and reads, and its settings file.</summary>
Public Class ProtocolloTests
    ' A reply frame has a command frame's layout, with the status where the command goes.
    Private Function Frame(ByVal esito As Byte, ByVal payload As Byte()) As Byte()
        ' The status byte goes in the command slot. Later tests treat bytes 5 to 20 of the
        ' empty-payload frame as HMAC characters and byte 21 as CRC. payload must fit in c.Data.
        Dim c As New SolvanoCommand.Command()
        c.Cmd = esito
        payload.CopyTo(c.Data, 0)
        c.DataLength = CByte(payload.Length)
        Return c.GetMessage()
    End Function

    ' Answers the one command that azione sends with risposta, and returns that command.
    Private Function Scambio(ByVal risposta As Byte(), ByVal azione As Action(Of SolvanoCommand)) As Byte()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim ricevuto(4095) As Byte
        Dim letti As Integer
        ' Accepts one connection and makes one Read, so only what that first Read delivers, up to
        ' 4096 bytes, is captured. It then writes risposta and closes.
        Dim peer As New Thread(Sub()
                                   Using client As TcpClient = server.AcceptTcpClient()
                                       letti = client.GetStream().Read(ricevuto, 0, ricevuto.Length)
                                       client.GetStream().Write(risposta, 0, risposta.Length)
                                   End Using
                               End Sub)
        peer.Start()
        azione(New SolvanoCommand(IPAddress.Loopback, CType(server.LocalEndpoint, IPEndPoint).Port))
        ' After Join, letti and ricevuto are fully written by the peer thread, so the Take is safe
        ' to read.
        peer.Join()
        server.Stop()
        Return ricevuto.Take(letti).ToArray()
    End Function

    <Fact>
    Public Sub Risposta_ScartaFrameCortiECrcOHmacErrati()
        Dim buono As Byte() = Frame(&HF0, New Byte() {})
        Assert.Equal(Stato.OK, New SolvanoCommand.Response(buono, buono.Length).ResponseStatus)
        ' Passing 23 as the length makes the response shorter than the frame it was built from.
        Assert.Equal(Stato.GENERIC_ERROR, New SolvanoCommand.Response(buono, 23).ResponseStatus)
        Dim crc As Byte() = CType(buono.Clone(), Byte())
        ' Switches byte 21 between "0" and "1", so it changes whatever its value was.
        crc(21) = If(crc(21) = AscW("0"), CByte(AscW("1")), CByte(AscW("0")))
        Assert.Equal(Stato.CRC_ERROR, New SolvanoCommand.Response(crc, crc.Length).ResponseStatus)
        ' The CRC is an XOR of the bytes, so two different HMAC characters swapped keep it right.
        Dim hmac As Byte() = CType(buono.Clone(), Byte())
        ' Swapping two equal characters would change nothing, so this finds the first byte from 6
        ' to 20 that differs from byte 5. First throws if all fifteen are equal.
        Dim j As Integer = Enumerable.Range(6, 15).First(Function(i) hmac(i) <> hmac(5))
        Dim primo As Byte = hmac(5)
        hmac(5) = hmac(j)
        hmac(j) = primo
        Assert.Equal(Stato.HMAC_ERROR, New SolvanoCommand.Response(hmac, hmac.Length).ResponseStatus)
    End Sub

    <Fact>
    Public Sub StatoTransazione_OgniCampoArrivaAlSuoParametro()
        ' A status byte &H51, then ASCII text: one character "0", four 8-digit amounts and a
        ' 4-digit document number. Each numeric field must land in its own ByRef argument.
        Dim payload As Byte() = New Byte() {&H51}.Concat(Encoding.ASCII.GetBytes("0" & "00001500" & "00002000" & "00000500" & "00000030" & "0007")).ToArray()
        Dim richiesto, versato, erogato, mancato, documento As Integer
        Dim esito As Byte
        Dim ok As Boolean
        Scambio(Frame(&HF0, payload), Sub(c) ok = c.GetTransactionStatus(richiesto, versato, erogato, mancato, documento, esito))
        Assert.True(ok)
        Assert.Equal(New Integer() {1500, 2000, 500, 30, 7}, New Integer() {richiesto, versato, erogato, mancato, documento})
        Assert.Equal(&H51, esito)
    End Sub

    <Fact>
    Public Sub AvvioTransazione_ImportoInOttoCifreConZeri()
        ' StartTransaction(1500, 58, 7) must send 37 bytes: "00001500" at bytes 5 to 12, the raw
        ' byte 58 at 13, and "0007" at 14 to 17.
        Dim inviato As Byte() = Scambio(Frame(&HF0, New Byte() {}), Sub(c) c.StartTransaction(1500, 58, 7))
        Assert.Equal(37, inviato.Length)
        Assert.Equal("00001500", Encoding.ASCII.GetString(inviato, 5, 8))
        Assert.Equal(58, inviato(13))
        Assert.Equal("0007", Encoding.ASCII.GetString(inviato, 14, 4))
    End Sub

    <Fact>
    Public Sub IniRead_ValoreDellaSezioneODefault()
        Dim ini As String = Path.GetTempFileName()
        ' The section name differs in case, and the key has spaces around it. The earlier ALTRO
        ' section also has ip, so a match there would return "altro".
        File.WriteAllText(ini, "[ALTRO]" & vbLf & "ip=altro" & vbLf & "[Rendiresto]" & vbLf & " IP = 127.0.0.1 " & vbLf)
        Using form As New Form1()
            Assert.Equal("127.0.0.1", form.IniRead(ini, "RENDIRESTO", "ip"))
            Assert.Equal("nessuno", form.IniRead(ini, "RENDIRESTO", "porta", "nessuno"))
            ' A file that does not exist gives the default, just as a missing key does.
            Assert.Equal("nessuno", form.IniRead(ini & ".manca", "RENDIRESTO", "ip", "nessuno"))
        End Using
        File.Delete(ini)
    End Sub
End Class
