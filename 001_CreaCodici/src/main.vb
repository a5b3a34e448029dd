' Turns semicolon-separated order files into PRV documents in a SQL Server database: a DOTes
' header, DORig lines, and DOTotali and DOIva rows. FTP helpers fetch and send the files. Started
' with a keyword argument (MODIFICATO, COMPLETO, BARCODE, GRATTAEVEINCI or DEL_…), it maps the
' keyword to a file name, downloads that file into the local Tariffario folder on the first timer
' tick and exits. Started without one, it offers each CSV in Tariffario in turn: leggifile fills
' the grid, importadati calls importdoc, and the file is moved to storico. The current file passes
' between these steps only through the txtfile and txtnomefile text boxes, and leggini must have
' read config.ini before any FTP or database call.
Imports System.IO
Imports System.Net
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class main
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Six shared connections, but connessionedati opens only the first, third and sixth. importdoc
    ''' reads its lookups through connessione and runs every INSERT on connessione3, so either one
    ''' can be closed and reopened between steps without disturbing the other.
    ''' </summary>
    Public connessione As New SqlConnection
    Public connessione2 As New SqlConnection
    Public connessione3 As New SqlConnection
    Public connessione4 As New SqlConnection
    Public connessione5 As New SqlConnection
    Public connessione6 As New SqlConnection
    Private utentearca As String
    Private passwordarca As String
    Private serverarca As String
    Private infodb As String
    ''' <summary>
    ''' Starts as the raw command-line text and is turned into a target file name in main_Load.
    ''' listaFile then uses it as the suffix filter for the remote listing, and DownloadFile always
    ''' fetches it, whatever name it is passed.
    ''' </summary>
    Private nomefilexls As String
    ''' <summary>
    ''' Filled by connessionedati on every call that gets past the configuration check; importdoc
    ''' tests it for a non-empty value before building a header insert.
    ''' </summary>
    Private stringaconnessione As String
    Private querystr As String
    Private nomearchivio As String
    Private user As String
    Private passwordftp As String
    Private serverpath As String
    Private serverpathd As String
    ''' <summary>
    ''' localpathd is the Tariffario folder without a trailing backslash and localpath is the same
    ''' folder with one, so file names and patterns are appended straight onto localpath.
    ''' </summary>
    Private localpath As String
    Private localpathd As String
    Dim lancio As Boolean
    Dim result As Integer
    ''' <summary>
    ''' Reused as a counter: importdoc's first pass sets it, and importadati overwrites it with the
    ''' grid row index of the line that triggered the import.
    ''' </summary>
    Dim ulttig As Integer
    ''' <summary>
    ''' Set by importdoc to the number of ROW lines in the imported file and reset to 0 by
    ''' importadati before each grid row is examined.
    ''' </summary>
    Dim righedoc As Int16
    Private WithEvents docToPrint As New Printing.PrintDocument
    Friend PrintDialog1 As New PrintDialog

    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Long) As Integer

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Command() returns the whole argument text, so a keyword must be the only thing passed.
    ''' leggini runs before the timer is configured because leggini stops Timer1 itself; calling it
    ''' afterwards would cancel the automatic download.
    ''' </summary>
    Private Sub main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.CenterToScreen()
        nomefilexls = Command()
        leggini()
        ' Keyword arguments select a download-only run. Example: MODIFICATO becomes Modificato_
        ' plus today's yyyyMMdd plus .xls, and DEL_xyz becomes Modificato_xyz with no extension
        ' added. Any other argument, including none, falls to the interactive branch.
        If nomefilexls = "MODIFICATO" Or nomefilexls = "COMPLETO" Or nomefilexls = "BARCODE" Or nomefilexls = "GRATTAEVEINCI" Or Mid(nomefilexls, 1, 4) = "DEL_" Then
            Select Case nomefilexls
                Case "MODIFICATO"
                    nomefilexls = "Modificato_" & Format(DateAndTime.Now, "yyyyMMdd") & ".xls"
                Case "COMPLETO"
                    nomefilexls = "Completo.xls"
                Case "BARCODE"
                    nomefilexls = "BARCODETABACCHI.xls"
                Case "GRATTAEVEINCI"
                    nomefilexls = "GRATTAEVEINCI.xls"
                Case Else
                    nomefilexls = nomefilexls.Replace("DEL_", "Modificato_")
            End Select
            ' Hiding both buttons leaves nothing to click while the timer fires once after 1.5
            ' seconds, and that tick ends the program.
            Button1.Visible = False
            Button2.Visible = False
            Timer1.Interval = 1500
            Timer1.Enabled = True
            Timer1.Start()
        Else
            ' Interactive mode: the timer stays off and controllo_cartella runs inside Load. Every
            ' CSV already in Tariffario is therefore offered and processed before the form is
            ' first shown.
            Label5.Text = "SELEZIONARE IL FILE DA IMPORTARE"
            Panel1.Visible = False
            Button1.Visible = True
            Button2.Visible = True
            Timer1.Interval = 1500
            Timer1.Enabled = False
            Timer1.Stop()
            controllo_cartella()

        End If


    End Sub

    ''' <summary>
    ''' The timer is stopped first so the tick runs only once. DoEvents lets the label repaint
    ''' before the blocking FTP download, and End then closes the application whether or not the
    ''' download succeeded.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Label7.Text = "Controllo Tariffario In corso"
        Application.DoEvents()
        DownloadFile2(serverpathd, nomefilexls, user, passwordftp)

        End
    End Sub


    Public Sub DownloadFile2(ByVal ServerName As String, ByVal TheFile As String, ByVal UserName As String, ByVal PassWord As String)

        ' Any exception is caught and dropped, whether it comes from the connection, the server,
        ' or creating the local file when the Tariffario folder is absent. Callers therefore get
        ' no indication of the outcome.
        Try

            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ServerName & TheFile), FtpWebRequest)
            request.Credentials = New NetworkCredential(UserName, PassWord)
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.DownloadFile

            Dim response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
            Dim s As Stream = response.GetResponseStream


            Dim fs As New FileStream(Application.StartupPath & "\Tariffario\" & TheFile, FileMode.Create, FileAccess.Write)

            ' buffer(1024) holds 1025 bytes, but each Read asks for at most 1024. A Read returning
            ' 0 marks the end of the stream, so the loop copies the whole file chunk by chunk.
            Dim buffer(1024) As Byte
            Dim ByteSize As Integer
            ByteSize = s.Read(buffer, 0, 1024)
            Do While ByteSize <> 0
                fs.Write(buffer, 0, ByteSize)
                ByteSize = s.Read(buffer, 0, 1024)
            Loop

            fs.Close()
            response.Close()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads config.ini from the folder of the running assembly. The [FTP] section gives the
    ''' download folder URI, and [DATABASE] gives the server, database, user and password used by
    ''' connessionedati. Missing keys leave empty strings, and an empty server or database name
    ''' later makes connessionedati end the program.
    ''' </summary>
    Private Sub leggini()
        Dim appath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        appath = appath & "\"
        serverpathd = IniRead(appath & "config.ini", "FTP", "serverpath", "", False)
        ' The FTP account is fixed here rather than read from config.ini; lancia, Timer1_Tick and
        ' CreateDir pass these two fields to their FTP requests.
        user = "utenteftp"
        passwordftp = "<FTP_PASSWORD>"
        localpathd = appath & "Tariffario"
        localpath = localpathd & "\"


        serverarca = IniRead(appath & "config.ini", "DATABASE", "server", "", False)
        nomearchivio = IniRead(appath & "config.ini", "DATABASE", "nomedb", "", False)
        utentearca = IniRead(appath & "config.ini", "DATABASE", "utente", "", False)
        passwordarca = IniRead(appath & "config.ini", "DATABASE", "password", "", False)
        ' Stopping Timer1 here ensures it cannot fire before main_Load has decided the run mode.
        Timer1.Enabled = False
        Timer1.Stop()

    End Sub

    ''' <summary>
    ''' Reads Key in [Section] of an INI file, names matched regardless of case, as TestCash's
    ''' Form1.IniRead does: lpDefault when the file, the section or the key is missing, and with
    ''' bRaiseError an exception when that leaves the value empty.
    ''' </summary>
    Friend Function IniRead(ByVal Filename As String, ByVal Section As String, ByVal Key As String, Optional ByVal lpDefault As String = "", Optional ByVal bRaiseError As Boolean = False) As String
        Dim valore As String = lpDefault
        ' sezione stays Nothing until the first bracketed line, so key lines that come before any
        ' section header never match a named section.
        Dim sezione As String = Nothing
        If File.Exists(Filename) Then
            ' Lines are trimmed, so indented keys and headers still match. Because of Exit For,
            ' the first matching key in the section wins and later duplicates are ignored.
            For Each riga As String In File.ReadAllLines(Filename)
                riga = riga.Trim()
                If riga.StartsWith("[") AndAlso riga.EndsWith("]") Then
                    sezione = riga.Substring(1, riga.Length - 2).Trim()
                ElseIf riga.Contains("=") AndAlso String.Equals(sezione, Section, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(riga.Substring(0, riga.IndexOf("=")).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then
                    ' Everything after the first '=' is the value, so a value may itself contain
                    ' '=': for 'pwd = a=b' the result is 'a=b'.
                    valore = riga.Substring(riga.IndexOf("=") + 1).Trim()
                    Exit For
                End If
            Next
        End If
        ' The exception depends only on the final value being empty. A non-empty lpDefault
        ' suppresses it even when the key is missing, while a key that is present with an empty
        ' value still raises it.
        If valore = "" And bRaiseError Then Throw New Exception( _
              If(File.Exists(Filename), _
              "La sezione o la chiave sono errate oppure l’accesso al file non è consentito", _
              "Impossibile aprire il file INI" + Filename))
        Return valore
    End Function

    ''' <summary>
    ''' End stops the process immediately without raising the form's closing events.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        End

    End Sub

    ''' <summary>
    ''' Two optional stages, each confirmed by the user. The first uploads seven fixed CSV names
    ''' from localpath to serverpath. The second lists the remote order folder and downloads
    ''' matching files through listaFile.
    ''' </summary>
    Private Sub lancia()

        ' matrice is an 8 by 2 array; only column 0 of rows 0 to 6 is filled and read, one file
        ' name per row.
        Dim matrice(7, 1)
        Dim i As Int16

        '''''''''''''''''''''UPLOAD LISTINI''''''''''''''''
        Me.Cursor = Cursors.WaitCursor

        ' Answering No skips only the upload; the order check below is still offered.
        If MsgBox("Invio listini  ftp?", MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

            matrice(0, 0) = "CustomerAgents.csv"
            matrice(1, 0) = "Customers.csv"
            matrice(2, 0) = "Destinations.csv"
            matrice(3, 0) = "PaymentConditions.csv"
            matrice(4, 0) = "PreviousOrder.csv"
            matrice(5, 0) = "PriceLists.csv"
            matrice(6, 0) = "PRODUCTS.csv"


            Label5.Text = "COLLEGAMENTO AVVENUTO"
            ' These DoEvents loops give the label time to repaint and act as short pauses; they do
            ' no other work.
            For i = 1 To 10000
                Application.DoEvents()
            Next

            Label5.Text = "UPLOAD IN CORSO"
            For i = 1 To 10000
                Application.DoEvents()
            Next

            For fs = 0 To 6

                ' A new request is built for each file because an FtpWebRequest serves a single
                ' operation. Passive mode and a Timeout of -1 (infinite) apply to every upload.
                Dim request As FtpWebRequest = DirectCast(WebRequest.Create(serverpath & matrice(fs, 0)), FtpWebRequest)
                request.Credentials = New NetworkCredential(user, passwordftp)
                request.Method = WebRequestMethods.Ftp.UploadFile
                request.UsePassive = True
                request.Timeout = -1

                ' Dir returns an empty string when the local file is missing, so absent files are
                ' skipped silently and the remaining ones still upload.
                If FileSystem.Dir(localpath & matrice(fs, 0)) <> "" Then

                    ' The whole file is read into memory and written to the request stream in a
                    ' single Write call.
                    Dim fileContents As Byte() = IO.File.ReadAllBytes(localpath & matrice(fs, 0))

                    Dim req_stream As IO.Stream = request.GetRequestStream()

                    req_stream.Write(fileContents, 0, fileContents.Length)

                    req_stream.Close()
                    req_stream.Dispose()

                    Label5.Text = "INVIO FILE " & matrice(fs, 0)

                    For i = 1 To 10000
                        Application.DoEvents()
                    Next

                End If

            Next

            Me.Cursor = Cursors.Default
            Label5.Text = "Upload Terminato"
            For i = 1 To 10000
                Application.DoEvents()
            Next


        End If

        '''''''''''''''''''''''''''' LISTA FILE CARTELLA REMOTA 
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        ' The *.csv pattern is only part of the listing URI; listaFile decides which entries get
        ' downloaded by their nomefilexls suffix.
        If MsgBox("Verifico Ordini daftp?", MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
            Label5.Text = "Dowload Ordini In Corso"
            Application.DoEvents()
            listaFile(serverpathd, "*.csv", user, passwordftp)

        End If

        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Requests a detailed directory listing of ServerName &amp; TheFile and downloads each entry
    ''' whose line ends with nomefilexls.
    ''' </summary>
    Public Sub listaFile(ServerName As String, TheFile As String, UserName As String, PassWord As String)
        Dim wr As FtpWebRequest = DirectCast(WebRequest.Create(ServerName & TheFile), System.Net.FtpWebRequest)
        wr.Credentials = New NetworkCredential(UserName, PassWord)
        wr.Method = WebRequestMethods.Ftp.DownloadFile
        ' The second assignment replaces the first, so the request is a detailed listing, not a
        ' download.
        wr.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
        wr.UseBinary = True
        Dim response As FtpWebResponse = DirectCast(wr.GetResponse(), FtpWebResponse)
        ' lista keeps every matched name, and lista(lista.Count - 1) is always the one just added.
        ' The local Tariffario, storico and today's storico\yyyy-MM-dd folders are created under
        ' StartupPath before any file is written.
        Dim lista As New List(Of String)

        'le cartelle vengono create se non esistono
        If Not System.IO.Directory.Exists(Application.StartupPath & "\Tariffario\") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\Tariffario")
        End If
        If Not System.IO.Directory.Exists(Application.StartupPath & "\Tariffario\storico\") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\Tariffario\storico")
        End If
        If Not System.IO.Directory.Exists(Application.StartupPath & "\Tariffario\storico\" & Format(DateAndTime.Now, "yyyy-MM-dd")) Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\Tariffario\storico\" & Format(DateAndTime.Now, "yyyy-MM-dd"))
        End If

        Dim reader As StreamReader = Nothing
        Try
            reader = New StreamReader(response.GetResponseStream())
            Dim direc As String() = reader.ReadToEnd().Split(Environment.NewLine)
            For Each linea As String In direc
                ' Because the filter uses EndsWith, an empty nomefilexls (the interactive run with
                ' no argument) matches every non-empty listing line.
                linea = linea.Trim()
                'qui leggo dal server una riga della lista dei file
                If linea <> String.Empty And (linea.EndsWith(nomefilexls)) Then
                    ' The name is cut from a fixed offset, character 49 onward, which fits a
                    ' detail listing whose name column starts there. A line shorter than that
                    ' throws, and the Catch below then stops processing the rest of the listing.
                    lista.Add(linea.Substring(49).Trim())
                    Label7.Text = "DOWNLOAD IN CORSO FILE <<" & lista(lista.Count - 1).ToString & ">>"
                    Application.DoEvents()
                    For i = 1 To 10000
                        Application.DoEvents()
                    Next

                    'scarico il file in locale
                    DownloadFile(ServerName, lista(lista.Count - 1).ToString, user, PassWord)
                End If

            Next
        Catch ex As Exception
            ' Errors while reading the listing or downloading are shown in a message box and not
            ' rethrown. GetResponse sits above the Try, so a failed listing request propagates to
            ' the caller.
            MsgBox(ex.Message & Environment.NewLine & "Errore nella procedura FnzListaDiFileInCartellaRemota")

        Finally

            ' The reader wraps the response stream, so it is closed here; response.Close after the
            ' Try then releases the FTP response.
            If Not IsNothing(reader) Then

                reader.Close()
                reader.Dispose()

            End If

        End Try
        response.Close()
    End Sub
    ''' <summary>
    ''' Downloads nomefilexls into StartupPath\Tariffario. It then puts the name in txtfile and the
    ''' full local path in txtnomefile, which is where leggifile and importdoc look for the file.
    ''' </summary>
    Public Sub DownloadFile(ServerName As String, TheFile As String, UserName As String, PassWord As String)

        TheFile = nomefilexls

        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ServerName & TheFile), FtpWebRequest)
        request.Credentials = New NetworkCredential(UserName, PassWord)
        request.Method = WebRequestMethods.Ftp.DownloadFile

        Dim response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)

        Dim writer As New StreamWriter(Application.StartupPath & "\Tariffario\" & TheFile)

        ' The stream is decoded by StreamReader and rewritten by StreamWriter, both UTF-8 by
        ' default, so the file is handled as text. An existing local file of the same name is
        ' overwritten.
        writer.Write(New StreamReader(response.GetResponseStream()).ReadToEnd())
        writer.Close()
        Console.WriteLine(TheFile & response.StatusDescription)

        txtfile.Text = TheFile
        txtnomefile.Text = localpathd & "\" & TheFile
        response.Close()

    End Sub

    ''' <summary>
    ''' Renames a remote file to ../Ordini_Test/ plus its name, moving it to a folder named
    ''' Ordini_Test. Failures are reported in a message box and never rethrown.
    ''' </summary>
    Public Sub renamefile2(ByVal ServerName As String, ByVal TheFile As String, ByVal UserName As String, ByVal PassWord As String)
        ' Create request to remote machine

        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ServerName & TheFile), System.Net.FtpWebRequest)
        request.Credentials = New Net.NetworkCredential(UserName, PassWord)
        request.Method = System.Net.WebRequestMethods.Ftp.Rename
        request.RenameTo = "../Ordini_Test/" & TheFile

        Try
            Dim response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
            Dim responseMsg As String = response.StatusDescription
            Dim responsecode As FtpStatusCode = response.StatusCode
            ' Only FileActionOK counts as success; any other status code is shown together with
            ' the server's status text.
            If responsecode <> FtpStatusCode.FileActionOK Then
                MessageBox.Show("Rename failed.  Returned status = _" & vbCrLf & "               " & responsecode & " " & responseMsg)
            Else
            End If

        Catch ex As Exception
            MessageBox.Show("Rename failed. " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Renames the remote file from its csv name to a txt name, then writes whatever the response
    ''' stream holds to a local file. Exceptions propagate to the caller.
    ''' </summary>
    Public Sub RenamedFile(ByVal ServerName As String, ByVal TheFile As String, ByVal UserName As String, ByVal PassWord As String)
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ServerName & TheFile), FtpWebRequest)
        request.Credentials = New NetworkCredential(UserName, PassWord)
        request.Method = WebRequestMethods.Ftp.Rename
        request.UseBinary = True
        ' Replace changes every 'csv' in the name, not just the extension: 'csvlist.csv' becomes
        ' 'txtlist.txt'. The target is given as a full URI built from ServerName.
        request.RenameTo = ServerName & Replace(TheFile, "csv", "txt")
        Dim response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
        Dim writer As New StreamWriter(localpathd & TheFile)
        writer.Write(New StreamReader(response.GetResponseStream()).ReadToEnd())
        writer.Close()
        Console.WriteLine(TheFile & response.StatusDescription)
        response.Close()
    End Sub

    Private Sub main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub Label5_Click(sender As Object, e As EventArgs) Handles Label5.Click

    End Sub

    Public Function CreateDir(ByVal pathnew As String) As String
        Dim ftprequest As FtpWebRequest = WebRequest.Create(pathnew)
        ftprequest.Credentials = New Net.NetworkCredential(user, passwordftp)
        ftprequest.Method = WebRequestMethods.Ftp.MakeDirectory

        ' MakeDirectory sends no data: the folder is made when the response comes back.
        Dim response As FtpWebResponse = ftprequest.GetResponse()
        response.Close()
        response.Dispose()

    End Function


    ''' <summary>
    ''' Imports the file named in txtnomefile as one PRV document in two passes. The first pass sums
    ''' quantity times unit price over the ROW lines. The second inserts the DOTes header at the
    ''' HEADER line and one DORig per ROW line, then adds DOTotali and DOIva from the first-pass
    ''' sum. fileord is not read.
    ''' </summary>
    Private Function importdoc(fileord As String) As String

        Dim ultiddo As Long
        Dim ultid2 As Long
        Dim newc As Long
        'inizio documento
        Dim impostadadoc4 As Double
        Dim totimponibile As Double
        Dim totimposta As Double
        Dim reader As StreamReader
        Dim nfile As String
        Dim dataconteggio As Date
        Dim datadocstring As String
        Dim annodoc As String
        Dim sql As String
        Dim valore As String
        Dim tabella As String
        Dim cmd As New SqlCommand
        Dim ultID As Integer = 0
        Dim cr As SqlClient.SqlDataReader
        Dim cr1 As SqlClient.SqlDataReader
        Dim azione As Boolean
        Dim cliforx As String
        Dim tdoc As String
        Dim cdcn As String
        Dim cddo As String
        Dim num2 As String
        Dim cella As String
        Dim appo As String
        Dim marcad As String
        Dim nome As String
        Dim um As String
        Dim cdaliquota As String
        Dim cdcgconto As String
        Dim denrifago As String
        Dim importo As Double
        Dim impostadaint As Double
        Dim importoivainclusa As Double
        Dim impostadadet As Double
        Dim importo_riga As Double
        Dim segnoimposta As Double
        Dim tipo, newcodf, codf1, tp1, cause, tipofatturaz As String
        Dim scharis, scarati, scapag, cauciv, DoCatMerceolog, pexes As Int16
        Dim Do_SN_ACCORPA_RIF As Int16
        Dim codcausale As String

        ' These start values matter only if the lookups below find nothing. tipofatturaz is
        ' replaced by the do row's causale, and cause, tp1 and newcodf are replaced by the
        ' cgcausale row.
        tipo = "F"
        newcodf = "001"
        codf1 = "11010101001"
        tp1 = "1"
        cause = "18"
        tipofatturaz = "V32"
        scharis = 0
        scarati = 0
        scapag = 0
        cauciv = 1
        DoCatMerceolog = 0
        pexes = 1
        Do_SN_ACCORPA_RIF = 0
        codcausale = "V"


        ' All six connections are closed so the import starts from fresh connections;
        ' connessionedati reopens only those actually used, 1 for reads and 3 for inserts.
        If connessione.State = ConnectionState.Open Then
            connessione.Close()
        End If
        If connessione2.State = ConnectionState.Open Then
            connessione2.Close()
        End If

        If connessione3.State = ConnectionState.Open Then
            connessione3.Close()
        End If
        If connessione4.State = ConnectionState.Open Then
            connessione4.Close()
        End If
        If connessione5.State = ConnectionState.Open Then
            connessione5.Close()
        End If
        If connessione6.State = ConnectionState.Open Then
            connessione6.Close()
        End If


        If connessione.State = ConnectionState.Closed Then
            connessionedati(1)

        End If

        Me.Cursor = Cursors.WaitCursor


        nfile = txtnomefile.Text

        reader = New StreamReader(nfile)

        Dim riga As String = reader.ReadLine()

        ' Record layout: column 0 is HEADER or ROW. A HEADER has the external reference in col(1),
        ' the customer code in col(2), the date in col(8) and the Cd_PG value in col(14). A ROW
        ' has the web article code in col(2), the quantity in col(3) and the unit price in col(4).
        Dim col() As String

        Dim contariga As Integer = 0
        dgv.Rows.Clear()
        Dim numerorigadoc As Int16 = 0
        ' The first pass leaves ulttig equal to the ROW count.
        ulttig = 0

        While riga IsNot Nothing
            ' Quotes are stripped before splitting on ';', so a quoted field that contains ';'
            ' ends up as two columns.
            riga = riga.Replace("""", "")
            col = riga.Split(";")
            If UCase(col(0)) = "ROW" Then
                ' Swapping '.' for ',' before converting to Double needs a culture with a comma
                ' decimal separator, where '2,5' reads as 2.5. Example: quantity 2.5 and price
                ' 4.00 add 10 to importoivainclusa.
                importo = Replace(col(3), ".", ",")
                impostadaint = Replace(col(4), ".", ",")
                importoivainclusa = importoivainclusa + (impostadaint * importo)
                numerorigadoc = numerorigadoc + 1
                ulttig = ulttig + 1
            End If
            riga = reader.ReadLine()

        End While
        reader.Close()

        ' The second pass reopens the file from the start. importoivainclusa and numerorigadoc are
        ' final at this point and feed the header and the totals.
        reader = New StreamReader(nfile)
        riga = reader.ReadLine()
        contariga = 0
        While riga IsNot Nothing
            Console.WriteLine(riga)
            riga = riga.Replace("""", "")
            col = riga.Split(";")


            ' intestazione documento

            If UCase(col(0)) = "HEADER" Then
                ' Takes the highest NumeroDocI among PRV documents for the current calendar year.
                ' MAX gives NULL when there are none, which the loop maps to 0, so the first
                ' document of a year gets number 1.
                sql = "SELECT MAX(NumeroDocI) as ultcod from dotes where cd_do = 'PRV' AND Cd_MGEsercizio ='" & DateAndTime.Year(Now) & " ' "
                If connessione.State = ConnectionState.Closed Then
                    connessionedati(1)
                End If
                Dim cmd5 As New SqlClient.SqlCommand(sql, connessione)
                Dim cr5 As SqlClient.SqlDataReader
                cr5 = Nothing

                cr5 = cmd5.ExecuteReader

                Dim contariga5 As Integer = 0
                Dim ct As Int16 = 1
                Dim ult11 As Int64 = 0
                While cr5.Read()
                    If Not IsDBNull(cr5.Item("ultcod")) Then

                        ult11 = cr5.Item("ultcod").ToString
                    Else
                        ult11 = 0
                    End If
                End While
                cmd5.Dispose()
                cmd5 = Nothing
                cr5.Close()
                appo = ""

                appo = col(1)

                ' col(8) carries the day in characters 1-2, the month in 4-5 and the year in 7-10.
                ' annodoc, the year, scopes the duplicate check below.
                datadocstring = Mid(col(8), 1, 10)
                annodoc = Mid(col(8), 7, 4)

                num2 = col(1)
                ' The stored NumeroDocRif is trimmed and compared with col(1) as given. If several
                ' rows match, cddo keeps the last Id_DoTes read.
                sql = "SELECT * from dotes where ltrim(rtrim([NumeroDocRif])) = @rif and [EsAnno] = @anno"
                If connessione.State = ConnectionState.Closed Then
                    connessionedati(1)
                End If
                Dim cmd6 As New SqlClient.SqlCommand(sql, connessione)
                cmd6.Parameters.AddWithValue("@rif", appo)
                cmd6.Parameters.AddWithValue("@anno", annodoc)
                Dim cr6 As SqlClient.SqlDataReader
                cr6 = Nothing

                cr6 = cmd6.ExecuteReader
                cddo = ""
                While cr6.Read()
                    cddo = cr6.Item("Id_DoTes").ToString
                End While
                cmd6.Dispose()
                cmd6 = Nothing
                cr6.Close()

                azione = False
                If connessione.State = ConnectionState.Open Then
                    connessione.Close()
                End If
                If cddo = "" Then
                    ' Reached only when no document with this reference exists for the year;
                    ' stringaconnessione was set by the earlier connessionedati call.
                    If stringaconnessione <> "" Then
                        Try

                            cliforx = col(2)
                            cliforx = Trim(cliforx)

                            ' Example: with MAX(NumeroDocI) = 41 the new document gets 42, which
                            ' NumeroDoc pads with spaces to six characters, '    42'.
                            ult11 = ult11 + 1

                            num2 = Trim(ult11.ToString)
                            cella = ""


                            If connessione.State = ConnectionState.Open Then
                                connessione.Close()
                            End If
                            newc = Val(num2)

                            If connessione.State = ConnectionState.Open Then
                                connessione.Close()
                            End If
                            If connessione5.State = ConnectionState.Open Then
                                connessione5.Close()
                            End If

                            If connessione.State = ConnectionState.Open Then
                                connessione.Close()
                            End If

                            impostadadoc4 = 0
                            totimponibile = 0
                            azione = True

                            tabella = "dotes"

                            valore = ""

                            valore = " INSERT INTO [dbo].[DOTes] "
                            valore = valore & " ([Cd_Do] "
                            valore = valore & ",[TipoDocumento] "
                            valore = valore & ",[DoBitMask]"
                            valore = valore & ",[Cd_CF]"
                            valore = valore & ",[CliFor]"
                            valore = valore & ",[Cd_CN]"
                            valore = valore & ",[Contabile]"
                            valore = valore & ",[TipoFattura]"
                            valore = valore & ",[ImportiIvati]"
                            valore = valore & ",[IvaSospesa]"
                            valore = valore & ",[Esecutivo]"
                            valore = valore & ",[Prelevabile]"
                            valore = valore & ",[Modificabile]"
                            valore = valore & ",[ModificabilePdf]"
                            valore = valore & ",[NumeroDoc]"
                            valore = valore & ",[DataDoc]"
                            valore = valore & ",[Cd_MGEsercizio]"
                            valore = valore & ",[EsAnno]"
                            valore = valore & ",[Cd_VL]"
                            valore = valore & ",[Decimali]"
                            valore = valore & ",[DecimaliPrzUn]"
                            valore = valore & ",[Cambio]"
                            valore = valore & ",[MagPFlag]"
                            valore = valore & ",[MagAFlag]"
                            valore = valore & ",[Cd_PG]"
                            valore = valore & ",[Colli]"
                            valore = valore & ",[PesoLordo]"
                            valore = valore & ",[PesoNetto]"
                            valore = valore & ",[VolumeTotale]"
                            valore = valore & ",[NotePiede]"
                            valore = valore & ",[AbbuonoV]"
                            valore = valore & ",[RigheMerce]"
                            valore = valore & ",[RigheSpesa]"
                            valore = valore & ",[RigheMerceEvadibili]"
                            valore = valore & ",[RigheSpesaEvadibili]"
                            valore = valore & ",[AccontoPerc]"
                            valore = valore & ",[AccontoFissoV]"
                            valore = valore & ",[AccontoV]"
                            valore = valore & ",[CGCorrispondenzaIvaMerce]"
                            valore = valore & ",[FTE_Status]"
                            valore = valore & ",[Reserved_1]"
                            valore = valore & ",[NumeroDocRif]"
                            valore = valore & ",[IvaSplit])"
                            valore = valore & " VALUES "
                            valore = valore & "('PRV'"

                            ' Document settings come from the do row for PRV. Without that row,
                            ' tdoc stays 'O' and cdcn and cddo stay 'PRV'. The header always
                            ' writes Cd_Do as the literal 'PRV', while the lines use cddo.
                            sql = "SELECT * from do where [Cd_Do] = 'PRV' "
                            If connessione.State = ConnectionState.Closed Then
                                connessionedati(1)
                            End If
                            Dim cmd3 As New SqlClient.SqlCommand(sql, connessione)
                            cr = Nothing

                            cr = cmd3.ExecuteReader

                            contariga5 = 0
                            ct = 1
                            tdoc = "O"
                            cdcn = "PRV"
                            cddo = "PRV"
                            While cr.Read()

                                cddo = cr.Item("Cd_Do").ToString
                                tdoc = cr.Item("TipoDocumento").ToString
                                cdcn = cr.Item("cd_cn").ToString
                                tipofatturaz = cr.Item("cd_CGCAUSALE").ToString
                            End While
                            cmd3.Dispose()
                            cmd3 = Nothing
                            cr.Close()
                            'causale contabile del documento
                            sql = "SELECT * from cgcausale where [Cd_cgcausale] = @causale"
                            If connessione.State = ConnectionState.Closed Then
                                connessionedati(1)
                            End If
                            ' Without a matching causale row, cause, tp1 and newcodf keep their
                            ' start values; if several rows match, the last one read wins.
                            Dim cmd311 As New SqlClient.SqlCommand(sql, connessione)
                            cmd311.Parameters.AddWithValue("@causale", tipofatturaz & "")

                            cr = Nothing

                            cr = cmd311.ExecuteReader

                            While cr.Read()
                                cause = cr.Item("cd_cgregistro").ToString
                                tp1 = cr.Item("tipo").ToString
                                newcodf = cr.Item("cd_cgliq").ToString
                            End While
                            cmd311.Dispose()
                            cmd311 = Nothing
                            cr.Close()


                            If connessione.State = ConnectionState.Open Then
                                connessione.Close()
                            End If

                            ' The values must line up one to one with the column list built above,
                            ' including the fixed flags such as DoBitMask 16 and CliFor 'C'.
                            ' Adding a column means adding its value at the same position.
                            valore = valore & ",@tdoc"
                            valore = valore & ",16"
                            valore = valore & ",@clifor"
                            valore = valore & ",'C'"
                            valore = valore & ",@cdcn"
                            valore = valore & ",1"
                            valore = valore & ",0"
                            valore = valore & ",0"
                            valore = valore & ",0"
                            valore = valore & ",1"
                            valore = valore & ",0"
                            valore = valore & ",1"
                            valore = valore & ",1"

                            'numero documento
                            valore = valore & ",'" & Space(6 - Len(Trim(newc))) & Trim(newc) & "'"


                            ' CDate throws when col(8) does not form a valid date, which sends
                            ' control to the Catch and skips the whole file. The same yyyy-MM-dd
                            ' text goes to SQL as @data and is read by CONVERT with style 102.
                            dataconteggio = CDate(Mid(col(8), 7, 4) & "-" & Mid(col(8), 4, 2) & "-" & Mid(col(8), 1, 2))
                            datadocstring = Mid(col(8), 7, 4) & "-" & Mid(col(8), 4, 2) & "-" & Mid(col(8), 1, 2)

                            valore = valore & ",CONVERT(DATETIME,@data,102)"


                            valore = valore & ",@esercizio"
                            valore = valore & ",@esercizio"
                            valore = valore & ",'EUR'"
                            valore = valore & ",2"
                            valore = valore & ",5"
                            valore = valore & ",1"
                            valore = valore & ",0"
                            valore = valore & ",0"
                            marcad = col(14)
                            valore = valore & ",@marca"
                            valore = valore & ",0"
                            valore = valore & ",0.00000000"
                            valore = valore & ",0.00000000"
                            valore = valore & ",0.00000000"
                            valore = valore & ",''"
                            valore = valore & ",0.00000000"

                            ' RigheMerce and RigheMerceEvadibili both receive the first-pass ROW
                            ' count, written as a quoted literal.
                            valore = valore & ",'" & numerorigadoc & "'"
                            valore = valore & ",0"
                            valore = valore & ",'" & numerorigadoc & "'"
                            valore = valore & ",0"
                            valore = valore & ",0.00"
                            valore = valore & ",0.000000"
                            valore = valore & ",0.000000"
                            valore = valore & ",1"
                            valore = valore & ",'000'"
                            valore = valore & ",'0000000000'"
                            valore = valore & ",@rif"
                            valore = valore & ",0)"

                            ' Appending SELECT SCOPE_IDENTITY() makes ExecuteScalar return the new
                            ' header's identity from the same batch; ultiddo then links every
                            ' line, totals and VAT row to it.
                            valore = valore & ";Select SCOPE_IDENTITY() As ultid"
                            If connessione3.State = ConnectionState.Closed Then
                                connessionedati(3)
                            End If
                            cmd = New SqlClient.SqlCommand(valore, connessione3)
                            cmd.Parameters.AddWithValue("@tdoc", tdoc & "")
                            cmd.Parameters.AddWithValue("@clifor", cliforx & "")
                            cmd.Parameters.AddWithValue("@cdcn", cdcn & "")
                            cmd.Parameters.AddWithValue("@data", datadocstring & "")
                            ' Cd_MGEsercizio and EsAnno both take the year of the document date.
                            ' The exercise therefore follows the file's date, while the number
                            ' sequence above follows the current year.
                            cmd.Parameters.AddWithValue("@esercizio", Mid(datadocstring, 1, 4) & "")
                            cmd.Parameters.AddWithValue("@marca", marcad & "")
                            cmd.Parameters.AddWithValue("@rif", Trim(appo) & "")

                            ultID = Convert.ToInt32(cmd.ExecuteScalar())

                            ultiddo = ultID

                        Catch ex As System.Exception
                            tabella = "fine"
                            MessageBox.Show("Attenzione! Si è verificata" & _
                                   " un'eccezione: " & vbCrLf & vbCrLf & _
                                   ex.ToString, "Errore", _
                                   MessageBoxButtons.OK, _
                                   MessageBoxIcon.Error)
                            ' On a failed header insert the jump skips every line and total, so no
                            ' rows are left pointing at a missing Id_DOTes; the file is closed first.
                            reader.Close()
                            GoTo 300

                        End Try
                    End If

                Else
                    ' A document with the same NumeroDocRif and year already exists, so the rest
                    ' of the file is skipped and closed: no lines, totals or VAT rows are written.
                    reader.Close()
                    GoTo 300
                End If

            End If
            'la riga della merce 

            If UCase(col(0)) = "ROW" Then
                contariga = contariga + 1
                tabella = "dorig"

                valore = " INSERT INTO [dbo].[DORig] "
                valore = valore & " ([Id_DOTes] "
                valore = valore & ",[Contabile]"
                valore = valore & ",[NumeroDoc]"
                valore = valore & ",[DataDoc]"
                valore = valore & ",[Cd_MGEsercizio]"
                valore = valore & ",[Cd_DO]"
                valore = valore & ",[TipoDocumento]"
                valore = valore & ",[Cd_CF]"
                valore = valore & ",[Cd_VL]"
                valore = valore & ",[Cambio]"
                valore = valore & ",[Decimali]"
                valore = valore & ",[DecimaliPrzUn]"
                valore = valore & ",[Riga]"
                valore = valore & ",[TipoPC]"
                valore = valore & ",[Cd_Ar]"
                valore = valore & ",[Descrizione]"
                valore = valore & ",[Cd_ARMisura]"
                valore = valore & ",[Cd_CGConto]"
                valore = valore & ",[Cd_Aliquota]"
                valore = valore & ",[Cd_Aliquota_R]"
                valore = valore & ",[Qta]"
                valore = valore & ",[FattoreToUM1]"
                valore = valore & ",[QtaEvadibile]"
                valore = valore & ",[QtaEvasa]"
                valore = valore & ",[PrezzoUnitarioV]"
                valore = valore & ",[PrezzoAddizionaleV]"
                valore = valore & ",[PrezzoTotaleV]"
                valore = valore & ",[PrezzoTotaleMovFree]"
                valore = valore & ",[PrezzoTotaleMovE]"
                valore = valore & ",[Omaggio]"
                valore = valore & ",[DataConsegna]"
                valore = valore & ",[Evasa]"
                valore = valore & ",[Evadibile]"
                valore = valore & ",[Esecutivo]"
                valore = valore & ",[Reserved_1]"
                valore = valore & ",[CAPartenza]"
                valore = valore & ",[CADurata]"
                valore = valore & ",[FattoreScontoRiga]"
                valore = valore & ",[FattoreScontoAddizionale]"
                valore = valore & ",[FattoreScontoTotale]"
                valore = valore & ",[FattoreProvv_1]"
                valore = valore & ",[FattoreProvv_2]"
                valore = valore & ",[ImportiIvati]"
                valore = valore & ",[DoIntentoFix]"
                valore = valore & ",[cd_cacda]"
                valore = valore & ",[Cd_CAVda]"
                valore = valore & ",[cd_MG_P]"
                valore = valore & ")"
                valore = valore & " VALUES "
                ' A ROW needs ultiddo from a HEADER earlier in the same file; until one is seen,
                ' ultiddo is still 0.
                valore = valore & " (" & ultiddo & ""
                valore = valore & ",0"
                ' NumeroDoc repeats the header's padded number, so the header and its lines carry
                ' the same document number.
                valore = valore & ",'" & Space(6 - Len(Trim(newc))) & Trim(newc) & "'"
                valore = valore & ",CONVERT(DATETIME,@data,102)"
                valore = valore & ",@esercizio"
                valore = valore & ",@cddo"
                valore = valore & ",@tdoc"
                valore = valore & ",@clifor"
                valore = valore & ",'EUR'"
                valore = valore & ",1"
                valore = valore & ",2"
                valore = valore & ",5"
                valore = valore & "," & contariga & ""
                valore = valore & ",''"
                Dim cdarticolo As String
                cdarticolo = col(2)
                Dim codicear As Object = DBNull.Value
                valore = valore & ",@ar"
                ' The article is matched on xCd_Web with commas removed, and the last match wins.
                ' With no match, Cd_Ar stays NULL, the description the raw code and the unit "NR".
                sql = "SELECT * from ar where [xCd_Web] = @web "
                If connessione.State = ConnectionState.Closed Then
                    connessionedati(1)
                End If
                Dim cmd15 As New SqlClient.SqlCommand(sql, connessione)
                cmd15.Parameters.AddWithValue("@web", Replace(cdarticolo, ",", "") & "")
                cr1 = Nothing
                cr1 = cmd15.ExecuteReader
                nome = cdarticolo
                um = "NR"
                denrifago = ""
                While cr1.Read()
                    cdarticolo = cr1.Item("Cd_ar").ToString
                    codicear = cdarticolo
                    nome = cr1.Item("descrizione").ToString
                    um = cr1.Item("Cd_ARMisura").ToString
                    cdaliquota = cr1.Item("Cd_Aliquota_V").ToString
                    cdcgconto = "07010101001"
                End While

                ' Whatever the article row holds, every line gets account '07010101001' and, just
                ' below, VAT code '22'.
                cdcgconto = "07010101001"

                cmd15.Dispose()
                cmd15 = Nothing
                cr1.Close()

                'aliquota iva
                cdaliquota = "22"

                ' Reads the rate for code 22 into altiva, which defaults to 22 when no row exists;
                ' the line insert uses the code, not this rate.
                sql = "SELECT * from Aliquota where [Cd_Aliquota] = '" & cdaliquota & "'"
                Dim cmdaliq As New SqlClient.SqlCommand(sql, connessione)
                If connessione.State = ConnectionState.Closed Then
                    connessionedati(1)
                End If
                cr = Nothing
                cr = cmdaliq.ExecuteReader
                Dim altiva As Double = 22

                While cr.Read()
                    altiva = cr.Item("aliquota").ToString
                End While
                cmdaliq.Dispose()
                cmdaliq = Nothing
                cr.Close()


                ' Descrizione is written inline rather than as a parameter. Commas become spaces
                ' and single quotes are doubled to keep the literal intact, so l'olio becomes
                ' l''olio.
                valore = valore & ",'" & Replace(Replace(Trim(nome), ",", " "), "'", "''") & "'"
                valore = valore & ",@um"
                valore = valore & ",'" & cdcgconto & "'"
                valore = valore & ",'" & cdaliquota & "'"
                valore = valore & ",'" & cdaliquota & "'"
                impostadaint = Replace(col(4), ".", ",")
                importo = Replace(col(3), ".", ",")

                ' segnoimposta starts at 0 and becomes 1 at the first line with a negative total.
                ' It stays 1 for every later line of the call. Qta and QtaEvadibile get the line's
                ' quantity, col(3).
                impostadadet = importo * impostadaint
                If impostadadet < 0 Then

                    If segnoimposta = 0 Then
                        segnoimposta = 1
                    End If

                End If
                ' Numbers are turned into SQL literals from their culture-formatted text: dots are
                ' dropped and the decimal comma becomes a dot, so 1234,5 becomes 1234.5. This
                ' assumes a culture with a comma decimal separator.
                valore = valore & "," & Replace(Replace(importo, ".", ""), ",", ".") & ""
                valore = valore & ",1"
                valore = valore & "," & Replace(Replace(importo, ".", ""), ",", ".") & ""
                valore = valore & ",0"
                'prezzo unitario
                valore = valore & "," & Replace(Replace(impostadaint, ".", ""), ",", ".") & ""
                'prezzo totale
                importo_riga = 0.0
                ' The Format round trip rounds the line total to five decimals. Example: 3 ×
                ' 2,333333 = 6,999999 formats as 7,00000 and reads back as 7.
                importo_riga = Format(((importo * impostadaint)), "#,##0.00000")
                importo_riga = Format((importo_riga), "#,##0.00000")
                impostadadoc4 = impostadadoc4 + importo_riga

                valore = valore & ",0"

                ' The stored line totals use the product rounded to eight decimals, written to
                ' both PrezzoTotaleV and PrezzoTotaleMovE.
                impostadadet = Math.Round(importo * impostadaint, 8)

                valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""
                valore = valore & ",0"
                valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""
                valore = valore & ",1"
                valore = valore & ",CONVERT(DATETIME,@data,102)"
                valore = valore & ",0"
                valore = valore & ",1"
                valore = valore & ",1"
                valore = valore & ",'0000000000'"
                valore = valore & ",0"
                valore = valore & ",1"
                valore = valore & ",0"
                valore = valore & ",0"
                valore = valore & ",0"
                valore = valore & ",0"
                valore = valore & ",0"
                valore = valore & ",1"
                valore = valore & ",1"
                ' denrifago is reset to empty for every line and not changed afterwards, so
                ' cd_cacda is written as NULL.
                If denrifago <> "" Then
                    valore = valore & ",'" & denrifago & "'"
                Else
                    valore = valore & ",NULL"
                End If
                valore = valore & ",NULL"
                valore = valore & ",'00001')"
                valore = valore & ";Select SCOPE_IDENTITY() As ultid"
                If connessione3.State = ConnectionState.Closed Then
                    connessionedati(3)
                End If
                cmd = New SqlClient.SqlCommand(valore, connessione3)
                cmd.Parameters.AddWithValue("@data", datadocstring & "")
                cmd.Parameters.AddWithValue("@esercizio", Mid(datadocstring, 1, 4) & "")
                cmd.Parameters.AddWithValue("@cddo", cddo & "")
                cmd.Parameters.AddWithValue("@tdoc", tdoc & "")
                cmd.Parameters.AddWithValue("@clifor", cliforx & "")
                cmd.Parameters.AddWithValue("@um", Trim(um) & "")
                cmd.Parameters.AddWithValue("@ar", codicear)
                ultID = Convert.ToInt32(cmd.ExecuteScalar())
                ultid2 = ultID

            End If

            ' DoEvents after each line keeps the form responsive while a long file is processed.
            Application.DoEvents()

            riga = reader.ReadLine()
        End While
        reader.Close()

        Console.ReadLine()


        tabella = "totali"
        ' One totals row per document, built from the first-pass sum rather than from the line
        ' totals above. Example: a sum of 100 gives TotImponibile 100, TotImposta 22, and
        ' TotDocumento and TotaPagare 122. The V and E columns are equal because Cambio is 1.
        valore = "INSERT INTO [dbo].[DOTotali] "
        valore = valore & " ([Id_DoTes] "
        valore = valore & " ,[Cambio] "
        valore = valore & " ,[AbbuonoV] "
        valore = valore & ",[AccontoV] "
        valore = valore & ",[AccontoE] "
        valore = valore & ",[TotImponibileV] "
        valore = valore & ",[TotImponibileE] "
        valore = valore & ",[TotImpostaV] "
        valore = valore & ",[TotImpostaE] "
        valore = valore & ",[TotDocumentoV] "
        valore = valore & ",[TotDocumentoE] "
        valore = valore & ",[TotMerceLordoV] "
        valore = valore & ",[TotMerceNettoV] "
        valore = valore & ",[TotEsenteV] "
        valore = valore & ",[TotEsenteE] "
        valore = valore & ",[TotSpese_TV] "
        valore = valore & ",[TotSpese_NV] "
        valore = valore & ",[TotSpese_MV] "
        valore = valore & ",[TotSpese_BV] "

        valore = valore & ",[TotSpese_AV] "
        valore = valore & ",[TotSpese_VV] "
        valore = valore & ",[TotSpese_ZV] "
        valore = valore & ",[TotSpese_RV] "
        valore = valore & ",[TotScontoV] "
        valore = valore & ",[TotScontoE] "
        valore = valore & ",[TotOmaggio_MV] "
        valore = valore & ",[TotOmaggio_ME] "
        valore = valore & ",[TotOmaggio_IV] "
        valore = valore & ",[TotOmaggio_IE] "
        valore = valore & ",[TotaPagareV] "
        valore = valore & ",[TotaPagareE] "
        valore = valore & ",[TotProvvigione_1V] "
        valore = valore & ",[TotProvvigione_2V] "
        valore = valore & ",[RA_ImportoV] "
        valore = valore & ",[RA_ImportoE] "
        valore = valore & ",[TotImpostaRCV] "
        valore = valore & ",[TotImpostaRCE]) "
        valore = valore & " VALUES "
        valore = valore & "(" & ultiddo & ""
        valore = valore & ",1"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        impostadadet = (importoivainclusa)

        valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""
        valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""

        ' The tax is 22% of the taxable amount; the document total is the two together.
        totimposta = impostadadet * 22 / 100

        valore = valore & "," & Replace(Replace(totimposta, ".", ""), ",", ".") & ""
        valore = valore & "," & Replace(Replace(totimposta, ".", ""), ",", ".") & ""
        impostadadet = (importoivainclusa)

        valore = valore & "," & Replace(Replace(impostadadet + totimposta, ".", ""), ",", ".") & ""
        valore = valore & "," & Replace(Replace(impostadadet + totimposta, ".", ""), ",", ".") & ""
        ' The merchandise totals are the lines' amounts, without the tax.
        impostadadet = (importoivainclusa)
        valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""
        valore = valore & "," & Replace(Replace(impostadadet, ".", ""), ",", ".") & ""

        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        impostadadet = (importoivainclusa)

        valore = valore & "," & Replace(Replace(impostadadet + totimposta, ".", ""), ",", ".") & ""
        valore = valore & "," & Replace(Replace(impostadadet + totimposta, ".", ""), ",", ".") & ""
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0"
        valore = valore & ",0)"

        If connessione3.State = ConnectionState.Closed Then
            connessionedati(3)
        End If

        ' This INSERT has no SELECT, so ExecuteScalar returns Nothing and Convert.ToInt32 turns
        ' that into 0.
        cmd = New SqlClient.SqlCommand(valore, connessione3)

        ultID = Convert.ToInt32(cmd.ExecuteScalar())

        If connessione5.State = ConnectionState.Open Then
            connessione5.Close()
        End If

        ' impostadadoc4 is set to 22 here, so the DOIva row is always written with code '22' and
        ' rate 22.0.
        impostadadoc4 = 22
        If impostadadoc4 <> 0 Then
            tabella = "iva"
            valore = " INSERT INTO dbo.DOIva"
            valore = valore & " (Id_DOTes"
            valore = valore & ",Cd_Aliquota"
            valore = valore & ",Aliquota"
            valore = valore & ",Cambio"
            valore = valore & ",ImponibileV"
            valore = valore & ",ImpostaV"
            valore = valore & ",Omaggio"
            valore = valore & ",Cd_CGConto)"
            valore = valore & " VALUES "
            valore = valore & "(" & ultiddo & ""
            valore = valore & ",'22'"
            valore = valore & ",'22.0'"
            valore = valore & ",1"
            impostadadet = (importoivainclusa)

            ' Imponibile and imposta are rounded to two decimals by Format before the separator
            ' swap: 1234,567 formats as 1.234,57 and is written as 1234.57.
            valore = valore & "," & Replace(Replace(Format(impostadadet, "#,##0.00"), ".", ""), ",", ".") & ""

            totimposta = impostadadet * 22 / 100
            valore = valore & "," & Replace(Replace(Format(totimposta, "#,##0.00"), ".", ""), ",", ".") & ""
            valore = valore & ",1"
            valore = valore & ",NULL)"
            If connessione3.State = ConnectionState.Closed Then
                connessionedati(3)
            End If
            cmd = New SqlClient.SqlCommand(valore, connessione3)
            ultID = Convert.ToInt32(cmd.ExecuteScalar())
        End If


        ' righedoc keeps the ROW count of the imported file after importdoc returns.
        righedoc = numerorigadoc


        Application.DoEvents()

        cmd.Dispose()
300:    Me.Cursor = Cursors.Default

        ' Both the normal end and the jumps to 300 arrive here. importdoc is never assigned a
        ' value, so the function returns Nothing.
        Return importdoc

    End Function

    ''' <summary>
    ''' Opens one shared connection chosen by number. Only 1, 3 and 6 are handled; any other index
    ''' opens nothing and returns False. Opening a connection that is already open throws and ends
    ''' the application, so callers check for Closed first.
    ''' </summary>
    Public Function connessionedati(ByVal index As String) As Boolean
        connessionedati = False
        ' A missing server or database name, or any failure while opening, shows a message and
        ' ends the program with End. A caller therefore never sees False after an attempted open.
        If nomearchivio <> "" And serverarca <> "" Then
            Try
                'Imposto la stringa di connessione principale
                Dim strconnessione As String = "server=" & serverarca & _
                                   ";database=" & nomearchivio & _
                                    ";uid=" & utentearca & _
                                    ";pwd=" & passwordarca & _
                                    ";Connection timeout = 0; "
                ' Connection timeout = 0 makes Open wait without limit. The string is kept in
                ' stringaconnessione, which importdoc checks before writing a header.
                stringaconnessione = strconnessione
                ' index is a String compared with numbers, so VB's implicit conversion makes '1'
                ' match 1.
                If index = 1 Then
                    connessione.ConnectionString = strconnessione
                    connessione.Open()
                    connessionedati = True
                End If
                If index = 3 Then
                    connessione3.ConnectionString = strconnessione
                    connessione3.Open()
                    connessionedati = True
                End If

                If index = 6 Then
                    connessione6.ConnectionString = strconnessione
                    connessione6.Open()
                    connessionedati = True
                End If

            Catch ex As System.Exception
                MessageBox.Show("Attenzione! Si è verificata" & _
                                   " un'eccezione, l'applicazione verra chiusa: " & vbCrLf & vbCrLf & _
                                   ex.ToString, "Errore", _
                                   MessageBoxButtons.OK, _
                                   MessageBoxIcon.Error)
                End
            End Try
        Else
            MessageBox.Show("Configurazione server mancante. L'applicazione verrà chiusa", "Attenzione", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End
        End If

    End Function

    ''' <summary>
    ''' The chosen path goes into txtnomefile, but importxls runs in every case, so cancelling the
    ''' dialog reloads whatever path was already there. Any exception escaping the dialog or the
    ''' import is ignored.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim OpenFileDialog1 As New OpenFileDialog()
        Try
            OpenFileDialog1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            OpenFileDialog1.Filter = "All Files (*.*)|*.*|Excel files (*.xlsx|*.xlsx|Xls file (*.xls)|*.xls"

            If OpenFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Dim pathFiles As String = OpenFileDialog1.FileName
                Dim Filename As String = IO.Path.GetFileName(pathFiles)
                txtfile.Text = Filename
                txtnomefile.Text = pathFiles

            End If

            importxls()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Works through Tariffario\*.csv one file at a time. Each file found is offered for import and
    ''' then moved to storico whether or not the user accepted. The next Dir therefore finds a
    ''' different file, and the loop ends once no CSV is left.
    ''' </summary>
    Sub controllo_cartella()
        Dim nfile As String
        Dim avanti As Boolean = True
        While avanti
            If FileSystem.Dir(localpath & "*.csv") <> "" Then
                ' Dir with a pattern starts a new search on each call and returns the first match,
                ' so both calls yield the same name.
                nfile = FileSystem.Dir(localpath & "*.csv")
                Dim nome As String = localpath & nfile
                txtnomefile.Text = nome
                txtfile.Text = nfile

                ' On Yes, leggifile loads the file into the grid and importadati imports it. Each
                ' Sleep blocks the UI thread for two seconds.
                If MsgBox("TROVATO FILE " & nfile, MsgBoxStyle.YesNo, "IMPORTO") = MsgBoxResult.Yes Then
                    Me.Cursor = Cursors.WaitCursor

                    Label7.BackColor = Color.White
                    Label7.ForeColor = Color.Blue
                    Label7.Text = "Importazione dati in griglia attendere...."

                    System.Threading.Thread.Sleep(2000)


                    leggifile()

                    Label7.BackColor = Color.Blue
                    Label7.ForeColor = Color.White
                    Label7.Text = "Inizio importazione in ARCA Attendere!!!!"

                    Application.DoEvents()
                    System.Threading.Thread.Sleep(2000)
                    importadati()
                    Me.Cursor = Cursors.Default

                End If
                'sposto il file nello storico
                If System.IO.File.Exists(Replace(txtnomefile.Text, txtfile.Text, "") & "storico\" & txtfile.Text) Then
                    ' An older copy in storico is deleted first because MoveFile without the
                    ' overwrite flag throws when the target already exists.
                    FileSystem.Kill(Replace(txtnomefile.Text, txtfile.Text, "") & "storico\" & txtfile.Text)
                End If

                System.Threading.Thread.Sleep(3000)
                ' The folder is found by removing the file name from the full path:
                ' '...\Tariffario\ord.csv' minus 'ord.csv' leaves '...\Tariffario\', then
                ' 'storico\ord.csv' is appended. storico must already exist; listaFile creates it.
                My.Computer.FileSystem.MoveFile(txtnomefile.Text, Replace(txtnomefile.Text, txtfile.Text, "") & "storico\" & txtfile.Text)


            Else
                avanti = False
            End If

        End While


    End Sub
    ''' <summary>
    ''' Makes sure connections 1 and 3 are open, then calls importdoc once for the file. The index 2
    ''' request opens nothing, because connessionedati ignores that number.
    ''' </summary>
    Sub importadati()
        Dim newr As String
        Dim cmd2 As New SqlClient.SqlCommand
        Dim ct As Integer = 0

        If connessione.State = ConnectionState.Closed Then
            connessionedati(1)
        End If
        If connessione2.State = ConnectionState.Closed Then
            connessionedati(2)
        End If
        If connessione3.State = ConnectionState.Closed Then
            connessionedati(3)
        End If

        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()


        Dim iRowIndex As Integer
        For iRowIndex = 0 To dgv.Rows.Count - 1

            Label7.Text = "IMPORTO DOCUMENTI"
            Application.DoEvents()
            Application.DoEvents()
            cmd2.Dispose()
            newr = ""
            righedoc = 0
            ' Empty cells and rows whose first nine characters are MATRICOLA, in any case, are
            ' skipped. VB treats a Nothing cell value as equal to "", so rows with no value are
            ' skipped as well.
            If dgv(0, iRowIndex).Value <> "" And UCase(Mid(dgv(0, iRowIndex).Value, 1, 9)) <> "MATRICOLA" Then
                ulttig = iRowIndex
                ' importdoc takes its input from txtnomefile; the row index passed here does not
                ' select which data is imported.
                importdoc(iRowIndex)
                ' importdoc reads the whole file as one document, so the file is done.
                Exit For


            Else
                newr = ""

            End If
            Application.DoEvents()

            ' After a skipped row, ulttig is raised to at least 1.
            If ulttig = 0 Then
                ulttig = 1
            End If

        Next
        cmd2.Dispose()
        Me.Cursor = Cursors.Default

        ' Shown once per file, after importdoc returns or when no row qualified.
        MsgBox("Terminato")


    End Sub

    ''' <summary>
    ''' Clears the grid and copies each line of the file in txtnomefile, trimmed, into column 0;
    ''' importadati then inspects these rows. The grid is refreshed after every line, so loading is
    ''' visible but slows on large files.
    ''' </summary>
    Private Sub leggifile()

        Dim nomef As String
        Dim reader As StreamReader
        Dim riga As String

        nomef = txtnomefile.Text
        reader = New StreamReader(nomef)

        riga = reader.ReadLine()


        Dim contariga As Int16 = 0
        dgv.Rows.Clear()

        While riga IsNot Nothing
            Console.WriteLine(riga)
            contariga = contariga + 1
            Application.DoEvents()
            dgv.Rows.Add(New Object() {Trim(riga)})
            dgv.Refresh()
            riga = reader.ReadLine()
        End While
        reader.Close()
        Console.ReadLine()


    End Sub


    ''' <summary>
    ''' Builds one MGMov insert for warehouse '00001' with causale '003' and ScaV 1, the other
    ''' counters 0. Quantita comes from valoreiva and Valore from importo; the new identity is read
    ''' through SCOPE_IDENTITY.
    ''' </summary>
    Private Sub movmag()
        Dim val As String
        Dim tabella As String
        Dim valoreiva As Double
        Dim cella As String
        Dim cmdmov As SqlClient.SqlCommand
        Dim idmov1 As Integer = 0
        cella = ""
        Dim ultID, idmov As Long
        Dim datamov As String
        Dim codart As String = ""

        valoreiva = Replace(CStr(cella(21)), ".", ",")
        tabella = "movmag"

        val = " INSERT INTO [dbo].[MGMov] "
        val = val & " ([DataMov] "
        val = val & " ,[Id_DoRig] "
        val = val & " ,[Cd_MGEsercizio]"
        val = val & " ,[Cd_AR] "
        val = val & ",[Cd_MG] "
        val = val & ",[PartenzaArrivo] "
        val = val & ",[PadreComponente] "
        val = val & ",[EsplosioneDB] "
        val = val & ",[Quantita] "
        val = val & ",[Valore] "
        val = val & ",[Cd_MGCausale] "
        val = val & ",[Ini] "
        val = val & ",[Ret] "
        val = val & ",[CarA] "
        val = val & ",[CarP] "
        val = val & ",[CarT] "
        val = val & ",[ScaV] "
        val = val & ",[ScaP] "
        val = val & " ,[ScaT]) "
        val = val & " VALUES "
        val = val & " ("
        ' DataMov goes through CONVERT style 102 and Cd_MGEsercizio takes its first four
        ' characters, so datamov is expected as yyyy-MM-dd like the document date in importdoc.
        val = val & "CONVERT(DATETIME,'" & datamov & "',102)"
        val = val & " ," & idmov
        val = val & ",'" & Mid(datamov, 1, 4) & "'"
        ' The article code is written inline with commas turned into underscores and single quotes
        ' doubled.
        val = val & ",'" & Replace(Replace(Trim(codart), ",", "_"), "'", "''") & "'"
        val = val & ",'00001'"
        val = val & ",'P'"
        val = val & ",'P' "
        val = val & ",0 "
        val = val & "," & valoreiva & ""
        Dim importo As Double
        val = val & "," & Replace(Replace(importo, ".", ""), ",", ".") & ""
        val = val & ",'003' "
        val = val & ",0 "
        val = val & ",0 "
        val = val & ",0 "
        val = val & ",0 "
        val = val & ",0 "
        val = val & ",1 "
        val = val & ",0 "
        val = val & " ,0) "
        val = val & ";Select SCOPE_IDENTITY() As ultid"
        If connessione3.State = ConnectionState.Closed Then
            connessionedati(3)
        End If
        cmdmov = New SqlClient.SqlCommand(val, connessione3)


        idmov1 = Convert.ToInt32(cmdmov.ExecuteScalar())
        ultID = idmov1
    End Sub


    ''' <summary>
    ''' Loads the sheet named NomeFoglio from the workbook in txtnomefile through the ACE OLE DB
    ''' 12.0 provider and binds it to the grid, replacing what leggifile put there. Fill opens and
    ''' closes the connection itself; errors are shown in a message box.
    ''' </summary>
    Private Sub importxls()
        Dim percorso As String
        Dim oleCn As OleDbConnection = Nothing

        Dim oleDa As OleDbDataAdapter
        Dim oleDs As DataSet


        Label5.Text = "AGGIORNAMENTO IN CORSO ATTENDERE"
        Try

            percorso = txtnomefile.Text
            oleCn = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source = " & percorso & ";Extended Properties=Excel 12.0;")
            oleDa = New OleDbDataAdapter("select * from [NomeFoglio$]", oleCn)
            oleDs = New DataSet
            oleDa.Fill(oleDs, "[NomeFoglio$]")
            dgv.DataSource = oleDs
            dgv.DataMember = "[NomeFoglio$]"
            oleCn.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
            oleCn.Close()
        End Try


    End Sub


    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub
End Class
