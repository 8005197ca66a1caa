Imports Configurazioni

''' <summary>
''' Report "STAMPA AVANZATA SPESE/ENTRATE": the rows of DataSource (Data, Descrizione, Importo,
''' PagatoIncassato) by date with a running total, then the total.
''' </summary>
Public Class SpeseStampaAvanzata_New
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>"S" for spese, "E" for entrate.</summary>
    Public Property EntrataSpesa As String = "S"

    Protected Overrides Sub ReportStart()
        Dim Spese As Boolean = EntrataSpesa <> "E"
        With ConfigurazioniSoftware
            Title = .DescrizioniInLingua(768)
            AddColumn(.DescrizioniInLingua(765), 70, StringAlignment.Center)
            AddColumn(.DescrizioniInLingua(If(Spese, 60, 819)), 203)
            AddColumn(ConValuta(ConfigurazioniSoftware, 766), 90, StringAlignment.Far)
            AddColumn(.DescrizioniInLingua(If(Spese, 59, 821)), 60, StringAlignment.Center)
            AddColumn(ConValuta(ConfigurazioniSoftware, 767), 100, StringAlignment.Far)
            Dim Progressivo As Double
            ' The rows come in load order; OrderBy keeps that order within a day.
            For Each Riga As DataRow In DataRows().OrderBy(Function(r) CDate(r("Data")))
                Progressivo += CDbl(Riga("Importo"))
                PrintRow({CDate(Riga("Data")).ToShortDateString, Riga("Descrizione").ToString, CDbl(Riga("Importo")).ToString(.GetFormatoNumeri),
                          If(CBool(Riga("PagatoIncassato")), "X", ""), Progressivo.ToString(.GetFormatoNumeri)})
            Next
            PrintRow({"", .DescrizioniInLingua(If(Spese, 778, 777)), Progressivo.ToString(.GetFormatoNumeri)}, True)
        End With
    End Sub
End Class
