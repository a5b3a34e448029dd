Imports System.Diagnostics

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built programs and the stand-ins as the README's start does (mono, MONO_IOMAP=all,
''' LANG=it_IT.UTF-8, no standard input) and works their windows with xdotool on $DISPLAY.
''' </summary>
Public Module Programmi
    Public ReadOnly Radice As String = TrovaRadice()

    ''' <summary>
    ''' Walks up from the test assembly's base directory until it reaches the folder holding
    ''' CreaCodiciTestCash.slnx. TrimEnd is needed because BaseDirectory ends in "/", and
    ''' GetDirectoryName of "/r/tests/bin/" only drops the slash, giving "/r/tests/bin". With the
    ''' slash trimmed first, "/r/tests/bin/Debug/net48/" goes to "/r/tests/bin/Debug", and so on up
    ''' to "/r".
    ''' </summary>
    Private Function TrovaRadice() As String
        Dim cartella As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(cartella, "CreaCodiciTestCash.slnx"))
            cartella = Path.GetDirectoryName(cartella.TrimEnd("/"c))
        End While
        Return cartella
    End Function

    ''' <summary>
    ''' Every build output is expected under bin/Debug/net48 of the project folder. The project may
    ''' be a nested path, such as "002_TestCash/src" or "stubs/CashDevice".
    ''' </summary>
    Public Function Uscita(ByVal progetto As String) As String
        Return Path.Combine(Radice, progetto, "bin", "Debug", "net48")
    End Function

    Public Function Temporanea() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call gets a fresh folder.
        ' Nothing here deletes it.
        Dim cartella As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartella)
        Return cartella
    End Function

    ''' <summary>
    ''' A copy of a project's build output with its folders but not what a start left in them, and
    ''' its settings file written anew.
    ''' </summary>
    Public Function Copia(ByVal progetto As String, ByVal impostazioni As String, ByVal testo As String) As String
        Dim origine As String = Uscita(progetto)
        Dim cartella As String = Temporanea()
        ' The whole folder tree is recreated first. Only top-level files are copied, because
        ' GetFiles has no AllDirectories, so files in subfolders are left behind.
        For Each sotto As String In Directory.GetDirectories(origine, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(sotto.Replace(origine, cartella))
        Next
        For Each file As String In Directory.GetFiles(origine)
            IO.File.Copy(file, file.Replace(origine, cartella))
        Next
        ' This runs after the copy, so WriteAllText replaces any settings file that came with the
        ' build output.
        IO.File.WriteAllText(Path.Combine(cartella, impostazioni), testo)
        Return cartella
    End Function

    Public Class Processo
        Implements IDisposable
        Public ReadOnly P As Process
        ''' <summary>
        ''' Output events arrive on other threads while the test thread reads, so every access to
        ''' righe takes the lock on it.
        ''' </summary>
        Private ReadOnly righe As New List(Of String)

        Public Sub New(ByVal exe As String, ByVal argomenti As String, ByVal cartella As String)
            ' The executable path is quoted so a path with spaces stays one argument. argomenti is
            ' passed through unchanged.
            Dim info As New ProcessStartInfo("mono", """" & exe & """ " & argomenti)
            info.WorkingDirectory = cartella
            ' UseShellExecute must be False for the redirections and the EnvironmentVariables
            ' changes to take effect.
            info.UseShellExecute = False
            info.RedirectStandardInput = True
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            info.EnvironmentVariables("LANG") = "it_IT.UTF-8"
            P = Process.Start(info)
            ' Closing stdin at once means the program sees end of input whenever it tries to read.
            P.StandardInput.Close()
            AddHandler P.OutputDataReceived, Sub(s, e)
                                                 SyncLock righe
                                                     ' A Nothing Data marks the end of the stream and is
                                                     ' not logged.
                                                     If e.Data IsNot Nothing Then righe.Add(e.Data)
                                                 End SyncLock
                                             End Sub
            ' In VB, Nothing = "" is True, so this skips both null and empty lines.
            AddHandler P.ErrorDataReceived, Sub(s, e) If e.Data <> "" Then Console.Error.WriteLine(e.Data)
            ' No events are raised before these calls, so the handlers above, attached first, see
            ' every line.
            P.BeginOutputReadLine()
            P.BeginErrorReadLine()
        End Sub

        Public Function Log() As List(Of String)
            SyncLock righe
                ' Returns a snapshot, so callers can enumerate it while new lines keep arriving.
                Return New List(Of String)(righe)
            End SyncLock
        End Function

        Public Function Conta(ByVal testo As String) As Integer
            ' Counts lines, not occurrences: a line containing testo twice counts once.
            Return Log().FindAll(Function(l) l.Contains(testo)).Count
        End Function

        Public Function Attendi(ByVal testo As String, Optional ByVal volte As Integer = 1) As Boolean
            Return Programmi.Attendi(Function() Conta(testo) >= volte)
        End Function

        Public Function Finito(Optional ByVal secondi As Integer = 30) As Boolean
            ' True only if the process exits within the given time. It is not killed on timeout;
            ' Dispose does that.
            Return P.WaitForExit(secondi * 1000)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill, then an unbounded wait, so the process is fully gone before the next test
            ' starts its own. Tests run one at a time and share the display and window names.
            If Not P.HasExited Then P.Kill()
            P.WaitForExit()
        End Sub
    End Class

    Public Function Attendi(ByVal condizione As Func(Of Boolean), Optional ByVal secondi As Integer = 30) As Boolean
        ' The condition is always evaluated at least once, even when secondi is 0. It is then
        ' polled every 200 ms until it holds or the deadline passes.
        Dim fine As DateTime = DateTime.Now.AddSeconds(secondi)
        While Not condizione()
            If DateTime.Now > fine Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    ''' <summary>A stand-in from stubs/, started and ready on its port.</summary>
    Public Function StandIn(ByVal nome As String, ByVal argomenti As String) As Processo
        ' For nome "CashDevice", this starts
        ' Radice/stubs/CashDevice/bin/Debug/net48/CashDevice.exe with Radice as its working
        ' folder. The test fails unless an output line containing LISTENING appears within 30 s.
        Dim p As New Processo(Path.Combine(Uscita("stubs/" & nome), nome & ".exe"), argomenti, Radice)
        Assert.True(p.Attendi("LISTENING"), nome & " non parte")
        Return p
    End Function

    Public Function Xdotool(ByVal argomenti As String) As String
        Dim info As New ProcessStartInfo("xdotool", argomenti)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            ' Stdout is read to the end before WaitForExit, so a full pipe cannot block the child.
            ' The exit code is not checked.
            Dim testo As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return testo.Trim()
        End Using
    End Function

    ' The first X window named exactly so and shown on screen, or "".
    Private Function Cerca(ByVal nome As String) As String
        ' ^ and $ anchor the name pattern, so "Versa" does not match a longer title. With no match
        ' the output is "", and Split yields {""}.
        Return Xdotool("search --onlyvisible --name ""^" & nome & "$""").Split(ControlChars.Lf)(0)
    End Function

    ''' <summary>The X window named exactly so: a form, a control with text, or a message box.</summary>
    Public Function Finestra(ByVal nome As String, Optional ByVal secondi As Integer = 30) As String
        Dim id As String = ""
        ' The lambda stores each search result in id. Attendi's own result is ignored, and the
        ' Assert on id decides.
        Attendi(Function()
                    id = Cerca(nome)
                    Return id <> ""
                End Function, secondi)
        Assert.True(id <> "", "finestra " & nome & " assente")
        Return id
    End Function

    Public Sub Clicca(ByVal nome As String, Optional ByVal x As Integer = 10, Optional ByVal y As Integer = 10)
        ' x and y are relative to the found window's top-left corner. The pause gives the program
        ' time to react before the next step.
        Xdotool("mousemove --window " & Finestra(nome) & " " & x & " " & y & " click 1")
        Thread.Sleep(400)
    End Sub

    ''' <summary>Answers a message box with its default button; False when none is open.</summary>
    Public Function Rispondi(ByVal titolo As String) As Boolean
        ' Looks once, without waiting. --sync holds until focus has moved, so Return reaches the
        ' message box.
        Dim id As String = Cerca(titolo)
        If id = "" Then Return False
        Xdotool("windowfocus --sync " & id & " key Return")
        Thread.Sleep(500)
        Return True
    End Function
End Module
