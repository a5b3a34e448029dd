' Drives a cash device over TCP by sending framed, signed commands and parsing its signed replies.
' Each public method takes the semaphore, fills a Command with a code and an optional payload, and
' hands it to SendMessage. SendMessage opens a new connection, writes the frame from GetMessage,
' reads the reply and builds a Response from it. Command computes its HMAC first and then a CRC
' that also covers the HMAC, and Response checks both in the same order with the shared Chiave as
' key. Only a reply whose status byte parses as OK counts as success, and the connection is closed
' after every exchange.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Namespace SolvanoNetworkDriver.Source
    Friend Class SolvanoCommand
        ''' <summary>
        ''' The HMAC key shared with the device, from [RENDIRESTO] chiave in retail.ini; Form1.leggini
        ''' sets it before any command is sent. Command and Response both sign with it.
        ''' </summary>
        Friend Shared Chiave As String = ""

        ''' <summary>
        ''' Outgoing frame, in order: Stx, Address, MessageID, a length byte, Cmd, DataLength
        ''' payload bytes, 16 HMAC bytes, the CRC as two ASCII hex digits, and Etx. That is
        ''' DataLength + 24 bytes in all, so a command with no payload is 24 bytes long.
        ''' </summary>
        Friend Class Command
            Public Stx As Byte = &H2
            Public Address As Byte = &H32
            Public MessageID As Byte = &H0
            ''' <summary>
            ''' Counts the bytes of Data in use. Callers raise it as they fill Data, and every
            ''' length and range in GetMessage, CalculateHMac and CalculateCrc is derived from it.
            ''' </summary>
            Public DataLength As Byte = &H0
            Public Cmd As Byte
            ''' <summary>
            ''' Fixed 200-byte buffer; DataLength must stay within it, since the loops read Data(0)
            ''' to Data(DataLength - 1).
            ''' </summary>
            Public Data As Byte() = New Byte(199) {}
            ''' <summary>
            ''' Replaced by CalculateHMac on every GetMessage call, so its initial contents are
            ''' never sent.
            ''' </summary>
            Public HMac As Byte() = New Byte(15) {}
            Public CrcH As Byte
            Public CrcL As Byte
            Public Etx As Byte = &H3

            ''' <summary>
            ''' CalculateHMac must run before CalculateCrc, because the CRC buffer includes the HMac
            ''' bytes just computed.
            ''' </summary>
            Public Function GetMessage() As Byte()
                CalculateHMac()
                CalculateCrc()
                Dim index As Integer = 0
                ' The upper bound DataLength + 23 gives DataLength + 24 elements, which counts
                ' HMac as exactly 16 bytes; a hash of any other length would not fit this buffer.
                Dim Datas(DataLength + 23) As Byte
                ' Interlocked.Increment(index) - 1 yields the index before the increment, a
                ' post-increment on a local variable, so each line writes the next slot.
                Datas(Threading.Interlocked.Increment(index) - 1) = Stx
                Datas(Threading.Interlocked.Increment(index) - 1) = Address
                Datas(Threading.Interlocked.Increment(index) - 1) = MessageID
                ' The length byte is DataLength + 33. For example, 13 payload bytes give 46, and
                ' Response subtracts 33 again to size the payload.
                Datas(Threading.Interlocked.Increment(index) - 1) = DataLength + 1 + 32
                Datas(Threading.Interlocked.Increment(index) - 1) = Cmd
                For i As Integer = 0 To DataLength - 1
                    Datas(Threading.Interlocked.Increment(index) - 1) = Data(i)
                Next
                For Each [Byte] As Byte In HMac
                    Datas(Threading.Interlocked.Increment(index) - 1) = [Byte]
                Next
                Datas(Threading.Interlocked.Increment(index) - 1) = CrcH
                Datas(Threading.Interlocked.Increment(index) - 1) = CrcL
                Datas(Threading.Interlocked.Increment(index) - 1) = Etx
                Return Datas
            End Function
            ''' <summary>
            ''' The HMAC covers Address through the last data byte and leaves out Stx. The key is
            ''' SolvanoCommand.Chiave, which Response.ISHMacValid also uses.
            ''' </summary>
            Private Sub CalculateHMac()
                Dim index As Integer = 0
                ' DataLength + 4 bytes: the four header bytes from Address to Cmd, then the
                ' payload. Stx is not part of this buffer.
                Dim Datas(DataLength + 3) As Byte
                Datas(Threading.Interlocked.Increment(index) - 1) = Address
                Datas(Threading.Interlocked.Increment(index) - 1) = MessageID
                Datas(Threading.Interlocked.Increment(index) - 1) = DataLength + 1 + 32
                Datas(Threading.Interlocked.Increment(index) - 1) = Cmd
                For i As Integer = 0 To DataLength - 1
                    Datas(Threading.Interlocked.Increment(index) - 1) = Data(i)
                Next
                ' The key is the ASCII bytes of Chiave, and the result becomes the HMac copied
                ' into both the frame and the CRC buffer.
                HMac = Utilities.CalculateHMac(System.Text.Encoding.ASCII.GetBytes(Chiave), Datas, 0, Datas.Length)
            End Sub
            Private Sub CalculateCrc()
                Dim index As Integer = 0
                ' DataLength + 20 bytes: the same four header bytes and payload as the HMAC
                ' buffer, followed by the 16 HMAC bytes.
                Dim Datas(DataLength + 19) As Byte
                Datas(Threading.Interlocked.Increment(index) - 1) = Address
                Datas(Threading.Interlocked.Increment(index) - 1) = MessageID
                Datas(Threading.Interlocked.Increment(index) - 1) = DataLength + 1 + 32
                Datas(Threading.Interlocked.Increment(index) - 1) = Cmd
                For i As Integer = 0 To DataLength - 1
                    Datas(Threading.Interlocked.Increment(index) - 1) = Data(i)
                Next
                For Each [Byte] As Byte In HMac
                    Datas(Threading.Interlocked.Increment(index) - 1) = [Byte]
                Next
                Dim CrcCalculated As Byte = Utilities.CalcCrc(Datas.Length, 0, Datas, 85)
                ' The CRC byte is sent as two uppercase hex characters. For example, 0x3A gives
                ' CrcH = "3" (0x33) and CrcL = "A" (0x41).
                Me.CrcL = CByte(AscW("0123456789ABCDEF"(CrcCalculated And &HF)))
                Me.CrcH = CByte(AscW("0123456789ABCDEF"(CrcCalculated >> 4 And &HF)))
            End Sub
        End Class
        ''' <summary>
        ''' Parses a received frame with the same layout as Command. The byte in Cmd's position is
        ''' read as ResponseStatus, which the constructor overwrites with GENERIC_ERROR, HMAC_ERROR
        ''' or CRC_ERROR when parsing or a check fails.
        ''' </summary>
        Friend Class Response
            ''' <summary>
            ''' A received status byte outside these values still converts to Status; SendMessage
            ''' treats only OK as success.
            ''' </summary>
            Public Enum Status
                CRC_ERROR = &H2
                HMAC_ERROR = &H3
                GENERIC_ERROR = &H4
                OK = &HF0
                UNKNOWK = &HF2
                NO_PARAMETERS = &HF3
                OUT_OF_RANGE = &HF4
                CANNOT_BE_PROCESSED = &HF5
                CHSUM_ERROR = &HF7
            End Enum

            Private _Stx As Byte
            Private _Address As Byte
            Private _MessageID As Byte
            Private _DataLength As Byte
            Private _ResponseStatus As Status
            Private _ResponseData As Byte()
            Private _HMac As Byte()
            Private _CrcH As Byte
            Private _CrcL As Byte
            Private _Etx As Byte

            Public Property Stx As Byte
                Get
                    Return _Stx
                End Get
                Private Set(value As Byte)
                    _Stx = value
                End Set
            End Property
            Public Property Address As Byte
                Get
                    Return _Address
                End Get
                Private Set(value As Byte)
                    _Address = value
                End Set
            End Property
            Public Property MessageID As Byte
                Get
                    Return _MessageID
                End Get
                Private Set(value As Byte)
                    _MessageID = value
                End Set
            End Property
            Public Property DataLength As Byte
                Get
                    Return _DataLength
                End Get
                Private Set(value As Byte)
                    _DataLength = value
                End Set
            End Property
            Public Property ResponseStatus As Status
                Get
                    Return _ResponseStatus
                End Get
                Private Set(value As Status)
                    _ResponseStatus = value
                End Set
            End Property
            Public Property ResponseData As Byte()
                Get
                    Return _ResponseData
                End Get
                Private Set(value As Byte())
                    _ResponseData = value
                End Set
            End Property
            Public Property HMac As Byte()
                Get
                    Return _HMac
                End Get
                Private Set(value As Byte())
                    _HMac = value
                End Set
            End Property
            Public Property CrcH As Byte
                Get
                    Return _CrcH
                End Get
                Private Set(value As Byte)
                    _CrcH = value
                End Set
            End Property
            Public Property CrcL As Byte
                Get
                    Return _CrcL
                End Get
                Private Set(value As Byte)
                    _CrcL = value
                End Set
            End Property
            Public Property Etx As Byte
                Get
                    Return _Etx
                End Get
                Private Set(value As Byte)
                    _Etx = value
                End Set
            End Property

            ''' <summary>
            ''' Holds exactly RxDataLength bytes. ISHMacValid and IsCrcValid count their ranges back
            ''' from its end, so those ranges line up with the frame only when the received count
            ''' equals the frame length.
            ''' </summary>
            Private receivedData As Byte()
            Public Sub New(ByVal RxData As Byte(), ByVal RxDataLength As Integer)
                Me.receivedData = New Byte(RxDataLength - 1) {}
                Array.Copy(RxData, Me.receivedData, RxDataLength)
                ' 24 bytes is the size of a frame with an empty payload, so anything shorter
                ' cannot be parsed.
                If RxDataLength < 24 Then
                    ResponseStatus = Status.GENERIC_ERROR
                    Return
                End If
                Try
                    Dim index As Integer = 0
                    Stx = receivedData(Threading.Interlocked.Increment(index) - 1)
                    Address = receivedData(Threading.Interlocked.Increment(index) - 1)
                    MessageID = receivedData(Threading.Interlocked.Increment(index) - 1)
                    DataLength = receivedData(Threading.Interlocked.Increment(index) - 1)
                    ' A length byte below 33 would mean a negative payload. DataLength - 9 is the
                    ' full frame size, so a reply with fewer bytes is rejected before indexing.
                    If DataLength < 33 OrElse CInt(DataLength) - 9 > RxDataLength Then
                        ResponseStatus = Status.GENERIC_ERROR
                        Return
                    End If
                    ResponseStatus = CType(receivedData(Threading.Interlocked.Increment(index) - 1), Status)
                    ' DataLength - 33 payload bytes; a length byte of exactly 33 gives an empty
                    ' array.
                    ResponseData = New Byte(DataLength - 1 - 33) {}
                    For i As Integer = 0 To DataLength - 1 - 33
                        ResponseData(i) = receivedData(Threading.Interlocked.Increment(index) - 1)
                    Next
                    HMac = New Byte(15) {}
                    For i As Integer = 0 To HMac.Length - 1
                        HMac(i) = receivedData(Threading.Interlocked.Increment(index) - 1)
                    Next
                    CrcH = receivedData(Threading.Interlocked.Increment(index) - 1)
                    CrcL = receivedData(Threading.Interlocked.Increment(index) - 1)
                    Etx = receivedData(Threading.Interlocked.Increment(index) - 1)
                    ' The CRC check runs second, so when both checks fail the status ends as
                    ' CRC_ERROR. Stx and Etx are kept as received, and only these two checks
                    ' decide the status.
                    If Not ISHMacValid() Then
                        ResponseStatus = Status.HMAC_ERROR
                    End If
                    If Not IsCrcValid() Then
                        ResponseStatus = Status.CRC_ERROR
                    End If
                Catch ex As Exception
                    ' Any exception while reading the fields lands here. The status becomes
                    ' GENERIC_ERROR, and the message is shown after Form1 is brought to the front.
                    ResponseStatus = Status.GENERIC_ERROR
                    Form1.TopMost = True
                    Form1.BringToFront()
                    Form1.WindowState = FormWindowState.Normal
                    MsgBox(ex.Message)
                End Try
            End Sub
            Private Function ISHMacValid() As Boolean
                Try
                    ' Starts at offset 1 to skip Stx and drops the last 20 bytes (16 HMAC, CrcH,
                    ' CrcL, Etx). For a 37-byte frame that covers bytes 1 to 17: the four header
                    ' bytes and 13 payload bytes, matching Command's HMAC buffer.
                    Dim calculatedHMAC As Byte() = Utilities.CalculateHMac(System.Text.Encoding.ASCII.GetBytes(Chiave), receivedData, 1, receivedData.Length - 20)
                    ' The length mismatch and every byte difference are ORed into diff with no
                    ' early exit; the result is True only when both the lengths and all bytes
                    ' agree.
                    Dim diff As Integer = calculatedHMAC.Length Xor HMac.Length
                    For i As Integer = 0 To Math.Min(calculatedHMAC.Length, HMac.Length) - 1
                        diff = diff Or (CInt(calculatedHMAC(i)) Xor CInt(HMac(i)))
                    Next
                    Return diff = 0
                Catch
                    Return False
                End Try
            End Function
            Private Function IsCrcValid() As Boolean
                ' Starts at offset 1 and takes Length - 4 bytes, covering Address through the HMAC
                ' and stopping before CrcH, CrcL and Etx, the same span Command's CRC buffer
                ' holds.
                Dim CrcCalculated As Byte = Utilities.CalcCrc(receivedData.Length - 4, 1, receivedData, 85)
                ' These locals shadow the CrcL and CrcH properties, so the comparison below uses
                ' Me. to reach the received values.
                Dim CrcL As Byte = CByte(AscW("0123456789ABCDEF"(CrcCalculated And &HF)))
                Dim CrcH As Byte = CByte(AscW("0123456789ABCDEF"(CrcCalculated >> 4 And &HF)))
                If Me.CrcH <> CrcH OrElse Me.CrcL <> CrcL Then
                    Return False
                End If
                Return True
            End Function
        End Class

        ''' <summary>
        ''' Command codes placed in Command.Cmd, running consecutively from 0x21 to 0x38.
        ''' </summary>
        Private Const CMD_SYNC As Byte = &H21
        Private Const CMD_START_TRANSACTION As Byte = &H22
        Private Const CMD_CANCEL_TRANSACTION As Byte = &H23
        Private Const CMD_START_REFIL As Byte = &H24
        Private Const CMD_STOP_REFIL As Byte = &H25
        Private Const CMD_START_WITHDRAWAL As Byte = &H26
        Private Const CMD_COIN_PARTIAL_WITHDRAWAL As Byte = &H27
        Private Const CMD_COIN_TOTAL_WITHDRAWAL As Byte = &H28
        Private Const CMD_NOTE_PARTIAL_TRANSFER As Byte = &H29
        Private Const CMD_NOTE_TOTAL_TRANSFER As Byte = &H2A
        Private Const CMD_NOTE_TOTAL_WITHDRAWAL As Byte = &H2B
        Private Const CMD_TRANSACTION_STATUS As Byte = &H2C
        Private Const TCP_CMD_GET_COINS_LEVEL As Byte = &H2D
        Private Const TCP_CMD_GET_NOTES_LEVEL As Byte = &H2E
        Private Const TCP_CMD_GET_STAKER_LEVEL As Byte = &H2F
        Private Const TCP_CMD_SET_COINS_FLOAT_LEVEL As Byte = &H30
        Private Const TCP_CMD_GET_COINS_FLOAT_LEVEL As Byte = &H31
        Private Const TCP_CMD_SET_NOTES_FLOAT_LEVEL As Byte = &H32
        Private Const TCP_CMD_GET_NOTES_FLOAT_LEVEL As Byte = &H33
        Private Const TCP_CMD_SET_NOTES_MAX_LEVEL As Byte = &H34
        Private Const TCP_CMD_GET_NOTES_MAX_LEVEL As Byte = &H35
        Private Const TCP_CMD_COIN_PAY_BY_DENOMINATION As Byte = &H36
        Private Const TCP_CMD_NOTE_PAY_BY_DENOMINATION As Byte = &H37
        Private Const TCP_CMD_SET_TCP_KEY As Byte = &H38


        ''' <summary>
        ''' Created with one slot. Each public command waits on it before building its frame and
        ''' releases it on both result branches, so commands on one instance run one at a time.
        ''' </summary>
        Private semCmd As Semaphore
        Private Client As TcpClient
        Private ReadOnly Endpoint As IPEndPoint

        ''' <summary>
        ''' Set to 0x20 by ConnectToClient before every send, so each command goes out with
        ''' MessageID 0x20.
        ''' </summary>
        Private messageID As Byte

        ''' <summary>
        ''' Runs one full exchange on a fresh connection. Response is set whenever a reply is
        ''' parsed, including non-OK replies, but it stays Nothing if connecting or the socket I/O
        ''' fails.
        ''' </summary>
        Private Function SendMessage(ByVal Cmd As Command, ByRef Response As Response) As Boolean
            If Me.ConnectToClient() Then

                Cmd.MessageID = messageID
                Try
                    Dim Stream As NetworkStream = Client.GetStream()
                    Dim txData As Byte() = Cmd.GetMessage()
                    Stream.Write(txData, 0, txData.Length)

                    Dim bytes As Byte() = New Byte(4095) {}
                    Dim IntLen As Integer = 0
                    ' Reads until the frame is whole, as many bytes as its length byte gives
                    ' (DataLength - 9), however the reply is split. If the device closes before
                    ' that, Read returns 0 and the short reply becomes GENERIC_ERROR.
                    IntLen = Stream.Read(bytes, 0, bytes.Length)
                    ' The IntLen < 4 test waits for bytes(3), the length byte, to arrive before
                    ' using it. For example, a length byte of 46 keeps reading until 37 bytes are
                    ' in the buffer.
                    Do While IntLen > 0 AndAlso (IntLen < 4 OrElse IntLen < bytes(3) - 9)
                        Dim ReadLen As Integer = Stream.Read(bytes, IntLen, bytes.Length - IntLen)
                        If ReadLen = 0 Then Exit Do
                        IntLen += ReadLen
                    Loop
                    ' IntLen is passed rather than the 4096-byte buffer size, so Response sees
                    ' only the bytes actually read.
                    Response = New Response(bytes, IntLen)
                    If Response.ResponseStatus = SolvanoCommand.Response.Status.OK Then
                        Me.DisconnectToClient()
                        Return True
                    End If
                    Me.DisconnectToClient()
                    Return False
                Catch ex As Exception
                    ' On any socket error the client is closed here, since DisconnectToClient is
                    ' not reached, and the caller gets False.
                    Me.Client.Close()
                    Form1.TopMost = True
                    Form1.BringToFront()
                    Form1.WindowState = FormWindowState.Normal
                    MsgBox(ex.Message)
                    Return False
                End Try
            End If
            Return False
        End Function

        Private Function ConnectToClient() As Boolean
            Try

                ' A new TcpClient is made for each command because the previous one is closed at
                ' the end of every exchange.
                Me.Client = New TcpClient()
                Me.Client.Connect(Me.Endpoint)
                Me.messageID = &H20
                Return True
            Catch ex As Exception
                Me.Client.Close()
                Form1.TopMost = True
                Form1.BringToFront()
                Form1.WindowState = FormWindowState.Normal
                MsgBox(ex.Message)
                Return False
            End Try
        End Function
        Private Function DisconnectToClient() As Boolean
            Try
                Me.Client.Close()
                Return True
            Catch ex As Exception
                Form1.TopMost = True
                Form1.BringToFront()
                Form1.WindowState = FormWindowState.Normal
                MsgBox(ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Only stores the endpoint and creates the semaphore; no connection is opened until a
        ''' command is sent.
        ''' </summary>
        Public Sub New(ByVal Ip As IPAddress, ByVal Port As Integer)
            Me.Endpoint = New IPEndPoint(Ip, Port)
            semCmd = New Semaphore(1, 1)
        End Sub
        ''' <summary>
        ''' Returns the transaction fields parsed from the reply and also writes some of them into
        ''' Form1's text boxes. On any failure every ByRef output is set to zero.
        ''' </summary>
        Public Function GetTransactionStatus(ByRef Requested As Integer, ByRef Paid As Integer, ByRef Dispensed As Integer, ByRef NotDispensed As Integer, ByRef DocNumber As Integer, ByRef Status As Byte) As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_TRANSACTION_STATUS
            If SendMessage(Cmd, Response) Then
                ' Fixed offsets in the payload: status at 0, 8-byte fields at 2, 10, 18 and 26,
                ' and a 4-byte field at 34; byte 1 is not read. The payload must therefore hold at
                ' least 38 bytes.
                Status = Response.ResponseData(0)
                Requested = Utilities.NumerizeAndConvertFromASCII(Response.ResponseData, 2, 8)
                Paid = Utilities.NumerizeAndConvertFromASCII(Response.ResponseData, 10, 8)
                Dispensed = Utilities.NumerizeAndConvertFromASCII(Response.ResponseData, 18, 8)
                NotDispensed = Utilities.NumerizeAndConvertFromASCII(Response.ResponseData, 26, 8)
                DocNumber = Utilities.NumerizeAndConvertFromASCII(Response.ResponseData, 34, 4)

                ' Paid, Dispensed and NotDispensed are shown as decimal numbers, while Status is
                ' shown in hex.
                Form1.txtversato.Text = Paid
                Form1.txtresto.Text = Dispensed
                Form1.txtmancato.Text = NotDispensed
                Form1.txtstato.Text = Hex(Status)

                semCmd.Release()
                Return True
            Else
                ' Zeroed so callers never see values left over from a previous call.
                Requested = 0
                Paid = 0
                Dispensed = 0
                NotDispensed = 0
                DocNumber = 0
                Status = 0
                semCmd.Release()
                Return False
            End If

        End Function
        ''' <summary>
        ''' Payload layout: Amount in 8 bytes at 0, Currency at 8, DocNumber in 4 bytes at 9. That
        ''' gives DataLength 13, a length byte of 46 and a 37-byte frame.
        ''' </summary>
        Public Function StartTransaction(ByVal Amount As Integer, ByVal Currency As Byte, ByVal DocNumber As Integer) As Boolean
            semCmd.WaitOne()
            'Provo ad impostare ramount chiesto dal gestionale
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_START_TRANSACTION
            Utilities.DigitalizeAndConvertToASCII(Amount, Cmd.Data, Cmd.DataLength, 8)
            Cmd.DataLength += 8
            ' Index 8 equals DataLength at this point, so Currency lands right after the amount
            ' field.
            Cmd.Data(8) = Currency
            Cmd.DataLength += 1
            Utilities.DigitalizeAndConvertToASCII(DocNumber, Cmd.Data, Cmd.DataLength, 4)
            Cmd.DataLength += 4

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function CancelTransaction() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_CANCEL_TRANSACTION

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        ''' <summary>
        ''' Payload is Amount in 8 bytes followed by Currency at 8, so DataLength is 9, the length
        ''' byte is 42 and the frame is 33 bytes.
        ''' </summary>
        Public Function StartWithdrawal(ByVal Amount As Integer, ByVal Currency As Byte) As Boolean
            semCmd.WaitOne()
            'Provo ad impostare ramount chiesto dal gestionale
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_START_WITHDRAWAL
            Utilities.DigitalizeAndConvertToASCII(Amount, Cmd.Data, Cmd.DataLength, 8)
            Cmd.DataLength += 8
            Cmd.Data(8) = Currency
            Cmd.DataLength += 1

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        ''' <summary>
        ''' Sync and the commands after it carry no payload, so each one sends a 24-byte frame with
        ''' a length byte of 33 and reports only whether the reply status was OK.
        ''' </summary>
        Public Function Sync() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_SYNC

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function StartRefill() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_START_REFIL

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function StopRefill() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_STOP_REFIL

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function CoinPartialWithdrawal() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_COIN_PARTIAL_WITHDRAWAL
            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function CoinTotalWithdrawal() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_COIN_TOTAL_WITHDRAWAL

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function NotesPartialTransfer() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_NOTE_PARTIAL_TRANSFER

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function NotesTotalTransfer() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_NOTE_TOTAL_TRANSFER

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function
        Public Function NotesTotalWithdrawal() As Boolean
            semCmd.WaitOne()
            Dim Cmd As New Command()
            Dim Response As Response = Nothing
            Cmd.Cmd = CMD_NOTE_TOTAL_WITHDRAWAL

            If Me.SendMessage(Cmd, Response) Then
                semCmd.Release()
                Return True
            Else
                semCmd.Release()
                Return False
            End If
        End Function

    End Class
End Namespace
