' Stand-in for the cash-handling device that TestCash drives: no device can be had here.
' It listens on 127.0.0.1:50100 and answers each connection's one command frame with one reply
' frame, signed as the device signs them (16-character HMAC, 2-character CRC), and keeps one
' simulated transaction. Setting: the first argument is the cash, in hundredths, that the
' customer puts in during a payment or a refill; by default a payment gets the amount requested
' and a refill nothing (-1 keeps that). The second argument is the device's HMAC key, by default
' the one that TestCash's retail.ini gives as [RENDIRESTO] chiave. Every frame received is logged
' on standard output.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Module CashDevice
    Private Chiave As String = "password_di_24_caratteri"
    Const OK As Byte = &HF0, CRC_ERROR As Byte = &H2, HMAC_ERROR As Byte = &H3, GENERIC_ERROR As Byte = &H4
    Const UNKNOWN As Byte = &HF2, OUT_OF_RANGE As Byte = &HF4
    Const IN_CORSO As Byte = &H41, ANNULLATA As Byte = &H50, COMPLETATA As Byte = &H51

    Private contante As Integer = -1
    Private tipo As String = ""
    Private stato As Byte
    Private richiesto, versato, erogato, nonErogato, documento As Integer

    Sub Main(ByVal args As String())
        If args.Length > 0 Then contante = CInt(args(0))
        If args.Length > 1 Then Chiave = args(1)
        Dim server As New TcpListener(IPAddress.Loopback, 50100)
        server.Start()
        Log("LISTENING 127.0.0.1:50100")
        Do
            Using client As TcpClient = server.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim frame(4095) As Byte
                Dim letti As Integer = 0
                ' A frame is complete when as many bytes as its length byte gives have come in.
                Do
                    Dim n As Integer = stream.Read(frame, letti, frame.Length - letti)
                    If n = 0 Then Exit Do
                    letti += n
                Loop Until letti >= 4 AndAlso letti >= frame(3) - 9
                If letti > 0 Then
                    Dim risposta As Byte() = Rispondi(frame, letti)
                    stream.Write(risposta, 0, risposta.Length)
                End If
            End Using
        Loop
    End Sub

    Private Sub Log(ByVal testo As String)
        Console.WriteLine(testo)
        Console.Out.Flush()
    End Sub

    ' The 64 low bits of HMAC-SHA256 over count bytes from offset, as 16 uppercase hex characters.
    Private Function Firma(ByVal dati As Byte(), ByVal offset As Integer, ByVal count As Integer) As Byte()
        Dim hash As Byte() = New HMACSHA256(Encoding.ASCII.GetBytes(Chiave)).ComputeHash(dati, offset, count)
        Return Encoding.ASCII.GetBytes(BitConverter.ToString(hash, hash.Length - 8).Replace("-", ""))
    End Function

    ' XOR of count bytes from offset, seeded with 85, as 2 uppercase hex characters.
    Private Function Crc(ByVal dati As Byte(), ByVal offset As Integer, ByVal count As Integer) As Byte()
        Dim x As Byte = 85
        For i As Integer = offset To offset + count - 1
            x = x Xor dati(i)
        Next
        Return Encoding.ASCII.GetBytes(x.ToString("X2"))
    End Function

    Private Function Cifre(ByVal dati As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim valore As Integer
        If Integer.TryParse(Encoding.ASCII.GetString(dati, offset, count), valore) Then Return valore
        Return -1
    End Function

    Private Function Rispondi(ByVal frame As Byte(), ByVal letti As Integer) As Byte()
        ' Stx, Address, MessageID, length (data + 33), Cmd, data, HMAC(16), CrcH, CrcL, Etx.
        Dim dati As Integer = frame(3) - 33
        If letti < 24 OrElse frame(0) <> &H2 OrElse dati < 0 OrElse letti < dati + 24 OrElse frame(dati + 23) <> &H3 Then
            Log("RX GENERIC_ERROR " & letti & " bytes")
            Return Risposta(frame, GENERIC_ERROR, New Byte() {})
        End If
        Dim crcRicevuto As String = Encoding.ASCII.GetString(frame, dati + 21, 2)
        If crcRicevuto <> Encoding.ASCII.GetString(Crc(frame, 1, dati + 20)) Then
            Log("RX CRC_ERROR")
            Return Risposta(frame, CRC_ERROR, New Byte() {})
        End If
        If Encoding.ASCII.GetString(frame, dati + 5, 16) <> Encoding.ASCII.GetString(Firma(frame, 1, dati + 4)) Then
            Log("RX HMAC_ERROR")
            Return Risposta(frame, HMAC_ERROR, New Byte() {})
        End If
        Select Case frame(4)
            Case &H22, &H26
                Dim importo As Integer = If(dati >= 9, Cifre(frame, 5, 8), -1)
                Dim nome As String = If(frame(4) = &H22, "START_TRANSACTION", "START_WITHDRAWAL")
                Dim doc As Integer = If(frame(4) = &H22 AndAlso dati >= 13, Cifre(frame, 14, 4), 0)
                Log("RX " & nome & " amount=" & Encoding.ASCII.GetString(frame, 5, 8) & " currency=" & frame(13) & " doc=" & doc)
                If importo <= 0 Then Return Risposta(frame, OUT_OF_RANGE, New Byte() {})
                Inizia(If(frame(4) = &H22, "PAGAMENTO", "PRELIEVO"), importo)
                documento = doc
            Case &H23
                Log("RX CANCEL_TRANSACTION")
                If stato = IN_CORSO Then stato = ANNULLATA
            Case &H24
                Log("RX START_REFIL")
                Inizia("RICARICA", 0)
            Case &H25
                Log("RX STOP_REFIL")
                If tipo = "RICARICA" AndAlso stato = IN_CORSO Then stato = COMPLETATA
            Case &H2C
                Avanza()
                Log("RX TRANSACTION_STATUS -> status=" & Hex(stato) & " requested=" & richiesto & " paid=" & versato &
                    " dispensed=" & erogato & " notdispensed=" & nonErogato & " doc=" & documento)
                Dim payload As String = "0" & richiesto.ToString("D8") & versato.ToString("D8") & erogato.ToString("D8") &
                    nonErogato.ToString("D8") & documento.ToString("D4")
                Dim contenuto As Byte() = New Byte(payload.Length) {}
                contenuto(0) = stato
                Encoding.ASCII.GetBytes(payload, 0, payload.Length, contenuto, 1)
                Return Risposta(frame, OK, contenuto)
            Case Else
                Log("RX UNKNOWN " & Hex(frame(4)))
                Return Risposta(frame, UNKNOWN, New Byte() {})
        End Select
        Return Risposta(frame, OK, New Byte() {})
    End Function

    Private Sub Inizia(ByVal nuovoTipo As String, ByVal importo As Integer)
        tipo = nuovoTipo
        richiesto = importo
        versato = 0
        erogato = 0
        nonErogato = 0
        documento = 0
        stato = IN_CORSO
    End Sub

    ' Each status poll moves the transaction under way one step on: a third of the cash comes in,
    ' or a third of a withdrawal goes out. A payment whose cash covers the amount dispenses the
    ' change and is done.
    Private Sub Avanza()
        If stato <> IN_CORSO Then Return
        Select Case tipo
            Case "PAGAMENTO", "RICARICA"
                Dim totale As Integer = If(contante >= 0, contante, richiesto)
                versato = Math.Min(totale, versato + Math.Max(1, (totale + 2) \ 3))
                If tipo = "PAGAMENTO" AndAlso versato >= richiesto Then
                    erogato = versato - richiesto
                    stato = COMPLETATA
                ElseIf tipo = "RICARICA" AndAlso versato >= totale Then
                    stato = COMPLETATA
                End If
            Case "PRELIEVO"
                erogato = Math.Min(richiesto, erogato + Math.Max(1, (richiesto + 2) \ 3))
                If erogato >= richiesto Then stato = COMPLETATA
        End Select
    End Sub

    ' The reply frame: Stx, Address, MessageID, length (payload + 33), status, payload, HMAC over
    ' Address to the payload's end, CRC over Address to the HMAC's end, Etx.
    Private Function Risposta(ByVal richiesta As Byte(), ByVal esito As Byte, ByVal contenuto As Byte()) As Byte()
        Dim n As Integer = contenuto.Length
        Dim frame(n + 23) As Byte
        frame(0) = &H2
        frame(1) = richiesta(1)
        frame(2) = richiesta(2)
        frame(3) = CByte(n + 33)
        frame(4) = esito
        Array.Copy(contenuto, 0, frame, 5, n)
        Array.Copy(Firma(frame, 1, n + 4), 0, frame, n + 5, 16)
        Array.Copy(Crc(frame, 1, n + 20), 0, frame, n + 21, 2)
        frame(n + 23) = &H3
        Return frame
    End Function
End Module
