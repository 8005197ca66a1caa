Imports Configurazioni

''' <summary>
''' Report "STAMPA MENSILE": the rows of DataSource in view order, grouped by IDTipo (entrate, then
''' spese) under their Tipo text, each group closed by its total in the colours of the options, then
''' the balance of the month.
''' </summary>
Public Class SpeseStampaMensile
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property MeseConsiderato As Integer
    Public Property AnnoConsiderato As Integer

    Protected Overrides Sub ReportStart()
        With ConfigurazioniSoftware
            Title = .DescrizioniInLingua(794) & " - " & .DescrizioniInLingua(37 + MeseConsiderato) & " " & AnnoConsiderato
            AddColumn(.DescrizioniInLingua(58), 50, StringAlignment.Center)
            AddColumn(.DescrizioniInLingua(28), 353)
            AddColumn(ConValuta(ConfigurazioniSoftware, 766), 120, StringAlignment.Far)
            Dim Gruppo As String = Nothing
            Dim Subtotale, Saldo As Double
            For Each Riga As DataRow In DataRows()
                If Riga("IDTipo").ToString <> Gruppo Then
                    If Gruppo IsNot Nothing Then Totale(If(Gruppo = "E", 777, 778), Subtotale, Gruppo = "E")
                    Gruppo = Riga("IDTipo").ToString
                    Subtotale = 0
                    PrintRow({Riga("Tipo").ToString}, True)
                End If
                ' Spese arrive negated, so the sum of all rows is the balance.
                PrintRow({Riga("Giorno").ToString, Riga("Descrizione").ToString, CDbl(Riga("Consuntivo")).ToString(.GetFormatoNumeri)})
                Subtotale += CDbl(Riga("Consuntivo"))
                Saldo += CDbl(Riga("Consuntivo"))
            Next
            If Gruppo IsNot Nothing Then Totale(If(Gruppo = "E", 777, 778), Subtotale, Gruppo = "E")
            Totale(721, Saldo, Saldo >= 0)
        End With
    End Sub

    Private Sub Totale(ByVal Descrizione As Integer, ByVal Importo As Double, ByVal ColoriEntrate As Boolean)
        With ConfigurazioniSoftware.CurrentOptions
            PrintRow({"", ConfigurazioniSoftware.DescrizioniInLingua(Descrizione), Importo.ToString(ConfigurazioniSoftware.GetFormatoNumeri)}, True,
                     Color.FromArgb(CInt(If(ColoriEntrate, .EntrateColoreTesto, .SpeseColoreTesto))),
                     Color.FromArgb(CInt(If(ColoriEntrate, .EntrateColoreSfondo, .SpeseColoreSfondo))))
        End With
    End Sub
End Class
