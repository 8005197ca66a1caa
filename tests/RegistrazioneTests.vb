Imports System.IO
Imports System.Net
Imports Configurazioni
Imports Xunit

''' <summary>
''' Test helper: the stand-ins of the vendor's hosts (stubs/web, started on a free port of 127.0.0.1
''' with the release text given) and of the browser (stubs/bin/xdg-open, put first on PATH, with an
''' empty log). The web requests of this process go through it until Dispose, and after that to its
''' closed port, so that no request leaves the machine.
''' </summary>
Public Class SitoFinto
    Implements IDisposable

    ''' <summary>
    ''' Found once per run by CercaRadice; the path of the web program and stubs/bin are both built
    ''' on it.
    ''' </summary>
    Public Shared ReadOnly Radice As String = CercaRadice()
    ''' <summary>
    ''' The log the browser program writes; New deletes it and PagineAperte reads it.
    ''' </summary>
    Public Shared ReadOnly LogBrowser As String = Environment.GetEnvironmentVariable("HOME") & "/xdg-open.log"
    ''' <summary>One line per request answered: "METHOD url -> status".</summary>
    Public ReadOnly Richieste As New List(Of String)
    Private ReadOnly Processo As Process

    Public Sub New(Rilascio As String)
        ' Port 0 lets the system pick a free loopback port; the listener is stopped at once so the
        ' web process can bind that port.
        Dim Libera As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Libera.Start()
        Dim Porta As Integer = CType(Libera.LocalEndpoint, IPEndPoint).Port
        Libera.Stop()
        Dim Pronto As New Threading.ManualResetEventSlim
        ' Run under mono with the root, the port and the release as arguments; standard output is
        ' redirected to learn when the process is up and which requests it answered.
        Processo = New Process With {.StartInfo = New ProcessStartInfo("mono", String.Format("""{0}/stubs/web/bin/Debug/net48/Web.exe"" {1} {2}", Radice, Porta, Rilascio)) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        ' Runs on a pool thread, hence the SyncLock, which every reader of Richieste must take
        ' too; only lines with " -> " are requests, but any line, the first included, releases
        ' Pronto.
        AddHandler Processo.OutputDataReceived, Sub(s, e)
                                                   If e.Data Is Nothing Then Return
                                                   If e.Data.Contains(" -> ") Then
                                                       SyncLock Richieste
                                                           Richieste.Add(e.Data)
                                                       End SyncLock
                                                   End If
                                                   Pronto.Set()
                                               End Sub
        Processo.Start()
        Processo.BeginOutputReadLine()
        ' Waits up to 20 s for the first line of output, so the test fails rather than hangs.
        Assert.True(Pronto.Wait(20000), "stubs/web did not start")

        Dim Proxy As String = "http://127.0.0.1:" & Porta
        ' Both settings are needed: http_proxy for programs that read the environment,
        ' DefaultWebProxy for WebRequest calls in this process.
        Environment.SetEnvironmentVariable("http_proxy", Proxy)
        WebRequest.DefaultWebProxy = New WebProxy(Proxy)
        ' Prepended only once, so several SitoFinto in one run do not keep lengthening PATH; the
        ' xdg-open there is found before any other.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Radice & "/stubs/bin:") Then
            Environment.SetEnvironmentVariable("PATH", Radice & "/stubs/bin:" & Environment.GetEnvironmentVariable("PATH"))
        End If
        ' A fresh log, so PagineAperte reports only the pages opened since this instance began.
        File.Delete(LogBrowser)
    End Sub

    ''' <summary>The pages opened in the browser, waiting a few seconds for the first one.</summary>
    Public Shared Function PagineAperte() As String()
        ' Polls up to 50 × 100 ms = 5 s for the log to appear, then waits 200 ms more so lines
        ' written just after are included; with no log the result is an empty array.
        For i As Integer = 1 To 50
            If File.Exists(LogBrowser) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Threading.Thread.Sleep(200)
        Return If(File.Exists(LogBrowser), File.ReadAllLines(LogBrowser), New String() {})
    End Function

    Private Shared Function CercaRadice() As String
        Dim Cartella As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up one folder at a time to the one holding Spese.sln; the trailing "/" is trimmed
        ' because GetDirectoryName("/r/tests/") gives "/r/tests", not "/r".
        Do Until File.Exists(Path.Combine(Cartella, "Spese.sln"))
            Cartella = Path.GetDirectoryName(Cartella.TrimEnd("/"c))
        Loop
        Return Cartella.TrimEnd("/"c)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill and then WaitForExit, so the process and its port are gone before the next test
        ' starts a new instance.
        Processo.Kill()
        Processo.WaitForExit()
        Processo.Dispose()
    End Sub

End Class

Public Class RegistrazioneTests

    Private Const Mail As String = "mario.rossi@example.it"

    ''' <summary>
    ''' A new installation: the licence check runs with its dialogs closed, as in OpzioniTests.
    ''' </summary>
    Private Shared Function NuovaInstallazione() As ConfigurazioniSoftware
        Dim cfg As ConfigurazioniSoftware = ConfigurazioniTests.NuovaConfigurazione()
        Using New ChiudiDialoghi()
            Call New Licenza With {.ConfigurazioniSoftware = cfg}.ControllaLicenza()
        End Using
        Return cfg
    End Function

    ''' <summary>The form as the launcher opens it.</summary>
    Private Shared Function Apri(cfg As ConfigurazioniSoftware) As Registrazione.Registrazione
        Dim frm As New Registrazione.Registrazione With {.ConfigurazioniSoftware = cfg, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = cfg}}
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Sub Compila(frm As Registrazione.Registrazione, Cognome As String)
        ' Every field is filled with valid values and only the surname varies, so each test can
        ' break one rule at a time.
        Dim Valori As New Dictionary(Of String, String) From {{"txtCognome", Cognome}, {"txtNome", "Mario"}, {"txtCodiceFiscale", "RSSMRA80A01H501U"},
            {"txtIndirizzo", "Via Roma 1"}, {"txtCap", "00100"}, {"txtCitta", "Roma"}, {"txtProvincia", "RM"}, {"txtNazione", "Italia"}, {"txtMail", Mail}}
        For Each Voce As KeyValuePair(Of String, String) In Valori
            ArchiviTests.Campo(Of MyTextBox)(frm, Voce.Key).Text = Voce.Value
        Next
    End Sub

    Private Shared Function FileDati(cfg As ConfigurazioniSoftware) As String()
        ' Names are sorted, so two listings compare with Assert.Equal whatever order the folder
        ' returns them in.
        Return Directory.GetFiles(cfg.MainDirectory).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
    End Function

    <Fact>
    Public Sub InviaWithoutSurnameOrCompanyShowsItsMessageAndWritesNothing()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        Dim Prima As String() = FileDati(cfg)
        Using frm As Registrazione.Registrazione = Apri(cfg), d As New ChiudiDialoghi()
            Compila(frm, "")
            ArchiviTests.Campo(Of MyButton)(frm, "btnInvia").PerformClick()
            ' An empty surname gives one message, texts 106 and 107 on two lines, and no file is
            ' added to or removed from MainDirectory.
            Assert.Equal({cfg.DescrizioniInLingua(106) & Environment.NewLine & cfg.DescrizioniInLingua(107)}, d.Messaggi)
        End Using
        Assert.Equal(Prima, FileDati(cfg))
    End Sub

    <Fact>
    Public Sub InviaWithAMalformedMailShowsTheMailMessage()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        Using frm As Registrazione.Registrazione = Apri(cfg), d As New ChiudiDialoghi()
            Compila(frm, "Rossi")
            ' An address without "@", which Invia refuses with text 104 before any user file is
            ' written.
            ArchiviTests.Campo(Of MyTextBox)(frm, "txtMail").Text = "mario.rossi"
            ArchiviTests.Campo(Of MyButton)(frm, "btnInvia").PerformClick()
            Assert.Equal({cfg.DescrizioniInLingua(104)}, d.Messaggi)
        End Using
        Assert.False(File.Exists(cfg.FileUtente))
    End Sub

    <Fact>
    Public Sub InviaWritesTheUserAndTheRequestAndOpensTheRequestPage()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        Dim Prima As String() = FileDati(cfg)
        ' The web process serves release 6.4, and opened pages land in the log instead of a
        ' browser.
        Using web As New SitoFinto("6.4"), frm As Registrazione.Registrazione = Apri(cfg), d As New ChiudiDialoghi()
            Compila(frm, "Rossi")
            ArchiviTests.Campo(Of MyButton)(frm, "btnInvia").PerformClick()
            Assert.Empty(d.Messaggi)
            Dim Pagine As String() = SitoFinto.PagineAperte()
            Assert.Single(Pagine)
            ' The single page opened carries the mail as an escaped email parameter.
            Assert.Contains("email=" & Uri.EscapeDataString(Mail), Pagine(0))
        End Using
        ' Exactly two new files: the user file and a request file, which must hold one row of 21
        ' columns.
        Dim Nuovi As String() = FileDati(cfg).Except(Prima).ToArray
        Assert.Equal(2, Nuovi.Length)
        Assert.Contains(Path.GetFileName(cfg.FileUtente), Nuovi)
        Dim Utente As New DataSet
        Utente.ReadXml(cfg.FileUtente)
        Assert.Equal(Mail, Utente.Tables(0).Rows(0)("Mail"))
        Dim Richiesta As New DataSet
        Richiesta.ReadXml(Path.Combine(cfg.MainDirectory, Nuovi.Single(Function(f) f <> Path.GetFileName(cfg.FileUtente))))
        Assert.Equal(21, Richiesta.Tables(0).Columns.Count)
        Assert.Equal(1, Richiesta.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub RegistraWithAWrongKeyIsRefusedAlsoByTheLicenceHost()
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        ' A user with surname and mail is written to disk before the form opens.
        With cfg.CurrentUser
            .Cognome = "Rossi"
            .Mail = Mail
            .Write()
        End With
        Using web As New SitoFinto("6.4"), frm As Registrazione.Registrazione = Apri(cfg), d As New ChiudiDialoghi()
            ' Digits: never a key, whose characters are all letters.
            ArchiviTests.Campo(Of MyTextBox)(frm, "txtRegistrazione").Text = "0123456789"
            ArchiviTests.Campo(Of MyButton)(frm, "btnRegistra").PerformClick()
            Assert.Equal({cfg.DescrizioniInLingua(117)}, d.Messaggi)
            ' A refused key is cleared from the box, and the request to /assistenza.php must have
            ' been answered 403.
            Assert.Equal("", ArchiviTests.Campo(Of MyTextBox)(frm, "txtRegistrazione").Text)
            ' The same lock the output handler takes, since it may still be adding lines.
            SyncLock web.Richieste
                Assert.Contains(web.Richieste, Function(r) r.Contains("/assistenza.php") AndAlso r.EndsWith("-> 403"))
            End SyncLock
        End Using
        Assert.False(File.Exists(cfg.FileLicenza))
        Assert.Equal("", cfg.CurrentUser.License.RegistrationKey)
    End Sub

    <Theory>
    <InlineData("6.5", True)>
    <InlineData("6.4", False)>
    Public Sub UpdateCheckOpensTheUpdatePageOnlyForAnotherRelease(Rilascio As String, Aggiorna As Boolean)
        Dim cfg As ConfigurazioniSoftware = NuovaInstallazione()
        cfg.CurrentOptions.LinguaUtente = "ENGLISH"
        ' Guards the premise: the installed release is 6.4, so only the 6.5 row serves a different
        ' release.
        Assert.Equal("6.4", cfg.Constants.Application.Release)
        ' ChiudiDialoghi gets DialogResult.Yes, which the 6.5 case relies on for the update page
        ' to open.
        Using web As New SitoFinto(Rilascio), d As New ChiudiDialoghi(DialogResult.Yes)
            Call New SoftwareUpdate With {.ConfigurazioniSoftware = cfg}.CheckForNewUpdates()
            If Aggiorna Then
                ' Two messages, each made of two texts joined by a line break.
                Assert.Equal({cfg.DescrizioniInLingua(137) & Environment.NewLine & cfg.DescrizioniInLingua(138),
                              cfg.DescrizioniInLingua(135) & Environment.NewLine & cfg.DescrizioniInLingua(136)}, d.Messaggi)
                ' The page opened names the step from 6.4 to 6.5 in Rel and has an empty Email.
                Assert.Equal({"http://www.vendor.example/update.php?p=" & cfg.Constants.Application.NomeSoftware & "&Email=&Rel=6.4to6.5"}, SitoFinto.PagineAperte())
            Else
                Assert.Empty(d.Messaggi)
                ' With the same release no page is opened, so the log is never created.
                Assert.False(File.Exists(SitoFinto.LogBrowser))
            End If
        End Using
    End Sub

End Class
