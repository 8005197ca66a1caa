''' <summary>
''' Asks the vendor's licence host whether CurrentUser.Mail has a valid licence with support.
''' </summary>
Public Class AssistenzaSoftware
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' True only when the host answers exactly "OK"; any other answer or error gives False.
    ''' </summary>
    Public Function CheckHasAssistenza() As Boolean
        With ConfigurazioniSoftware
            Try
                Dim Richiesta As Net.WebRequest = Net.WebRequest.Create("http://" & .Constants.Site.WebUrl & "/assistenza.php?software=" & .Constants.Application.NomeSoftware &
                                                                       "&tipo=" & RequestTypeEnum.VerificaAssistenza.ToString & "&email=" & Uri.EscapeDataString(.CurrentUser.Mail))
                Richiesta.Timeout = 10000
                Using Risposta As Net.WebResponse = Richiesta.GetResponse, Lettore As New IO.StreamReader(Risposta.GetResponseStream)
                    Return Lettore.ReadToEnd.Trim = "OK"
                End Using
            Catch ex As Exception
                Return False
            End Try
        End With
    End Function
End Class
