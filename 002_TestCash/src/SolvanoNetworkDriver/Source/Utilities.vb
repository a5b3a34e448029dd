' Provides byte helpers for fixed-width ASCII fields: decimal text fields, a running XOR check
' byte and a truncated HMAC-SHA256 signature in hex. It also has network helpers that filter
' adapters, ping a device, and broadcast a text over UDP port 50100 from every IPv4 address of
' each qualifying Wi-Fi or Ethernet adapter. The two broadcast routines build their payload and
' then run on a background thread, so the caller returns at once. Both rely on the adapter filter
' in IsNetworkAvailable and the broadcast-enabled socket class PersonalUdpClient. The numeric
' helpers keep no state and read from or write into caller-owned arrays at given offsets.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace SolvanoNetworkDriver.Source
Module Utilities

    Function FormatToCurrency(ByVal Unformatted As Integer) As String
        ' The amount is in hundredths, so 1234 gives "12.34", with a point whatever the culture.
        FormatToCurrency = (Unformatted / 100D).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads Leng bytes from Offset as ASCII text and parses them as a decimal integer;
    ''' Convert.ToInt32 accepts surrounding spaces and a sign. Any failure returns 0, such as a
    ''' non-digit, a value past Int32 range or a slice beyond the array. A field holding "0" and a
    ''' bad field therefore look the same to callers.
    ''' </summary>
    Function NumerizeAndConvertFromASCII(ByVal p As Byte(), ByVal Offset As Integer, ByVal Leng As Integer) As Integer
        Try
            NumerizeAndConvertFromASCII = Convert.ToInt32(Encoding.ASCII.GetString(p, Offset, Leng))
        Catch
            NumerizeAndConvertFromASCII = 0
        End Try
    End Function

    ''' <summary>
    ''' Writes Amount as right-aligned decimal ASCII, zero-filled to Length bytes, into Data at
    ''' Offset. For example, Amount 42 with Length 5 pads to "   42". Val turns each space into 0
    ''' and each digit into its value, which is added to &amp;H30, giving the bytes "00042".
    ''' </summary>
    Sub DigitalizeAndConvertToASCII(ByVal Amount As Integer, ByRef Data As Byte(), ByVal Offset As Integer, ByVal Length As Integer)
        Dim Digits As Byte() = New Byte(Length - 1) {}
        Dim Padded As String
        Dim I As Integer
        Dim Digit As Integer
        Padded = CStr(Amount)
        ' put 0 inside the array
        For I = 0 To Digits.Length - 1
            Digits(I) = &H30
        Next
        ' Amount must fit in Length characters: a longer number gives Space a negative count,
        ' which throws before anything is written to Data.
        Padded = Space(Digits.Length - Len(Padded)) & Padded
        ' Organize string to array
        For I = Digits.Length - 1 To 0 Step -1
            Digit = Conversion.Val(Mid(Padded, I + 1, 1))
            Digits(I) += Digit
        Next
        ' copy byte
        For K As Integer = 0 To Length - 1
            ' Bytes land in Data(Offset) to Data(Offset + Length - 1), so Data must already be at
            ' least that long.
            Data(Offset + K) = Digits(K)
        Next K
    End Sub

    ''' <summary>
    ''' Returns Seed XORed with each of Len bytes of p starting at Offset; with Seed 0 and bytes 01
    ''' 02 03 the result is 00. The loop test comes after the body, so a Len of 0 still folds in one
    ''' byte.
    ''' </summary>
    Function CalcCrc(ByVal Len As Byte, ByVal Offset As Byte, ByRef p As Byte(), ByVal Seed As Byte) As Byte
        Dim Cnt As Byte = 0
        CalcCrc = Seed
        Do
            CalcCrc = CalcCrc Xor p(Offset + Cnt)
            Cnt += 1
        Loop Until Cnt >= Len
    End Function

    ''' <summary>
    ''' Signs Len bytes of BytesToSign from Index with HMAC-SHA256 keyed by Password. It keeps the
    ''' last 8 of the 32 hash bytes and returns them as 16 uppercase hex ASCII characters.
    ''' </summary>
    Function CalculateHMac(ByVal Password As Byte(), ByVal BytesToSign As Byte(), ByVal Index As Integer, ByVal Len As Integer) As Byte()
        Dim hash As Byte()
        Using hmacsha As HMACSHA256 = New HMACSHA256(Password)
            hash = hmacsha.ComputeHash(BytesToSign, Index, Len)
        End Using
        ' CRYPTO_LIB.dll Need only the last 64 bits of the 256 calculated
        Dim signature As Byte() = New Byte(7) {}
        Array.Copy(hash, hash.Length - 8, signature, 0, 8)
        ' hexadecimal string which shall be converted to a 16 character ASCI array
        Dim hexSignature As Byte() = New Byte(15) {}
        ' Each signature byte gives two characters, high nibble first: 0x3A puts "3" at I*2 and
        ' "A" at I*2+1.
        For I As Integer = 0 To 7
            hexSignature(I * 2 + 1) = CByte(Asc("0123456789ABCDEF".Substring(signature(I) And &HF, 1)))
            hexSignature(I * 2) = CByte(Asc("0123456789ABCDEF".Substring(signature(I) >> 4, 1)))
        Next

        Return hexSignature
    End Function
    ''' <summary>
    ''' Decides whether an adapter qualifies for broadcasting: it must be up, not loopback or
    ''' tunnel, and at least minimumSpeed bits per second. It must also have no "virtual" in its
    ''' name or description, and must not be the adapter whose description matches the loopback
    ''' text. The first rule that fails returns False.
    ''' </summary>
    Function IsNetworkAvailable(ByVal ni As NetworkInterface, ByVal minimumSpeed As Long) As Boolean
        If ni.OperationalStatus <> OperationalStatus.Up OrElse ni.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse ni.NetworkInterfaceType = NetworkInterfaceType.Tunnel OrElse ni.Speed < minimumSpeed Then Return False
        ' discard because of standard reasons
        If ni.Description.IndexOf("virtual", StringComparison.OrdinalIgnoreCase) >= 0 OrElse ni.Name.IndexOf("virtual", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
        ' discard virtual cards (virtual box, virtual pc, etc.)
        If ni.Description.Equals("Microsoft Loopback Adapter", StringComparison.OrdinalIgnoreCase) Then Return False
        ' discard Microsoft loopback adapter, usually used for virtual machines
        Return True
    End Function
    ''' <summary>
    ''' Sends one ICMP echo with the default timeout and blocks until a reply or the timeout. Any
    ''' exception, such as a ping that cannot be sent, comes back as False rather than being thrown.
    ''' </summary>
    Public Function IsDeviceConnected(ByVal Ip As System.Net.IPAddress) As Boolean
        Try
            Using mySender As New System.Net.NetworkInformation.Ping()
                Dim myReply = mySender.Send(Ip)
                Return myReply.Status = IPStatus.Success
            End Using
        Catch ex As System.Exception
            Return False
        End Try


    End Function

    Class PersonalUdpClient
        Inherits UdpClient
        '////////////////////////////////////////////
        Public Sub New()
            With MyBase.Client
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)
            End With
        End Sub
        ' constructor
        '////////////////////////////////////////////
        Public Sub New(ByVal ipLocalEndPoint As IPEndPoint)
            ' Binding to the given local endpoint fixes which address, and so which adapter, the
            ' broadcast leaves from.
            MyBase.New(ipLocalEndPoint)
            With MyBase.Client
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)
            End With
        End Sub
        ' constructor
        '////////////////////////////////////////////
    End Class
    ''' <summary>
    ''' Broadcasts a fixed ASCII text ending in DHCP once from every IPv4 address of each qualifying
    ''' adapter.
    ''' </summary>
    Sub SetTrustedModeDHCP()
        Dim oThrDhcp As Thread = New Thread(
            Sub()
                ' The work runs on its own thread, so this modal box blocks only that thread, and
                ' nothing is sent until the user dismisses it.
                MsgBox("Set DHCP")
                Dim bytesSend() As Byte

                bytesSend = Encoding.ASCII.GetBytes("Solvano Payment Service DHCP")

                Try
                    Dim adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
                    For Each adapter As NetworkInterface In adapters
                        Dim supportWifi = adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211
                        Dim supportEth = adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet
                        ' 10000000 bits per second is 10 Mbit/s; slower adapters and those
                        ' IsNetworkAvailable filters out are skipped.
                        If ((supportWifi) OrElse (supportEth)) AndAlso IsNetworkAvailable(adapter, 10000000) Then
                            For Each ip As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses

                                If ip.Address.AddressFamily = AddressFamily.InterNetwork Then
                                    ' Port 0 lets the system choose a free local port for each
                                    ' send.
                                    Dim localEndPoint As New System.Net.IPEndPoint(ip.Address, 0)
                                    ' The destination is the limited broadcast address on UDP port
                                    ' 50100, the same as in SetTrustedModeStatic.
                                    Dim remoteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, 50100)
                                    Try
                                        Using client As New PersonalUdpClient(localEndPoint)

                                            client.Send(bytesSend, bytesSend.Length, remoteEndPoint)
                                            client.Close()
                                        End Using

                                    Catch ex As Exception
                                        ' A failure on one address is reported and the loop moves
                                        ' on to the next address. Form1 is brought to the front
                                        ' and restored before the message box, and each box halts
                                        ' further sends until it is closed.
                                        Form1.TopMost = True
                                        Form1.BringToFront()
                                        Form1.WindowState = FormWindowState.Normal
                                        MsgBox(ex.Message)
                                    End Try
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    ' Only errors outside a single send reach here, such as enumerating adapters
                    ' or their IP properties, and they end the whole broadcast.
                    Form1.TopMost = True
                    Form1.BringToFront()
                    Form1.WindowState = FormWindowState.Normal
                    MsgBox(ex.Message)
                End Try
            End Sub) _
            With {.IsBackground = True}
        ' IsBackground is set, so an unfinished broadcast does not keep the process alive on exit.
        oThrDhcp.Start()
    End Sub
    ''' <summary>
    ''' Performs the same broadcast as SetTrustedModeDHCP, but the payload carries the three given
    ''' strings after the IP, NETMASK and GATEWAY keywords.
    ''' </summary>
    Sub SetTrustedModeStatic(ByVal IpAddress As String, ByVal SubnetMask As String,
                             ByVal DefaultGateway As String)
        Dim oThrStaticIp As Thread = New Thread(
            Sub()
                MsgBox("Set STATIC IP: " & IpAddress & " NetMask: " & SubnetMask & " Gateway: " & DefaultGateway)
                Dim bytesSend() As Byte
                Dim strConcat As String

                ' The values are inserted exactly as passed, unchecked and untrimmed, and any
                ' non-ASCII character in them becomes "?" when GetBytes encodes the text.
                strConcat = "Solvano Payment Service IP " & IpAddress & " NETMASK " & SubnetMask & " GATEWAY " & DefaultGateway

                bytesSend = Encoding.ASCII.GetBytes(strConcat)

                Try
                    Dim adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
                    For Each adapter As NetworkInterface In adapters
                        Dim supportWifi = adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211
                        Dim supportEth = adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet
                        If ((supportWifi) OrElse (supportEth)) AndAlso IsNetworkAvailable(adapter, 10000000) Then
                            For Each ip As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses

                                If ip.Address.AddressFamily = AddressFamily.InterNetwork Then
                                    ' Parsing the address's own text yields an equal IPAddress, so
                                    ' the bind behaves as in the DHCP routine.
                                    Dim localEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ip.Address.ToString), 0)
                                    Dim remoteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, 50100)
                                    Try
                                        Using client As New PersonalUdpClient(localEndPoint)

                                            client.Send(bytesSend, bytesSend.Length, remoteEndPoint)
                                            client.Close()
                                        End Using

                                    Catch ex As Exception
                                        Form1.TopMost = True
                                        Form1.BringToFront()
                                        Form1.WindowState = FormWindowState.Normal
                                        MsgBox(ex.Message)
                                    End Try
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    Form1.TopMost = True
                    Form1.BringToFront()
                    Form1.WindowState = FormWindowState.Normal
                    MsgBox(ex.Message)
                End Try
            End Sub) _
            With {.IsBackground = True}
        oThrStaticIp.Start()
    End Sub
End Module
End Namespace
