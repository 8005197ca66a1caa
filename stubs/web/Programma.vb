' Stand-in for the vendor's web hosts (release query, site pages, licence check): a small HTTP
' proxy on 127.0.0.1. Uso: mono Web.exe PORTA TESTO_RILASCIO
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Accepts each loopback connection on its own background thread, reads the request line and
''' headers, discards any body, and answers with a plain-text reply whose status and text come from
''' Valuta, closing the connection afterwards. Only a three-part request line carrying an absolute
''' http URL (proxy form) reaches Valuta; anything else gets 400.
''' </summary>
Module Programma

    Private Rilascio As String

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Uso: Web.exe PORTA TESTO_RILASCIO")
            Return 1
        End If
        Rilascio = args(1)
        Dim server As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        server.Start()
        Console.WriteLine("In ascolto su 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = server.AcceptTcpClient()
            Dim t As New Thread(Sub() Rispondi(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub Rispondi(client As TcpClient)
        Using client
            Dim flusso As NetworkStream = client.GetStream()
            Dim lettore As New StreamReader(flusso, Encoding.ASCII)
            Dim riga() As String = (If(lettore.ReadLine(), "")).Split(" "c)
            Dim lunghezza As Integer = 0
            Dim intestazione As String = lettore.ReadLine()
            Do While Not String.IsNullOrEmpty(intestazione)
                If intestazione.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then lunghezza = Integer.Parse(intestazione.Substring(15).Trim)
                intestazione = lettore.ReadLine()
            Loop
            If lunghezza > 0 Then lettore.ReadBlock(New Char(lunghezza - 1) {}, 0, lunghezza)

            Dim stato As Integer = 400
            Dim testo As String = "Richiesta non valida"
            Dim indirizzo As Uri = Nothing
            If riga.Length = 3 AndAlso Uri.TryCreate(riga(1), UriKind.Absolute, indirizzo) AndAlso indirizzo.Scheme = Uri.UriSchemeHttp Then
                Valuta(indirizzo, stato, testo)
            End If

            Dim corpo() As Byte = Encoding.UTF8.GetBytes(testo)
            Dim risposta As String = String.Format("HTTP/1.1 {0} {1}" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                                                   "Content-Length: {2}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf,
                                                   stato, CType(stato, HttpStatusCode).ToString, corpo.Length)
            flusso.Write(Encoding.ASCII.GetBytes(risposta), 0, risposta.Length)
            If riga(0) <> "HEAD" Then flusso.Write(corpo, 0, corpo.Length)
            flusso.Flush()
            Console.WriteLine("{0} {1} -> {2}", riga(0), If(riga.Length > 1, riga(1), ""), stato)
        End Using
    End Sub

    ' Host del produttore: la richiesta della versione riceve il testo di rilascio, il controllo
    ' licenza/assistenza è sempre rifiutato, ogni altra pagina risponde 200. Altri host: 502.
    Private Sub Valuta(indirizzo As Uri, ByRef stato As Integer, ByRef testo As String)
        Dim host As String = indirizzo.Host.ToLowerInvariant
        Dim percorso As String = indirizzo.AbsolutePath.ToLowerInvariant
        If host = "releases.example" AndAlso percorso = "/getrelease.php" Then
            stato = 200 : testo = Rilascio
        ElseIf Not (host = "releases.example" OrElse host.EndsWith("vendor.example") OrElse host.EndsWith("quasavan.example")) Then
            stato = 502 : testo = "Host non raggiungibile"
        ElseIf percorso.Contains("licen") OrElse percorso.Contains("assist") Then
            stato = 403 : testo = "NO"
        Else
            stato = 200 : testo = "<html><body>" & WebUtility.HtmlEncode(indirizzo.ToString) & "</body></html>"
        End If
    End Sub

End Module
