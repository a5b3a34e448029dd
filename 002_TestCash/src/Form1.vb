' Drives a networked cash device from a Windows form: it starts a transaction, a withdrawal or a
' refill, or cancels one, then polls the device status until a final code arrives. Form1_Load
' reads the device IP and the Chiave value from retail.ini next to the executable before any
' command is built, so every later IPAddress.Parse depends on it. Each operation creates its own
' command object for port 50100 and hands off to checkstato, which Timer1 repeats every 500 ms. A
' command line of the form KIND|value runs one operation unattended, and the program ends once a
' final status is read.
Imports System.Net

Public Class Form1
    Public indirizzoip As String

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        startimporto()
    End Sub

    Private Sub startimporto()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)
        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try

            ' Val reads the leading number of TextBox12, so "12abc" gives 12 and an empty box
            ' gives 0; 58 and 1 are passed unchanged. On a false result the polling is stopped,
            ' the window is restored and the status is read once.
            If comando.StartTransaction(Val(TextBox12.Text), 58, 1) Then

                ' Reads the status once right away, then every 500 ms through Timer1_Tick until
                ' checkstato stops the timer.
                checkstato()
                TopMost = False
                If CheckBox1.CheckState = CheckState.Unchecked Then
                    WindowState = FormWindowState.Minimized
                End If

                Timer1.Interval = 500
                Timer1.Start()
            Else
                Timer1.Stop()
                TopMost = False
                WindowState = FormWindowState.Normal
                comando.GetTransactionStatus(Val(TextBox12.Text), 0, 0, 0, 1, 80)
            End If
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub startrefil()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)
        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try
            ' Same flow as startimporto: read the status at once, then poll every 500 ms, with the
            ' window minimized unless CheckBox1 is checked.
            If comando.StartRefill() Then

                checkstato()
                TopMost = False
                If CheckBox1.CheckState = CheckState.Unchecked Then
                    WindowState = FormWindowState.Minimized
                End If
                Timer1.Interval = 500
                Timer1.Start()
            Else
                Timer1.Stop()
                TopMost = False
                WindowState = FormWindowState.Normal
                comando.GetTransactionStatus(Val(TextBox12.Text), 0, 0, 0, 1, 80)
            End If
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub stoprefil()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)
        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try
            ' Same flow as startrefil, built on StopRefill.
            If comando.StopRefill() Then

                checkstato()
                TopMost = False
                If CheckBox1.CheckState = CheckState.Unchecked Then
                    WindowState = FormWindowState.Minimized
                End If
                Timer1.Interval = 500
                Timer1.Start()
            Else
                Timer1.Stop()
                TopMost = False
                WindowState = FormWindowState.Normal
                comando.GetTransactionStatus(Val(TextBox12.Text), 0, 0, 0, 1, 80)
            End If
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub startprelievo()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)
        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try
            ' Same flow as startimporto, built on StartWithdrawal and the value in TextBox12.
            If comando.StartWithdrawal(Val(TextBox12.Text), 58) Then
                checkstato()
                TopMost = False
                If CheckBox1.CheckState = CheckState.Unchecked Then
                    WindowState = FormWindowState.Minimized
                End If
                Timer1.Interval = 500
                Timer1.Start()
            Else
                Timer1.Stop()
                TopMost = False
                WindowState = FormWindowState.Normal
                comando.GetTransactionStatus(Val(TextBox12.Text), 0, 0, 0, 1, 80)
            End If
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        CenterToScreen()
        ' leggini must run first, because indirizzoip is empty until it does, and IPAddress.Parse
        ' throws on an empty or malformed value.
        leggini()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)
        Dim comando1 As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        ' Any transaction still open on the device is cancelled before a new one can be started.
        comando1.CancelTransaction()
        Timer1.Stop()
        ' Command() gives the raw argument text, split on "|": the first field picks the operation
        ' and the second goes into TextBox12.
        Dim lineacomando As String = Command()
        Dim campi() As String
        campi = lineacomando.Split("|")
        ' With no arguments the form stays open and waits for the buttons.
        If lineacomando <> "" Then
            WindowState = FormWindowState.Minimized
            TextBox12.Text = campi(1)
            wait(0.5)
            ' Only the exact text VERSAMENTO starts a transaction; any other first field starts a
            ' withdrawal.
            If campi(0) = "VERSAMENTO" Then
                startimporto()
            Else
                startprelievo()
            End If
        End If
    End Sub
    Private inizio As Double
    ''' <summary>
    ''' Waits while calling DoEvents so the form keeps painting and handling input, sleeping
    ''' 10 ms between calls. DateAndTime.Timer counts seconds since midnight, so the time passed
    ''' is taken modulo a day.
    ''' </summary>
    Sub wait(ByVal seconds As Single)
        inizio = Microsoft.VisualBasic.DateAndTime.Timer
        ' Example: starting at 86399.8 and reading 0.1 after midnight gives (0.1 - 86399.8 +
        ' 86400) Mod 86400 = 0.3 seconds.
        Do While (Microsoft.VisualBasic.DateAndTime.Timer - inizio + 86400) Mod 86400 < seconds
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub


    ''' <summary>
    ''' Gives what the Windows call gave: the key's value in that section, names matched regardless
    ''' of case, or lpDefault when the file, the section or the key is missing, copied into the
    ''' start of lpReturnedString (at most nSize - 1 characters); it returns the count copied.
    ''' </summary>
    Private Function GetPrivateProfileString( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByRef lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String _
    ) As Integer
        Dim valore As String = lpDefault
        Dim sezione As String = Nothing
        If System.IO.File.Exists(lpFileName) Then
            For Each riga As String In System.IO.File.ReadAllLines(lpFileName)
                riga = riga.Trim()
                If riga.StartsWith("[") AndAlso riga.EndsWith("]") Then
                    ' The section name is the bracketed text with its spaces trimmed, and it stays
                    ' current until the next bracketed line.
                    sezione = riga.Substring(1, riga.Length - 2).Trim()
                ElseIf riga.Contains("=") AndAlso String.Equals(sezione, lpApplicationName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(riga.Substring(0, riga.IndexOf("=")).Trim(), lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                    ' Everything after the first "=" is the value, so "k = a=b" gives "a=b". Exit
                    ' For makes the first matching key win.
                    valore = riga.Substring(riga.IndexOf("=") + 1).Trim()
                    Exit For
                End If
            Next
        End If
        ' nSize 255 keeps at most 254 characters.
        If valore.Length > nSize - 1 Then valore = valore.Substring(0, nSize - 1)
        ' The result overwrites the start of the caller's buffer and keeps its remaining
        ' characters, so that buffer must be at least as long as the value.
        lpReturnedString = valore & lpReturnedString.Substring(valore.Length)
        Return valore.Length
    End Function
    Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String _
    ) As Integer


    Private Sub checkstato()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)

        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try
            ' The value is sent as Val(TextBox12.Text). The codes 51 and 50 below are read from
            ' txtstato after Me.Refresh.
            If comando.GetTransactionStatus(Val(TextBox12.Text), 0, 0, 0, 1, 80) Then
                Me.Refresh()
                ' When CheckBox1 is checked, only 51 stops polling and the form stays open. When
                ' it is unchecked, 51 or 50 stops the timer and End closes the whole application.
                If CheckBox1.CheckState = CheckState.Checked Then
                    If Val(txtstato.Text) = 51 Then
                        Timer1.Stop()
                    End If
                Else
                    If Val(txtstato.Text) = 51 Or Val(txtstato.Text) = 50 Then
                        Timer1.Stop()
                        Dim i As Integer
                        For i = 1 To 200
                        Next i
                        End
                    End If

                End If

            Else
                ' A false status call brings the window back, shows "errore" and stops polling.
                WindowState = FormWindowState.Normal
                txtstato.Text = "errore"
                Timer1.Stop()
            End If
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        checkstato()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        annullatransazione()
    End Sub
    Private Sub annullatransazione()
        Dim ipaddress As IPAddress = IPAddress.Parse(indirizzoip)

        Dim comando As New TestCash.SolvanoNetworkDriver.Source.SolvanoCommand(ipaddress, 50100)
        Try

            ' The timer is stopped and the status is read once, so txtstato shows the result of
            ' the cancel.
            comando.CancelTransaction()
            Timer1.Stop()
            checkstato()
        Catch ex As Exception
            Timer1.Stop()
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub leggini()
        Dim execPath As String
        Dim assemblyCorrente As System.Reflection.Assembly
        assemblyCorrente = System.Reflection.Assembly.GetExecutingAssembly()
        ' The ini path is taken from the executing assembly's folder, not from the current
        ' directory.
        execPath = System.IO.Path.GetDirectoryName(assemblyCorrente.Location)
        execPath = execPath + "\"
        indirizzoip = IniRead(execPath & "retail.ini", "RENDIRESTO", "ip")
        ' Chiave is set on the command class itself, so it applies to every command object created
        ' afterwards.
        TestCash.SolvanoNetworkDriver.Source.SolvanoCommand.Chiave = IniRead(execPath & "retail.ini", "RENDIRESTO", "chiave")
    End Sub
    Friend Function IniRead(ByVal Filename As String, ByVal Section As String, ByVal Key As String, Optional ByVal lpDefault As String = "", Optional ByVal bRaiseError As Boolean = False) As String
        ' A 255-space buffer limits a value to 254 characters.
        Dim sTemp As String = New String(" ", 255)
        Dim nLength As Int32
        nLength = GetPrivateProfileString(Section, Key, lpDefault, sTemp, sTemp.Length, Filename)
        ' A key that is missing and a key set to an empty value both give length 0. An exception
        ' is raised only when bRaiseError is True, and the message depends on whether the file
        ' exists.
        If nLength = 0 Then
            If bRaiseError Then Throw New Exception( _
              If(System.IO.File.Exists(Filename), _
              "La sezione o la chiave sono errate oppure l’accesso al file non è consentito", _
              "Impossibile aprire il file INI" + Filename))
        End If
        ' Only the characters the reader copied are returned, so the padding spaces are dropped.
        Return sTemp.Substring(0, nLength)

    End Function


    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        ' Button3 runs the same withdrawal as a command line whose first field is not VERSAMENTO.
        startprelievo()
    End Sub

    Private Sub Button4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button4.Click
        ' Button4 starts a refill and polls it like the other operations.
        startrefil()
    End Sub
End Class
