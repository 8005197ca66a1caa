' Decides when to compare the installed release with the release string published online. When the
' two differ and the user agrees, it opens the update pages in the browser. CheckForNewUpdates
' chooses what to do from the days since CurrentOptions.DataTestAggiornamenti: over 180 days it
' insists, asking the user to retry while the site cannot be reached; 11 to 180 days it checks
' silently, and only if the site answers; 10 days or fewer it does nothing. TestAggiornamento does
' the comparison and sets _HasUpdates, Salva_TestAggiornamento stamps and saves the check date,
' and ConfigurazioniSoftware must be assigned before any call.
Imports FunzioniComuni

Public Class SoftwareUpdate

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return Me._ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            Me._ConfigurazioniSoftware = value
        End Set
    End Property

    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private ReadOnly FunzioniWeb As New GestioneWeb

    ''' <summary>
    ''' Set only by TestAggiornamento when the user accepts an update; nothing in this class clears
    ''' it, so once True it stays True for the life of the instance.
    ''' </summary>
    Private _HasUpdates As Boolean = False
    ''' <summary>
    ''' ForceCheck skips both the age test and the site probe and checks at once. Example: a last
    ''' check 200 days ago takes the insistent branch, 30 days ago the silent one, and 5 days ago
    ''' none. Any exception is swallowed and the current _HasUpdates is returned.
    ''' </summary>
    Public Function CheckForNewUpdates(Optional ForceCheck As Boolean = False) As Boolean
        Try
            If ForceCheck Then
                If TestAggiornamento() Then
                    Me.Salva_TestAggiornamento()
                End If
            Else
                ' Whole days from the stored check date to now; a date never saved gives a very
                ' large count and so the insistent branch.
                Dim result As Long = DateDiff(DateInterval.Day, Me.ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti, Now)
                If result > 180 Then
                    If FunzioniWeb.WebSiteIsAvailable Then
                        If TestAggiornamento() Then
                            Me.Salva_TestAggiornamento()
                        End If
                    Else
                        ' Repeats while the user answers Yes. A reachable site ends the loop after
                        ' one check; an unreachable one shows the connection error and asks again.
                        ' Answering No leaves the loop.
                        Do While MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(118) & Environment.NewLine &
                                                 Me.ConfigurazioniSoftware.DescrizioniInLingua(119) & Environment.NewLine & Environment.NewLine &
                                                 Me.ConfigurazioniSoftware.DescrizioniInLingua(120),
                                                 Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo,
                                                 MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes

                            If FunzioniWeb.WebSiteIsAvailable Then
                                If Not TestAggiornamento() Then
                                    MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(134), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                                Exit Do
                            End If

                            With Me.ConfigurazioniSoftware
                                MessageBox.Show(.DescrizioniInLingua(.Constants.Messages.Connessione),
                                                .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End With
                        Loop

                        ' Reached after the loop whatever the user chose, so declining still
                        ' records the current time and postpones the next insistent prompt.
                        Me.Salva_TestAggiornamento()
                    End If
                ElseIf result > 10 Then
                    If FunzioniWeb.WebSiteIsAvailable Then
                        If TestAggiornamento() Then
                            Me.Salva_TestAggiornamento()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
        End Try

        Return Me._HasUpdates
    End Function

    ''' <summary>
    ''' Verifica se ci sono aggiornamenti di versione sul sito e apre la pagina di aggiornamento.
    ''' Ritorna True se non sono stati riscontrati errori.
    ''' </summary>
    Private Function TestAggiornamento() As Boolean
        Dim ht As New WEBhtml("http://" & "releases.example/getrelease.php?software=" & Me.ConfigurazioniSoftware.Constants.Application.NomeSoftware)
        ' Polls IsReady until the request has finished; the response and its Exception are read
        ' only after that.
        Do Until ht.IsReady
        Loop

        Dim html As String
        If IsNothing(ht.Exception) Then
            html = ht.GetHtml.Trim
        Else
            Return False
        End If

        With Me.ConfigurazioniSoftware
            ' Any difference from the trimmed response counts as an update, not only a higher
            ' number. When the strings are equal no dialog appears and _HasUpdates is left
            ' unchanged.
            If .Constants.Application.Release <> html AndAlso
                MessageBox.Show(.DescrizioniInLingua(137) & Environment.NewLine &
                                .DescrizioniInLingua(138),
                .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button1) = DialogResult.Yes Then

                MessageBox.Show(.DescrizioniInLingua(135) & Environment.NewLine &
                                .DescrizioniInLingua(136),
                                .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                If .CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ' This extra page opens only for users whose language is ITALIANO; the
                    ' update.php page below opens in every accepted case.
                    FunzioniWeb.ApriIndirizzo("http://" & .Constants.Site.WebUrl & "/it/" & .Constants.Application.NomeSoftware & "-aggiornamenti.htm" & "?&Email=" & .CurrentUser.Mail & "&Rel=" & .Constants.Application.Release & "to" & html)
                End If

                Dim myHostUrl As New System.Text.StringBuilder
                myHostUrl.Append("http://" & .Constants.Site.WebUrl & "/update.php?")
                myHostUrl.Append("p=" & .Constants.Application.NomeSoftware)
                myHostUrl.Append("&Email=" & .CurrentUser.Mail)
                ' Rel carries both releases joined by "to": Release 1.2 and a response of 1.3 give
                ' Rel=1.2to1.3.
                myHostUrl.Append("&Rel=" & .Constants.Application.Release & "to" & html)

                FunzioniWeb.ApriIndirizzo(myHostUrl.ToString)
                Me._HasUpdates = True
            End If
        End With

        ' True means the response was read, whether or not an update was found or accepted;
        ' callers use it to decide whether to save the check date.
        Return True
    End Function

    Private Sub Salva_TestAggiornamento()
        ' Saving here restarts the day counter used by CheckForNewUpdates.
        Me.ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti = Now
        Me.ConfigurazioniSoftware.CurrentOptions.Save()
    End Sub
End Class
