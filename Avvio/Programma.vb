Imports Configurazioni
Imports FunzioniComuni

''' <summary>
''' L'avvio: crea la configurazione, controlla licenza/prova, password e aggiornamenti, poi apre il lanciatore.
''' </summary>
Public Module Programma

    Public Sub Main()
        Application.EnableVisualStyles()
        Dim frm As Avvio = Avvia()
        If frm IsNot Nothing Then Application.Run(frm)
    End Sub

    ''' <summary>Restituisce il lanciatore pronto, o Nothing quando l'avvio termina (password errata o annullata).</summary>
    Public Function Avvia() As Avvio
        Dim Configurazione As New ConfigurazioniSoftware
        Call New Licenza With {.ConfigurazioniSoftware = Configurazione}.ControllaLicenza()

        If Configurazione.CurrentOptions.HasPassword Then
            Dim Sicurezza As New GestioneSicurezza
            Sicurezza.DecryptFile()
            Using frmPassword As New RichiestaPassword With {.ConfigurazioniSoftware = Configurazione}
                If frmPassword.ShowDialog() <> DialogResult.OK OrElse frmPassword.Password <> CStr(Sicurezza.dtArchivio.Rows(0).Item("Password")) Then Return Nothing
            End Using
        End If

        Call New SoftwareUpdate With {.ConfigurazioniSoftware = Configurazione}.CheckForNewUpdates()

        Configurazione.frmAvvio = New Avvio With {.ConfigurazioniSoftware = Configurazione}
        Return CType(Configurazione.frmAvvio, Avvio)
    End Function

End Module
