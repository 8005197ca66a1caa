Imports Configurazioni

''' <summary>
''' Chiede all'avvio la password impostata nelle opzioni.
''' </summary>
Public Class RichiestaPassword
    Inherits MyForm

    ''' <summary>
    ''' Must be set before the form is shown, because the Load handler reads the title and every
    ''' caption from it.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly lblPassword As New MyLabel
    Private ReadOnly txtPassword As New MyTextBox
    Private ReadOnly btnOK As New MyButton
    Private ReadOnly btnAnnulla As New MyButton

    Public ReadOnly Property Password As String
        Get
            ' Returns the text exactly as typed, untrimmed, and stays readable after the dialog
            ' closes.
            Return txtPassword.Text
        End Get
    End Property

    Private Sub RichiestaPassword_Load(sender As Object, e As EventArgs) Handles Me.Load
        With ConfigurazioniSoftware
            Text = .Constants.Application.NomeSoftware
            FormBorderStyle = FormBorderStyle.FixedDialog
            lblPassword.Text = .DescrizioniInLingua(806)
            lblPassword.SetBounds(12, 15, 100, 24)
            txtPassword.PasswordChar = "*"c
            txtPassword.SetBounds(120, 12, 180, 24)
            btnOK.Text = .DescrizioniInLingua(.Constants.StandardDescriptions.OK)
            ' Clicking either button closes the dialog with its result, and AcceptButton and
            ' CancelButton let Enter and Esc do the same.
            btnOK.DialogResult = DialogResult.OK
            btnOK.SetBounds(120, 50, 85, 30)
            btnAnnulla.Text = .DescrizioniInLingua(.Constants.StandardDescriptions.Annulla)
            btnAnnulla.DialogResult = DialogResult.Cancel
            btnAnnulla.SetBounds(215, 50, 85, 30)
        End With
        Controls.AddRange({lblPassword, txtPassword, btnOK, btnAnnulla})
        AcceptButton = btnOK
        CancelButton = btnAnnulla
        ' Sized to the controls plus a margin: Annulla ends at 215 + 85 = 300 across and 50 + 30 =
        ' 80 down.
        ClientSize = New Size(315, 92)
        CenterToScreen()
    End Sub

End Class
