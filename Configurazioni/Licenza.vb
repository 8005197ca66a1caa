Imports FunzioniComuni
Imports System.Text

''' <summary>
''' Decides at startup whether the current user runs licensed, in trial or disabled, and builds an
''' encrypted activation-request file. ControllaLicenza first moves older or side files onto the
''' trial and license files and reads both. It then either starts a new trial, verifies a stored
''' registration key through TestaLicenza, or falls back to TestaLicenzaTrial. TestaLicenza
''' recomputes a 10-letter key from the user's mail and installation date and may accept the user
''' after a web assistance check, while TestaLicenzaTrial applies the clock-rollback and expiry
''' rules. Dates are stored as digit strings by DataToControlString and read back by
''' ControlStringToData with the same TipoCampoControl. GeneraChiaveLicenzaTest encrypts user and
''' machine data with a fresh key and IV kept in instance fields, writes it as XML and returns a
''' request code.
''' </summary>
Public Class Licenza

#Region "Enumerazioni"

    ''' <summary>
    ''' Selects the digit layout used by DataToControlString and ControlStringToData; each value has
    ''' its own field order and offsets, and DataControlloAssistenza is served by their final Else
    ''' branch.
    ''' </summary>
    Public Enum TipoCampoControl
        DataAttivazione = 1
        DataCorrente = 2
        DataRichiesta = 3
        DataControlloWeb = 4
        DataControlloAssistenza = 5
    End Enum

#End Region

#Region "Variabili"

    ''' <summary>
    ''' Every method reads user data, file paths, constants and texts through this object, so it
    ''' must be assigned before any call; nothing here checks it for Nothing.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private ReadOnly FunzioniWeb As New GestioneWeb
    ''' <summary>
    ''' Set at the end of every TestaLicenza call, so the web assistance fallback there is tried at
    ''' most once per instance, on the first call only.
    ''' </summary>
    Private HasTestedLicenza As Boolean = False

    ''' <summary>
    ''' Shared by all instances; GeneraChiaveLicenzaTest generates a new key and IV on it, and
    ''' CriptaStringa builds its encryptors from it.
    ''' </summary>
    Private Shared myRijndael As New System.Security.Cryptography.RijndaelManaged
    ''' <summary>
    ''' Filled by GeneraChiaveLicenzaTest just before the fields are encrypted; CriptaStringa uses
    ''' these instance copies, so it depends on them being set first.
    ''' </summary>
    Private key() As Byte
    Private IV() As Byte

#End Region

#Region "Proprietà"

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get

        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

#End Region

#Region "Metodi"
    ''' <summary>
    ''' Runs the whole startup check and, where an outcome is decided, leaves it in
    ''' CurrentUser.Trial.Validita; file migration comes first so the Read calls below see the moved
    ''' data.
    ''' </summary>
    Public Sub ControllaLicenza()
        ' An old trial file is copied over the current trial file only when a license file also
        ' exists; in both cases the old file is deleted, so this step runs once.
        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileTrial_Old) Then
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileLicenza) Then
                System.IO.File.Copy(ConfigurazioniSoftware.FileTrial_Old, ConfigurazioniSoftware.FileTrial, True)
            End If
            FunzioniFiles.File.Delete(ConfigurazioniSoftware.FileTrial_Old)
        End If

        ' A file with this fixed name in the user's local application data folder, when present,
        ' overwrites the trial file and is then removed.
        If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\bpwqafegrm.dll") Then
            System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\bpwqafegrm.dll", ConfigurazioniSoftware.FileTrial, True)
            FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\bpwqafegrm.dll")
        End If

        ' Same handling for a second fixed-name file, which overwrites the license file instead.
        If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\tfpewtrw.dll") Then
            System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\tfpewtrw.dll", ConfigurazioniSoftware.FileLicenza, True)
            FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\tfpewtrw.dll")
        End If
        With ConfigurazioniSoftware.CurrentUser
            .Trial.Read()
            .License.Read()
            ' Taken when the user has no data or no license data; only if trial data is also
            ' missing is a new trial started, otherwise the existing trial is evaluated.
            If Not .HasData OrElse Not .License.HasData Then
                'Nuovo utente
                If Not .Trial.HasData Then
                    With .Trial
                        ' Installation and last-access times use two different layouts, and every
                        ' later read must pass the matching TipoCampoControl.
                        .DataInstallazione = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataAttivazione)
                        .DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
                        ' Any value other than 1 lets TestaLicenzaTrial proceed; 1 is what it
                        ' writes when the clock goes backwards.
                        .ControlloTrial = 2
                        .Write()

                        ' Assigned after Write; the full trial period is granted because no days
                        ' have elapsed yet.
                        .GiorniUtilizzoResiduo = ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial
                        .Validita = ControlloTrialResult.TrialMode
                    End With
                Else
                    'Utente Trial
                    TestaLicenzaTrial(.Trial)
                End If
            Else
                'la chiave per questo utente è già stata inserita
                If .License.RegistrationKey.Length > 0 Then
                    'Test della licenza.
                    If TestaLicenza(.License.RegistrationKey) Then
                        ' Reached only when the stored key equals the recomputed one or the web
                        ' fallback in TestaLicenza accepted the user.
                        .Trial.Validita = ControlloTrialResult.Licensed
                    Else
                        ' A stored key that does not match falls back to the trial rules instead
                        ' of disabling the user.
                        TestaLicenzaTrial(.Trial)
                    End If
                Else
                    'deve essere in trial
                    TestaLicenzaTrial(.Trial)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds an uppercase control key from CurrentUser.Mail and the parts of the installation date
    ''' in fixed stages, then compares it with ChiaveUtente by exact, case-sensitive string
    ''' equality. Each stage turns a computed number into a letter only when it falls in 65–90 or
    ''' 97–122, and the letter is then uppercased.
    ''' </summary>
    Public Function TestaLicenza(ChiaveUtente As String) As Boolean
        'Calcolo della chiave di controllo.
        Dim Mail As String = ConfigurazioniSoftware.CurrentUser.Mail
        ' Requires DataInstallazione to be in the DataAttivazione layout; any other layout gives
        ' wrong numbers or an exception from Parse or the DateTime constructor.
        Dim Data As Date = ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, TipoCampoControl.DataAttivazione)

        Dim ChiaveControllo As New StringBuilder
        Dim Licenziata As Boolean = False
        Dim Carattere As String = String.Empty
        Dim CodiceCarattere As Integer = 0

        'Per scegliere i codici dei caratteri da usare generare una chiave di controllo, questi codici dovranno essere compresi nei range:
        'da 65 a 90 ovvero lettere maiuscole da A a Z.
        'da 97 a 122 ovvero lettere minuscole da a a z.

        'Chiave di controllo composta dalle lett. del nominativo e secondi.
        For i As Integer = 1 To Mail.Length - 2 'Occorre controllare che la 2° lettera non sia una chiocciola.
            ' AscW reads only the first character of the two-character substring. The division
            ' yields a Double that is rounded when stored into the Integer; a negative factor
            ' gives negative codes that never pass the range test. This stage stops at 6 letters.
            CodiceCarattere = Strings.AscW(Mail.Substring(i, 2)) * (Data.Second - (i * 3)) / 25
            If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                Carattere = Convert.ToChar(CodiceCarattere)
                ChiaveControllo.Append(Carattere.ToUpper)
                If ChiaveControllo.Length = 6 Then
                    Exit For
                End If
            End If
        Next

        ' The odd-index stage runs only if the first stage found fewer than 6 letters, and it also
        ' stops at 6.
        If ChiaveControllo.Length < 6 Then
            'Chiave di controllo composta dalle lett. dispari del nominativo e minuti.
            For i As Integer = 1 To Mail.Length - 1 Step 2
                ' Mixes minute and second of the installation time; i steps over indexes 1, 3, 5
                ' and so on.
                CodiceCarattere = Strings.AscW(Mail.Substring(i, 1)) * (Data.Minute + Data.Second - (i * 2)) / 11
                If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                    'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                    Carattere = Convert.ToChar(CodiceCarattere)
                    ChiaveControllo.Append(Carattere.ToUpper)
                    If ChiaveControllo.Length = 6 Then
                        Exit For
                    End If
                End If
            Next
        End If
        'Chiave di controllo composta dal giorno e mese di avvio.
        For i As Integer = 60 To 3 Step -3
            ' Example: for March, i runs 60, 57, …; 3×42 = 126 fails, then 3×39 = 117 passes and
            ' appends U. For January the largest product is 60, so this stage adds nothing.
            CodiceCarattere = Data.Month * i
            If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                Carattere = Convert.ToChar(CodiceCarattere)
                ChiaveControllo.Append(Carattere.ToUpper)
                Exit For
            End If
        Next

        'Chiave di controllo composta dall'anno di avvio.
        For i As Integer = 150 To 1200 Step 75
            ' Example: for year 2024, i = 150, 225 and 300 give about 237, 187 and 137, all out of
            ' range; i = 375 gives (2024 − 1500) / 6 ≈ 87 and appends W.
            CodiceCarattere = (Data.Year - (i * 4)) / 6
            If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                Carattere = Convert.ToChar(CodiceCarattere)
                ChiaveControllo.Append(Carattere.ToUpper)
                Exit For
            End If
        Next

        'Chiave di controllo composta dal giorno.
        For i As Integer = 1 To 100 Step 14
            ' i takes 1, 15, 29, … 99. Example: on day 20, i = 15 gives 20 × 225 / 65 ≈ 69 and
            ' appends E; on day 15 the values jump from 52 to 194, so no letter is added.
            CodiceCarattere = ((Data.Day * (i ^ 2)) / 65)
            If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                Carattere = Convert.ToChar(CodiceCarattere)
                ChiaveControllo.Append(Carattere.ToUpper)
                Exit For
            End If
        Next

        'Chiave di controllo composta dalle lett. del nominativo e ore.
        Do While ChiaveControllo.Length < 10
            ' Fills the key to exactly 10 characters. (2 × x) / 2 equals x, so each code is the
            ' character code shifted by Hour − 2i; every pass over Mail yields the same letters,
            ' and the Do loop repeats passes until the length is reached.
            For i As Integer = 1 To Mail.Length - 1
                CodiceCarattere = Strings.AscW(Mail.Substring(i, 1)) + ((2 * (Data.Hour - (i * 2))) / 2)
                If (CodiceCarattere >= 97 AndAlso CodiceCarattere <= 122) Or (CodiceCarattere >= 65 AndAlso CodiceCarattere <= 90) Then
                    'Carattere è composto da n lettere, si prendono il numero di lettere previsto dalla condizione.
                    Carattere = Convert.ToChar(CodiceCarattere)
                    ChiaveControllo.Append(Carattere.ToUpper)

                    ' Exit For ends only the current pass; the Do condition then sees length 10
                    ' and stops.
                    If ChiaveControllo.Length = 10 Then
                        Exit For
                    End If
                End If
            Next
        Loop

        ' At this point the key has exactly 10 characters, so an empty ChiaveUtente, as passed by
        ' TestaLicenzaTrial, never matches and only the web fallback can license that call.
        If ChiaveControllo.ToString = ChiaveUtente Then
            Licenziata = True
        Else
            'Testo la generazione di una chiave in caso di distribuzione su altro terminale.
            If Not HasTestedLicenza AndAlso FunzioniWeb.WebSiteIsAvailable() Then
                Dim VerificaAssistenza As AssistenzaSoftware = New AssistenzaSoftware With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
                If VerificaAssistenza.CheckHasAssistenza Then
                    With ConfigurazioniSoftware.CurrentUser
                        ' On success the recomputed key replaces the stored one and the check time
                        ' is recorded in the DataControlloWeb layout, so later calls match locally
                        ' while mail and installation date stay unchanged.
                        .License.DataUltimoTest = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataControlloWeb)
                        .License.RegistrationKey = ChiaveControllo.ToString
                        .License.Write()
                        ' ControlloTrial changes only in memory here; this method writes the
                        ' license data but not the trial data.
                        .Trial.ControlloTrial = 2
                        Licenziata = True
                    End With
                End If
            End If
        End If

        ' Set even after a local match, so a later call on the same instance skips the web
        ' fallback.
        HasTestedLicenza = True
        Return Licenziata
    End Function

    ''' <summary>
    ''' Applies the trial rules to TrialObject and returns 1 when the trial is still usable, 0
    ''' otherwise; ControllaLicenza ignores the return value and relies on Trial.Validita and the
    ''' messages shown. Validita is read and set on CurrentUser.Trial directly.
    ''' </summary>
    Private Function TestaLicenzaTrial(TrialObject As TrialClass) As Byte
        ' With a mail address, TestaLicenza is called with an empty key, which can succeed only
        ' through its web fallback.
        If ConfigurazioniSoftware.CurrentUser.Mail.Length > 0 Then
            If TestaLicenza(String.Empty) Then
                ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Licensed
            End If
        End If

        If Not ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Licensed Then
            ' When not licensed and 150 days have passed since installation, ControlloTrial is
            ' cleared and the installation date restarts at now, giving a fresh window that the
            ' Select below measures against. These changes are saved only by the Write calls in
            ' the Select branches.
            If DateAdd(DateInterval.Day, 150, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione)) <= Now.Date Then
                TrialObject.ControlloTrial = 0
                TrialObject.DataInstallazione = DataToControlString(Now, TipoCampoControl.DataAttivazione)
            End If
        End If

        ' A value of 1 blocks: the error message is shown and 0 returned without changing Validita
        ' or writing anything.
        If TrialObject.ControlloTrial = 1 Then
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(108) & Environment.NewLine & .DescrizioniInLingua(109) & Environment.NewLine & Environment.NewLine & .DescrizioniInLingua(110), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End With
            Return 0
        End If

        ' Cases are tested in order, so a clock at or before the last recorded access takes
        ' precedence over expiry.
        Select Case My.Computer.Clock.LocalTime
            ' A clock at or before DataUltimoAccesso sets ControlloTrial to 1 and writes it, so
            ' later starts hit the block above unless the 150-day reset clears the flag first.
            Case Is <= ControlStringToData(TrialObject.DataUltimoAccesso, TipoCampoControl.DataCorrente)
                TrialObject.ControlloTrial = 1
                TrialObject.Write()

                With ConfigurazioniSoftware
                    MessageBox.Show(.DescrizioniInLingua(108) & Environment.NewLine & .DescrizioniInLingua(109) & Environment.NewLine & Environment.NewLine & .DescrizioniInLingua(110), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End With
                Return 0
            ' Past the trial period: the access time is still updated and written, and the user is
            ' set to Disabled after a message.
            Case Is > DateAdd(DateInterval.Day, ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione))
                'proseguire in sola lettura
                TrialObject.DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
                TrialObject.Write()

                ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Disabled
                With ConfigurazioniSoftware
                    MessageBox.Show(.DescrizioniInLingua(111) & Environment.NewLine & Environment.NewLine & .DescrizioniInLingua(110), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End With
                Return 0
            Case Else
                TrialObject.DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
                ' Example: with a 30-day trial installed on 1 March and a run on 11 March,
                ' DateDiff from 11 March to 31 March gives 20 remaining days.
                TrialObject.GiorniUtilizzoResiduo = DateDiff(DateInterval.Day, Now.Date, DateAdd(DateInterval.Day, ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione)))
                TrialObject.Write()

                ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.TrialMode
                ' A file named fi.txt in MainDirectory is removed whenever the trial is found
                ' valid.
                If FunzioniFiles.File.TestaEsistenza(String.Format("{0}\fi.txt", ConfigurazioniSoftware.MainDirectory)) Then FunzioniFiles.File.Delete(String.Format("{0}\fi.txt", ConfigurazioniSoftware.MainDirectory))
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Encodes a date-time as a 14-digit string: each part gets a layout-specific offset that keeps
    ''' it at two digits, the year at four, and the parts are joined in a layout-specific order.
    ''' Example for DataAttivazione with 15 March 2024 10:05:07: 25, 28, 37, 45, 21 and 2252 give
    ''' 25283745212252.
    ''' </summary>
    Public Function DataToControlString(DataOra As DateTime, Campo As TipoCampoControl) As String
        Dim Result As String
        If Campo = TipoCampoControl.DataAttivazione Then
            Result = (DataOra.Second + 18).ToString & (DataOra.Month + 25).ToString & (DataOra.Minute + 32).ToString & (DataOra.Day + 30).ToString & (DataOra.Hour + 11).ToString & (DataOra.Year + 228).ToString
        ElseIf Campo = TipoCampoControl.DataCorrente Then
            Result = (DataOra.Month + 22).ToString & (DataOra.Second + 19).ToString & (DataOra.Hour + 54).ToString & (DataOra.Year + 297).ToString & (DataOra.Minute + 35).ToString & (DataOra.Day + 48).ToString
        ElseIf Campo = TipoCampoControl.DataControlloWeb Then
            Result = (DataOra.Second + 29).ToString & (DataOra.Month + 31).ToString & (DataOra.Year + 311).ToString & (DataOra.Minute + 12).ToString & (DataOra.Hour + 16).ToString & (DataOra.Day + 10).ToString
        ElseIf Campo = TipoCampoControl.DataRichiesta Then
            Result = (DataOra.Second + 33).ToString & (DataOra.Day + 25).ToString & (DataOra.Year + 212).ToString & (DataOra.Hour + 24).ToString & (DataOra.Month + 26).ToString & (DataOra.Minute + 30).ToString
        Else
            Result = (DataOra.Second + 31).ToString & (DataOra.Day + 21).ToString & (DataOra.Year + 200).ToString & (DataOra.Hour + 18).ToString & (DataOra.Month + 15).ToString & (DataOra.Minute + 30).ToString
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Inverts DataToControlString by cutting at fixed positions and subtracting the same offsets,
    ''' so it must get the same TipoCampoControl. Tracing 25283745212252: 2252 − 228 = 2024, 28 − 25
    ''' = 3, 45 − 30 = 15, and so on back to 10:05:07. A too-short string makes Substring throw;
    ''' non-numeric parts make Integer.Parse throw.
    ''' </summary>
    Public Function ControlStringToData(ControlString As String, Campo As TipoCampoControl) As DateTime
        Dim Appo As String = ControlString
        Dim Result As DateTime

        If Campo = TipoCampoControl.DataAttivazione Then
            Result = New DateTime(Integer.Parse(Appo.Substring(10, 4)) - 228,
                              Integer.Parse(Appo.Substring(2, 2)) - 25,
                              Integer.Parse(Appo.Substring(6, 2)) - 30,
                              Integer.Parse(Appo.Substring(8, 2)) - 11,
                              Integer.Parse(Appo.Substring(4, 2)) - 32,
                              Integer.Parse(Appo.Substring(0, 2)) - 18, New Globalization.GregorianCalendar)
        ElseIf Campo = TipoCampoControl.DataCorrente Then
            Result = New DateTime(Integer.Parse(Appo.Substring(6, 4)) - 297,
                              Integer.Parse(Appo.Substring(0, 2)) - 22,
                              Integer.Parse(Appo.Substring(12, 2)) - 48,
                              Integer.Parse(Appo.Substring(4, 2)) - 54,
                              Integer.Parse(Appo.Substring(10, 2)) - 35,
                              Integer.Parse(Appo.Substring(2, 2)) - 19, New Globalization.GregorianCalendar)
        ElseIf Campo = TipoCampoControl.DataControlloWeb Then
            Result = New DateTime(Integer.Parse(Appo.Substring(4, 4)) - 311,
                              Integer.Parse(Appo.Substring(2, 2)) - 31,
                              Integer.Parse(Appo.Substring(12, 2)) - 10,
                              Integer.Parse(Appo.Substring(10, 2)) - 16,
                              Integer.Parse(Appo.Substring(8, 2)) - 12,
                              Integer.Parse(Appo.Substring(0, 2)) - 29, New Globalization.GregorianCalendar)
        ElseIf Campo = TipoCampoControl.DataRichiesta Then
            Result = New DateTime(Integer.Parse(Appo.Substring(4, 4)) - 212,
                              Integer.Parse(Appo.Substring(10, 2)) - 26,
                              Integer.Parse(Appo.Substring(2, 2)) - 25,
                              Integer.Parse(Appo.Substring(8, 2)) - 24,
                              Integer.Parse(Appo.Substring(12, 2)) - 30,
                              Integer.Parse(Appo.Substring(0, 2)) - 33, New Globalization.GregorianCalendar)
        Else
            Result = New DateTime(Integer.Parse(Appo.Substring(4, 4)) - 200,
                              Integer.Parse(Appo.Substring(10, 2)) - 15,
                              Integer.Parse(Appo.Substring(2, 2)) - 21,
                              Integer.Parse(Appo.Substring(8, 2)) - 18,
                              Integer.Parse(Appo.Substring(12, 2)) - 30,
                              Integer.Parse(Appo.Substring(0, 2)) - 31, New Globalization.GregorianCalendar)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Records the request time, packs registration data, trial dates and OS info into a one-row
    ''' DataTable of encrypted byte arrays, writes it to an XML file named after a generated request
    ''' code and returns that code. Key and IV are generated first because every CriptaStringa call
    ''' below uses them.
    ''' </summary>
    Public Function GeneraChiaveLicenzaTest() As String
        ' Stored in the DataRichiesta layout and read back below; this assignment is only in
        ' memory, as nothing here writes the trial data.
        ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataRichiesta)

        Dim MyDataSet As New DataSet
        Dim MyDataTable As New DataTable
        With MyDataTable.Columns
            ' The Object columns hold the byte arrays returned by CriptaStringa and the array from
            ' CriptaChiavi.
            .Add("H1c", GetType(Object))
            .Add("H2c", GetType(Object))
            .Add("H3c", GetType(Object))
            .Add("H4c", GetType(Object))
            .Add("H5c", GetType(Object))
            .Add("H6c", GetType(Object))
            .Add("H7c", GetType(Object))
            .Add("H8c", GetType(Object))
            .Add("H9c", GetType(Object))
            .Add("H10c", GetType(Object))

            .Add("H1t", GetType(Object))
            .Add("H2t", GetType(Object))
            .Add("H3t", GetType(Object))
            .Add("H4t", GetType(Object))
            .Add("H5t", GetType(Object))
            .Add("H6t", GetType(Object))
            .Add("H7t", GetType(Object))
            .Add("H8t", GetType(Object))
            .Add("H9t", GetType(Object))
            .Add("H10t", GetType(Object))

            .Add("H3l", GetType(Object))
        End With
        ' A single empty row is added, and all values go into Rows(0).
        MyDataTable.Rows.Add()
        ' A fresh random key and IV per request; they travel with the file in H5t.
        myRijndael.GenerateKey()
        myRijndael.GenerateIV()

        key = myRijndael.Key
        IV = myRijndael.IV

        ' ASCII encoding replaces characters outside 7-bit ASCII, such as accented letters, with
        ' '?' before encryption.
        Dim txtBytes As New ASCIIEncoding
        Dim DataAttivazione As DateTime = ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, TipoCampoControl.DataAttivazione)
        Dim DataUltimoAccesso As DateTime = ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataUltimoAccesso, TipoCampoControl.DataCorrente)
        Dim DataInvioInRichiesta As DateTime = ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione, TipoCampoControl.DataRichiesta)
        With MyDataTable.Rows(0)
            'H7C
            .Item("H7c") = CriptaStringa(txtBytes.GetBytes(DataUltimoAccesso.Day & "/" & DataUltimoAccesso.Month & "/" & DataUltimoAccesso.Year & " " & DataUltimoAccesso.Hour & "." & DataUltimoAccesso.Minute & "." & DataUltimoAccesso.Second))
            ' The trial flag is sent as its decimal text.
            .Item("H9c") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Trial.ControlloTrial.ToString))
            ' Dates are written as day/month/year hour.minute.second without zero padding, for
            ' example 5/3/2024 9.4.7, and each is encrypted separately.
            .Item("H8c") = CriptaStringa(txtBytes.GetBytes(DataAttivazione.Day & "/" & DataAttivazione.Month & "/" & DataAttivazione.Year & " " & DataAttivazione.Hour & "." & DataAttivazione.Minute & "." & DataAttivazione.Second))
            .Item("H4c") = CriptaStringa(txtBytes.GetBytes(DataInvioInRichiesta.Day & "/" & DataInvioInRichiesta.Month & "/" & DataInvioInRichiesta.Year & " " & DataInvioInRichiesta.Hour & "." & DataInvioInRichiesta.Minute & "." & DataInvioInRichiesta.Second))
            ' Key and IV are stored in the same row unencrypted, only concatenated and reordered
            ' by CriptaChiavi.
            .Item("H5t") = CriptaChiavi(key, IV)
        End With

        With MyDataTable.Rows(0)
            .Item("H3c") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Cognome))
            .Item("H2t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Nome))
            .Item("H1t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.CodiceFiscale))
            .Item("H3t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.RagioneSociale))
            .Item("H6c") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.PartitaIva))
            .Item("H10c") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.CodiceFiscaleAzienda))
            .Item("H3l") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.CodiceDestinatario))
            .Item("H4t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Mail))
            .Item("H7t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.CAP))
            .Item("H10t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Provincia))
            .Item("H9t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Nazione))
            .Item("H6t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Indirizzo))
            .Item("H8t") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Citta))

            ' Operating system name and version are added alongside the user fields.
            .Item("H2c") = CriptaStringa(txtBytes.GetBytes(My.Computer.Info.OSFullName))
            .Item("H5c") = CriptaStringa(txtBytes.GetBytes(My.Computer.Info.OSVersion))
            .Item("H1c") = CriptaStringa(txtBytes.GetBytes(ConfigurazioniSoftware.CurrentUser.Richieste))
        End With

        'Genero il codice della richiesta attivazione composto da:
        '3 Cifre totale casuale + Ora + Mese - Minuti - Giorno
        Dim rndcod As New Random
        Dim S1 As String = String.Empty
        Dim S2 As String = String.Empty
        Dim S3 As String = String.Empty
        Do Until S1.Length = 3
            ' Each attempt adds a random value rounded to 3 decimals and scaled to 0–1000 to hour
            ' + month − minute − day; the loop retries until the text is exactly 3 characters, and
            ' a negative result such as -12 also counts.
            S1 = ((Math.Round(rndcod.NextDouble, 3) * 1000) + My.Computer.Clock.LocalTime.Hour + My.Computer.Clock.LocalTime.Month - My.Computer.Clock.LocalTime.Minute - My.Computer.Clock.LocalTime.Day).ToString
        Loop
        '0000 + Mese - Giorno
        Do Until S2.Length = 4
            ' Same approach for 4 characters, with a 0–10000 random part minus month plus day.
            S2 = ((Math.Round(rndcod.NextDouble, 4) * 10000) - My.Computer.Clock.LocalTime.Month + My.Computer.Clock.LocalTime.Day).ToString
        Loop
        '000000 + Anno - Giorno
        Do Until S3.Length = 6
            ' Six characters, from a 0–1000000 random part plus year minus day.
            S3 = ((Math.Round(rndcod.NextDouble, 6) * 1000000) + My.Computer.Clock.LocalTime.Year - My.Computer.Clock.LocalTime.Day).ToString
        Loop
        ' Fixed separators 04 and 01 join the parts; for example S1 457, S2 3812 and S3 604113
        ' give 45704381201604113.
        Dim CodiceRichiesta As String = String.Format("{0}04{1}01{2}", S1, S2, S3)
        MyDataSet.Tables.Add(MyDataTable)
        ' Written with its schema; PercorsoFilesXML is joined directly to the code, so it must end
        ' with a path separator.
        MyDataSet.WriteXml(String.Format("{0}{1}.xml", ConfigurazioniSoftware.PercorsoFilesXML, CodiceRichiesta), XmlWriteMode.WriteSchema)

        Return CodiceRichiesta
    End Function

    ''' <summary>
    ''' Encrypts the whole buffer in one TransformFinalBlock call with the instance key and IV, so
    ''' the output is padded to whole cipher blocks; a new encryptor per call means every field is
    ''' encrypted independently from the same IV.
    ''' </summary>
    Private Function CriptaStringa(ByVal sourceBytes() As Byte) As Byte()
        Dim myDecryptor As System.Security.Cryptography.ICryptoTransform =
                myRijndael.CreateEncryptor(key, IV)
        Dim TmpInBytes(sourceBytes.Length) As Byte
        TmpInBytes = sourceBytes

        Return myDecryptor.TransformFinalBlock(TmpInBytes, 0, TmpInBytes.Length)
    End Function

    Private Function CriptaChiavi(ByVal Key As Array, IV As Array) As Array
        ' Sized to hold exactly Key followed by IV.
        Dim Chiavi(Key.Length + IV.Length - 1) As Byte
        Dim Index As Integer = 0
        For Each Chiave As Byte In Key
            Chiavi(Index) = Chiave
            Index += 1
        Next
        For Each Chiave As Byte In IV
            Chiavi(Index) = Chiave
            Index += 1
        Next

        Dim TmpByte As Byte

        ' Ten fixed swaps reorder the combined array; recovering key and IV means applying the
        ' same swaps in reverse order and splitting at the key length. With the default 32-byte
        ' key and 16-byte IV the array has 48 bytes, so every index up to 44 exists.
        TmpByte = Chiavi(18)
        Chiavi(18) = Chiavi(7)
        Chiavi(7) = TmpByte

        TmpByte = Chiavi(25)
        Chiavi(25) = Chiavi(18)
        Chiavi(18) = TmpByte

        TmpByte = Chiavi(25)
        Chiavi(25) = Chiavi(15)
        Chiavi(15) = TmpByte

        TmpByte = Chiavi(15)
        Chiavi(15) = Chiavi(44)
        Chiavi(44) = TmpByte

        TmpByte = Chiavi(44)
        Chiavi(44) = Chiavi(2)
        Chiavi(2) = TmpByte

        TmpByte = Chiavi(12)
        Chiavi(12) = Chiavi(18)
        Chiavi(18) = TmpByte

        TmpByte = Chiavi(4)
        Chiavi(4) = Chiavi(25)
        Chiavi(25) = TmpByte

        TmpByte = Chiavi(18)
        Chiavi(18) = Chiavi(25)
        Chiavi(25) = TmpByte

        TmpByte = Chiavi(21)
        Chiavi(21) = Chiavi(7)
        Chiavi(7) = TmpByte

        TmpByte = Chiavi(41)
        Chiavi(41) = Chiavi(30)
        Chiavi(30) = TmpByte

        Return Chiavi
    End Function

#End Region

End Class
