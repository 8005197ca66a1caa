Imports System.Net

Public Class GestioneWeb

    ' Lo stesso sito di Configurazioni.SiteClass.WebUrl (FunzioniComuni non può riferire Configurazioni).
    Private Const WebUrl As String = "www.vendor.example"

    Public Function WebSiteIsAvailable() As Boolean
        Try
            Dim Richiesta As HttpWebRequest = CType(WebRequest.Create("http://" & WebUrl), HttpWebRequest)
            Richiesta.Method = "HEAD"
            Richiesta.Timeout = 5000
            Using Risposta As WebResponse = Richiesta.GetResponse()
                Return True
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Apre un indirizzo (pagina o file) nel browser. Il Mono di Debian non passa Process.Start(indirizzo)
    ' a xdg-open: qui lo si chiama per nome.
    Public Sub ApriIndirizzo(Indirizzo As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", """" & Indirizzo & """")
        Else
            Process.Start(Indirizzo)
        End If
    End Sub

End Class
