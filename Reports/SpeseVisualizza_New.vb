Imports Configurazioni

''' <summary>
''' Report "SPESE GRAFICO" (two months compared): no caller opens it; it prints an empty page.
''' </summary>
Public Class SpeseVisualizza_New
    Inherits DataDynamics.ActiveReports.ActiveReport

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property MeseConsiderato As Integer
    Public Property MeseConfronta As Integer
    Public Property AnnoConsiderato As Integer
    Public Property AnnoConfronta As Integer
End Class
