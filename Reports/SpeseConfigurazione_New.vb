Imports Configurazioni

''' <summary>
''' Report "SPESE CONFIGURAZIONE": the recurring spese, then the recurring entrate, of
''' GestioneSpeseConfigura, by description.
''' </summary>
Public Class SpeseConfigurazione_New
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property GestioneSpeseConfigura As MovimentiConfigura

    Protected Overrides Sub ReportStart()
        With ConfigurazioniSoftware
            Title = .DescrizioniInLingua(701)
            ' There are six columns, and every PrintRow for a movimento passes six cells in this
            ' same order.
            AddColumn(.DescrizioniInLingua(28), 130)
            AddColumn(.DescrizioniInLingua(833), 90)
            ' The amount header shows the currency from the options in parentheses.
            AddColumn(.DescrizioniInLingua(29) & " (" & .CurrentOptions.Valuta & ")", 70, StringAlignment.Far)
            AddColumn(.DescrizioniInLingua(32), 65, StringAlignment.Center)
            AddColumn(.DescrizioniInLingua(33), 88)
            AddColumn(.DescrizioniInLingua(53), 80, StringAlignment.Center)
            ' The array fixes the section order: spese first, then entrate.
            For Each Tipo As TipoMovimentoClass In {TipoMovimentoClass.Spesa, TipoMovimentoClass.Entrata}
                Dim Movimenti As List(Of MovimentoConfiguratoClass) = GestioneSpeseConfigura.Load(Tipo, "Descrizione")
                ' A type with no movimenti prints neither its heading nor any rows.
                If Movimenti.Count = 0 Then Continue For
                ' The section heading uses text 866 for spese and 865 for entrate.
                PrintRow({.DescrizioniInLingua(If(Tipo = TipoMovimentoClass.Spesa, 866, 865))}, True)
                ' RipetiOgniTipo 0/1/2 steps by days/months/years, texts 34/35/36.
                For Each Movimento As MovimentoConfiguratoClass In Movimenti
                    ' The repeat cell joins the count and the unit text, so RipetiOgni 3 with
                    ' RipetiOgniTipo 1 gives "3 " plus text 35. When DataFineSeleziona is Nessuna,
                    ' the end column shows text 54 instead of DataFine.
                    PrintRow({Movimento.Descrizione, Movimento.Categoria, Movimento.Importo.ToString(.GetFormatoNumeri), Movimento.DataInizio.ToShortDateString,
                              Movimento.RipetiOgni & " " & .DescrizioniInLingua(34 + Movimento.RipetiOgniTipo),
                              If(Movimento.DataFineSeleziona = DataFineOpzioneClass.Nessuna, .DescrizioniInLingua(54), Movimento.DataFine.ToShortDateString)})
                Next
            Next
        End With
    End Sub
End Class
