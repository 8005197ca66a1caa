' Hosts one of four expense reports in a form that either previews it, prints it or saves it as
' PDF. The caller sets ReportName and TipoDiStampa, plus the inputs that report reads, and then
' shows the form. Load builds and runs the report and chooses the output. In Video mode, Load also
' sizes the form and adds a PDF button to the viewer toolbar. Activated closes the form in the two
' non-preview modes, and Viewer_ToolClick handles the added button.
Imports DataDynamics.ActiveReports.Toolbar
Imports DataDynamics.ActiveReports.Viewer
Imports Configurazioni
Imports DataDynamics.ActiveReports.Export.Pdf

Public Class ReportConfig_New
    Inherits MyForm
    Private _ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware() As Configurazioni.ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As Configurazioni.ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    ''' <summary>
    ''' AnteprimaDiStampa and StampaDiretta share the values of Video (0) and Stampante (1), so
    ''' every test against Video or Stampante also matches them; Pdf is 2.
    ''' </summary>
    Public Enum valTipoDiStampa
        Video
        Stampante
        Pdf
        AnteprimaDiStampa = Video
        StampaDiretta = Stampante
    End Enum

    Private _ReportName As String

    ''' <summary>
    ''' Load upper-cases this and compares it with four fixed titles, so it must be set before Load.
    ''' A name outside those four builds no report and leaves the viewer without a document.
    ''' </summary>
    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(value As String)
            If value = _ReportName Then Exit Property
            _ReportName = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Video (0) when the caller leaves it unset.
    ''' </summary>
    Public TipoDiStampa As valTipoDiStampa
    ''' <summary>
    ''' Read only by the advanced expense/income report; the chart and monthly reports take
    ''' dvDetails instead.
    ''' </summary>
    Private _dtDetails As New DataTable
    Private _dvDetails As New DataView

    Public Property dtDetails() As DataTable
        Get
            Return _dtDetails
        End Get
        Set(ByVal Value As DataTable)
            _dtDetails = Value
        End Set
    End Property

    Public Property dvDetails() As DataView
        Get
            Return _dvDetails
        End Get
        Set(ByVal Value As DataView)
            _dvDetails = Value
        End Set
    End Property

    Private _lblTitoloMore As String = String.Empty

    Public Property lblTitoloMore() As String
        Get
            Return _lblTitoloMore
        End Get
        Set(ByVal Value As String)
            _lblTitoloMore = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed only to the configuration report.
    ''' </summary>
    Public GestioneSpeseConfigura As New Configurazioni.MovimentiConfigura
    ''' <summary>
    ''' These zero defaults reach the chart and monthly reports unchanged; no range check is done
    ''' here.
    ''' </summary>
    Private _MeseConsiderato As Integer = 0
    Private _MeseConfronta As Integer = 0
    Private _AnnoConsiderato As Integer = 0
    Private _AnnoConfronta As Integer = 0
    ''' <summary>
    ''' Defaults to "S"; only the advanced report receives it.
    ''' </summary>
    Private _EntrataSpesa As String = "S"


    Public Property MeseConsiderato() As Integer
        Get
            Return _MeseConsiderato
        End Get
        Set(ByVal Value As Integer)
            _MeseConsiderato = Value
        End Set
    End Property

    Public Property MeseConfronta() As Integer
        Get
            Return _MeseConfronta
        End Get
        Set(ByVal Value As Integer)
            _MeseConfronta = Value
        End Set
    End Property

    Public Property AnnoConsiderato() As Integer
        Get
            Return _AnnoConsiderato
        End Get
        Set(ByVal Value As Integer)
            _AnnoConsiderato = Value
        End Set
    End Property

    Public Property AnnoConfronta() As Integer
        Get
            Return _AnnoConfronta
        End Get
        Set(ByVal Value As Integer)
            _AnnoConfronta = Value
        End Set
    End Property

    Public Property EntrataSpesa() As String
        Get
            Return _EntrataSpesa
        End Get
        Set(ByVal Value As String)
            _EntrataSpesa = Value
        End Set
    End Property

    ''' <summary>
    ''' Added to the form's controls only in Load. In Pdf mode it still holds the rendered document
    ''' that the export reads, even though it is never shown.
    ''' </summary>
    Private ReadOnly rptViewer As New Viewer

    Private Sub ReportConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form stays hidden while the report is built; only the Video branch at the end makes
        ' it visible again.
        Me.Visible = False
        Me.Controls.Add(rptViewer)
        rptViewer.Visible = False

        ' The viewer takes 70% of the working area. For example, a 1920x1040 area gives a 1344x728
        ' viewer.
        rptViewer.Width = CInt(My.Computer.Screen.WorkingArea.Width * 0.7)
        rptViewer.Height = CInt(My.Computer.Screen.WorkingArea.Height * 0.7)

        'Applica Look
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        ' Each case follows the same order: set the caption, build the report, pass its inputs,
        ' run it, then either print it or give it to the viewer.
        Select Case ReportName.ToUpper
            Case "SPESE CONFIGURAZIONE"
                Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(701) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
                Dim rpt As New SpeseConfigurazione_New
                rpt.ConfigurazioniSoftware = ConfigurazioniSoftware
                rpt.GestioneSpeseConfigura = GestioneSpeseConfigura
                rpt.SetLicense("YOUR_ACTIVEREPORTS_LICENSE_KEY")
                ' The report is run before its Document is used, because the printer and the
                ' viewer both consume the finished document.
                rpt.Run(False)
                If TipoDiStampa = valTipoDiStampa.Stampante Then
                    ' The cast reaches the standard PrinterSettings so that exactly one copy is
                    ' printed whatever the printer was set to before.
                    CType(rpt.Document.Printer, System.Drawing.Printing.PrintDocument).PrinterSettings.Copies = 1
                    rpt.Document.Print(False, False)
                Else
                    ' This branch covers both Video and Pdf; Pdf needs the document in the viewer
                    ' for the export that follows the Select.
                    rptViewer.Document = rpt.Document
                End If
            Case "SPESE GRAFICO"
                Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(89) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
                Dim rpt As New SpeseVisualizza_New
                rpt.ConfigurazioniSoftware = ConfigurazioniSoftware
                rpt.MeseConsiderato = MeseConsiderato
                rpt.MeseConfronta = MeseConfronta
                rpt.AnnoConsiderato = AnnoConsiderato
                rpt.AnnoConfronta = AnnoConfronta
                ' The chart report reads the filtered view, so the caller must fill dvDetails
                ' rather than dtDetails.
                rpt.DataSource = dvDetails
                rpt.SetLicense("YOUR_ACTIVEREPORTS_LICENSE_KEY")
                rpt.Run(False)
                If TipoDiStampa = valTipoDiStampa.Stampante Then
                    CType(rpt.Document.Printer, System.Drawing.Printing.PrintDocument).PrinterSettings.Copies = 1
                    rpt.Document.Print(False, False)
                Else
                    rptViewer.Document = rpt.Document
                End If
            Case "STAMPA AVANZATA SPESE/ENTRATE"
                Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(768) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
                Dim rpt As New SpeseStampaAvanzata_New
                rpt.ConfigurazioniSoftware = ConfigurazioniSoftware
                rpt.DataSource = dtDetails
                rpt.EntrataSpesa = EntrataSpesa
                rpt.SetLicense("YOUR_ACTIVEREPORTS_LICENSE_KEY")
                rpt.Run(False)
                If TipoDiStampa = valTipoDiStampa.Stampante Then
                    CType(rpt.Document.Printer, System.Drawing.Printing.PrintDocument).PrinterSettings.Copies = 1
                    rpt.Document.Print(False, False)
                Else
                    rptViewer.Document = rpt.Document
                End If
            Case "STAMPA MENSILE"
                Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(794) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"
                Dim rpt As New SpeseStampaMensile
                rpt.ConfigurazioniSoftware = ConfigurazioniSoftware
                ' The monthly report also reads dvDetails, together with the month and year it is
                ' given.
                rpt.DataSource = dvDetails
                rpt.SetLicense("YOUR_ACTIVEREPORTS_LICENSE_KEY")
                rpt.MeseConsiderato = MeseConsiderato
                rpt.AnnoConsiderato = AnnoConsiderato
                rpt.Run(False)
                If TipoDiStampa = valTipoDiStampa.Stampante Then
                    CType(rpt.Document.Printer, System.Drawing.Printing.PrintDocument).PrinterSettings.Copies = 1
                    rpt.Document.Print(False, False)
                Else
                    rptViewer.Document = rpt.Document
                End If
        End Select
        ' Pdf mode writes the report built above to FileName.
        If TipoDiStampa = valTipoDiStampa.Pdf Then Call New PdfExport().Export(rptViewer.Document, FileName)
        ' Under Mono a form hidden in Load is never activated, so the other modes end the dialog here.
        If TipoDiStampa <> valTipoDiStampa.Video Then Me.DialogResult = DialogResult.Cancel
        If TipoDiStampa = valTipoDiStampa.Video Then
            ' The width is the viewer width plus its left offset on both sides plus a scaled
            ' margin. For example, Left 0, Width 1344 and a factor of 1 give 1359.
            Me.Width = CInt(rptViewer.Left * 2 + rptViewer.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
            Me.Height = CInt(rptViewer.Top * 2 + rptViewer.Height + 35 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
            Me.CenterToScreen()


            ConfigurazioniSoftware.DefinizioneObjStd(rptViewer, "")

            ' The PDF icon is appended last, so the button below can use Count - 1 as its image
            ' index.
            rptViewer.Toolbar.Images.Images.Add(ConfigurazioniSoftware.imlStandard.Images("PDF"))

            Dim tlPdf As New DataDynamics.ActiveReports.Toolbar.Button
            tlPdf.Caption = "PDF Export"
            tlPdf.ButtonStyle = ButtonStyle.PushButton
            ' Viewer_ToolClick recognises the button only by this Id, so both values must change
            ' together.
            tlPdf.Id = 999
            tlPdf.ImageIndex = rptViewer.Toolbar.Images.Images.Count - 1

            With rptViewer.Toolbar.Tools
                .Add(New Separator)
                .Add(tlPdf)
            End With

            ' The handler is attached only in Video mode, the only mode in which the toolbar is
            ' ever shown.
            AddHandler rptViewer.ToolClick, AddressOf Viewer_ToolClick
            rptViewer.Visible = True
            Me.Visible = True
        End If
    End Sub


    Private Sub ReportConfig_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        ' In the print and PDF modes the work already finished in Load, so the form is disposed as
        ' soon as it is activated; in Video mode the form stays open.
        If TipoDiStampa = valTipoDiStampa.Stampante OrElse TipoDiStampa = valTipoDiStampa.Pdf Then
            Me.Dispose()
        End If

    End Sub

    Private Sub Viewer_ToolClick(ByVal sender As Object, ByVal e As ToolClickEventArgs)
        ' Only the added PDF button is handled; clicks on the viewer's own tools fall through with
        ' no action.
        Select Case e.Tool.Id
            Case 999
                ' Export as PDF
                Dim dlg As New SaveFileDialog
                With dlg
                    .Title = ConfigurazioniSoftware.DescrizioniInLingua(789)

                    ' The dialog starts at the root of MainDirectory; for example, C:\Data\App
                    ' gives C:\.
                    .InitialDirectory = System.IO.Path.GetPathRoot(ConfigurazioniSoftware.MainDirectory)
                    .Filter = "Pdf File|*.pdf"
                    ' A cancelled dialog or an empty file name skips both the export and the
                    ' confirmation message.
                    If .ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso .FileName.Length <> 0 Then
                        Call New PdfExport().Export(rptViewer.Document, .FileName)
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(170), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End With
                dlg.Dispose()
        End Select
    End Sub
End Class
