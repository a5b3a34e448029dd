Imports System.Diagnostics
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' CreaCodici's jobs, each on a copy of the built program: the keyword start against pyftpdlib,
''' and the order import against the SQL Server stand-in.
''' </summary>
Public Class CreaCodiciTests
    Private Const ConfigFtp As String = "[FTP]" & vbLf & "serverpath=ftp://127.0.0.1:2121/tariffe.example/TariffarioTabacchi/" & vbLf
    Private Const ConfigDatabase As String = "[DATABASE]" & vbLf & "server=127.0.0.1" & vbLf & "nomedb=gestionale" & vbLf & "utente=sa" & vbLf & "password=standin" & vbLf

    ' A copy of the build output with Tariffario\storico\ and its own config.ini.
    Private Shared Function Programma(ByVal config As String) As String
        Return Copia("001_CreaCodici/src", "config.ini", config)
    End Function

    Private Shared Function Avvia(ByVal cartella As String, ByVal parola As String) As Processo
        Return New Processo(Path.Combine(cartella, "CreaCodici.exe"), parola, cartella)
    End Function

    <Theory>
    <InlineData("COMPLETO", "Completo.xls")>
    <InlineData("BARCODE", "BARCODETABACCHI.xls")>
    <InlineData("GRATTAEVEINCI", "GRATTAEVEINCI.xls")>
    <InlineData("MODIFICATO", "")>
    <InlineData("DEL_20261130.xls", "Modificato_20261130.xls")>
    Public Sub ParolaChiave_ScaricaIlSuoFileEFinisce(ByVal parola As String, ByVal nome As String)
        If nome = "" Then nome = "Modificato_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"
        Dim servita As String = Temporanea()
        Dim tariffe As String = Path.Combine(servita, "tariffe.example", "TariffarioTabacchi")
        Directory.CreateDirectory(tariffe)
        Dim contenuto(5000) As Byte
        Call New Random().NextBytes(contenuto)
        IO.File.WriteAllBytes(Path.Combine(tariffe, nome), contenuto)
        Dim cartella As String = Programma(ConfigFtp)
        Dim ftp As Process = ServerFtp(servita)
        Try
            Using creacodici As Processo = Avvia(cartella, parola)
                Assert.True(creacodici.Finito())
                Assert.Equal(contenuto, IO.File.ReadAllBytes(Path.Combine(cartella, "Tariffario", nome)))
            End Using
        Finally
            ftp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub FileAssenteSulServer_NonLasciaNullaEFinisce()
        Dim cartella As String = Programma(ConfigFtp)
        Dim ftp As Process = ServerFtp(Temporanea())
        Try
            Using creacodici As Processo = Avvia(cartella, "DEL_assente.xls")
                Assert.True(creacodici.Finito())
                Assert.Empty(Directory.GetFiles(Path.Combine(cartella, "Tariffario")))
            End Using
        Finally
            ftp.Kill()
        End Try
    End Sub

    ' Debian's pyftpdlib on 127.0.0.1:2121, with the user and password that leggini names.
    Private Shared Function ServerFtp(ByVal cartella As String) As Process
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -u utenteftp -P ""<FTP_PASSWORD>"" -d """ & cartella & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Dim p As Process = Process.Start(info)
        p.BeginErrorReadLine()
        Assert.True(Attendi(Function()
                                Try
                                    Using prova As New TcpClient("127.0.0.1", 2121)
                                        Return True
                                    End Using
                                Catch ex As SocketException
                                    Return False
                                End Try
                            End Function))
        Return p
    End Function

    Private Shared Function Righe(ByVal db As String, ByVal sql As String) As List(Of Dictionary(Of String, Object))
        Dim risultato As New List(Of Dictionary(Of String, Object))
        Using cn As New SqliteConnection("Data Source=" & db), cmd As SqliteCommand = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = sql
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim riga As New Dictionary(Of String, Object)
                    For i As Integer = 0 To r.FieldCount - 1
                        riga(r.GetName(i)) = r.GetValue(i)
                    Next
                    risultato.Add(riga)
                End While
            End Using
        End Using
        Return risultato
    End Function

    ' Starts the program without a keyword and answers its message boxes with their default
    ' buttons until the order files are gone from Tariffario\ or the program ends; then checks
    ' that it holds none of them open, the one skipped as already imported included.
    Private Shared Sub Importa(ByVal cartella As String)
        Dim tariffario As String = Path.Combine(cartella, "Tariffario")
        Using creacodici As Processo = Avvia(cartella, "")
            Assert.True(Attendi(Function()
                                    Rispondi("IMPORTO")
                                    Rispondi("CreaCodici")
                                    Rispondi("Attenzione")
                                    Return creacodici.P.HasExited OrElse Directory.GetFiles(tariffario, "*.csv").Length = 0
                                End Function, 120))
            ' A file moved since reads "...csv (deleted)" there: Mono moves by copy and delete.
            Dim info As New ProcessStartInfo("find", "/proc/" & creacodici.P.Id & "/fd -lname ""*.csv*""")
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            Using find As Process = Process.Start(info)
                Assert.Equal("", find.StandardOutput.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Importazione_UnDocumentoPerFileSenzaDoppioni()
        Dim oggi As String = DateTime.Now.ToString("dd/MM/yyyy")
        Dim anno As Integer = DateTime.Now.Year
        Dim db As String = Path.Combine(Temporanea(), "gestionale.db")
        Using sql As Processo = StandIn("SqlServer", """" & db & """")
            Using cn As New SqliteConnection("Data Source=" & db), cmd As SqliteCommand = cn.CreateCommand()
                cn.Open()
                cmd.CommandText = "INSERT INTO DOTes (Cd_Do, NumeroDoc, Cd_MGEsercizio, EsAnno, NumeroDocRif) VALUES ('PRV', '     4', '" & anno & "', " & anno & ", 'VECCHIO');" &
                    "INSERT INTO AR (Cd_AR, Descrizione, Cd_ARMisura, Cd_Aliquota_V, xCd_Web) VALUES ('A001', 'Articolo uno', 'PZ', '22', 'ART1')"
                cmd.ExecuteNonQuery()
            End Using
            Dim cartella As String = Programma(ConfigDatabase)
            Dim intestazione As String = ";C000123;a;b;c;d;e;" & oggi & ";f;g;h;i;j;PG1" & vbLf
            Dim ordine As String = "HEADER;R1" & intestazione & "ROW;1;ART1;2;5.50" & vbLf & "ROW;2;ART2;1;3.00" & vbLf
            IO.File.WriteAllText(Path.Combine(cartella, "Tariffario", "a.csv"), ordine)
            IO.File.WriteAllText(Path.Combine(cartella, "Tariffario", "b.csv"), "MATRICOLA;123" & vbLf & "HEADER;R2" & intestazione & "ROW;1;ART2;4;1.25" & vbLf)
            IO.File.WriteAllText(Path.Combine(cartella, "Tariffario", "c.csv"), ordine)
            Importa(cartella)

            ' Read without the stand-in's collation: no comparison on its text columns here.
            Dim testate As List(Of Dictionary(Of String, Object)) = Righe(db, "SELECT * FROM DOTes WHERE Id_DoTes > 1").OrderBy(Function(t) CStr(t("NumeroDocRif"))).ToList()
            Assert.Equal(2, testate.Count)
            Assert.Equal(New Long() {5, 6}, testate.Select(Function(t) CLng(t("NumeroDocI"))).OrderBy(Function(n) n).ToArray())
            Dim r1 As Dictionary(Of String, Object) = testate(0)
            Assert.Equal(New Object() {"PRV", "R1", "C000123", DateTime.Now.ToString("yyyy-MM-dd"), 2L},
                         New Object() {r1("Cd_Do"), r1("NumeroDocRif"), r1("Cd_CF"), r1("DataDoc"), r1("RigheMerce")})
            Dim id As Long = CLng(r1("Id_DoTes"))
            Dim righeR1 As List(Of Dictionary(Of String, Object)) = Righe(db, "SELECT * FROM DORig WHERE Id_DOTes = " & id & " ORDER BY Riga")
            Assert.Equal(New Object() {"A001", "Articolo uno", "PZ", 2.0, 2.0, 5.5, 11.0, DBNull.Value, "ART2", "NR", 1.0, 1.0, 3.0, 3.0},
                         righeR1.SelectMany(Function(r) New Object() {r("Cd_Ar"), r("Descrizione"), r("Cd_ARMisura"), r("Qta"), r("QtaEvadibile"), r("PrezzoUnitarioV"), r("PrezzoTotaleV")}).ToArray())
            ' Taxable 14.00 at 22%: tax 3.08, document 17.08; the merchandise is the lines' 14.00.
            Dim totali As Dictionary(Of String, Object) = Righe(db, "SELECT * FROM DOTotali WHERE Id_DoTes = " & id).Single()
            Assert.Equal(New Object() {14.0, 3.08, 17.08, 14.0, 14.0, 17.08},
                         New Object() {totali("TotImponibileV"), totali("TotImpostaV"), totali("TotDocumentoV"), totali("TotMerceLordoV"), totali("TotMerceNettoV"), totali("TotaPagareV")})
            Dim iva As Dictionary(Of String, Object) = Righe(db, "SELECT * FROM DOIva WHERE Id_DOTes = " & id).Single()
            Assert.Equal(New Object() {14.0, 3.08}, New Object() {iva("ImponibileV"), iva("ImpostaV")})
            Assert.Equal(3, Righe(db, "SELECT * FROM DORig").Count)
            Assert.Equal(New String() {"a.csv", "b.csv", "c.csv"},
                         Directory.GetFiles(Path.Combine(cartella, "Tariffario", "storico")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RispostaNo_SpostaIlFileSenzaImportarloEPassaAlSeguente()
        Dim db As String = Path.Combine(Temporanea(), "gestionale.db")
        Using sql As Processo = StandIn("SqlServer", """" & db & """")
            Dim cartella As String = Programma(ConfigDatabase)
            Dim tariffario As String = Path.Combine(cartella, "Tariffario")
            Dim storico As String = Path.Combine(tariffario, "storico")
            For Each rif As String In New String() {"R1", "R2"}
                IO.File.WriteAllText(Path.Combine(tariffario, rif & ".csv"), "HEADER;" & rif & ";C000123;a;b;c;d;e;" & DateTime.Now.ToString("dd/MM/yyyy") & ";f;g;h;i;j;PG1" & vbLf & "ROW;1;ART1;2;5.50" & vbLf)
            Next
            Using creacodici As Processo = Avvia(cartella, "")
                Finestra("IMPORTO")
                Clicca("No")
                Assert.True(Attendi(Function() Directory.GetFiles(storico).Length = 1))
                Dim rifiutato As String = Path.GetFileNameWithoutExtension(Directory.GetFiles(storico)(0))
                Assert.True(Attendi(Function()
                                        Rispondi("IMPORTO")
                                        Rispondi("CreaCodici")
                                        Return Directory.GetFiles(tariffario, "*.csv").Length = 0
                                    End Function, 120))
                Assert.Equal(2, Directory.GetFiles(storico).Length)
                Assert.Equal(If(rifiutato = "R1", "R2", "R1"), CStr(Righe(db, "SELECT NumeroDocRif FROM DOTes").Single()("NumeroDocRif")))
                Assert.False(creacodici.P.HasExited)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurazioneSenzaServer_AvvisaEFinisce()
        Dim cartella As String = Programma("[DATABASE]" & vbLf & "nomedb=gestionale" & vbLf)
        IO.File.WriteAllText(Path.Combine(cartella, "Tariffario", "a.csv"), "HEADER;R1" & vbLf)
        Using creacodici As Processo = Avvia(cartella, "")
            Dim avvisato As Boolean = False
            Assert.True(Attendi(Function()
                                    Rispondi("IMPORTO")
                                    avvisato = avvisato Or Rispondi("Attenzione")
                                    Return creacodici.P.HasExited
                                End Function))
            Assert.True(avvisato)
        End Using
    End Sub
End Class
