Imports System.Drawing
Imports System.Windows.Forms
Imports FunzioniComuni

''' <summary>
''' A row of the layout; its children are laid out inside it with rows restarting at 1.
''' </summary>
Public Class MyPanel
    Inherits Panel

    Public Property PosizioneRiga As Integer
End Class

''' <summary>
''' Button whose text comes from IndiceDescrizione when the form is laid out.
''' </summary>
Public Class MyButton
    Inherits Button

    Public Property IndiceDescrizione As Integer
    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Public Sub New(Optional ByVal Resizing As Double = 1.0)
        Font = New Font(MyObjDefinition.FontStd.Label.Name, CInt(MyObjDefinition.FontStd.Label.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        Cursor = Cursors.Hand
        Height = MyObjDefinition.HeightStd.TextBox + 4
        UseVisualStyleBackColor = True
    End Sub
End Class

''' <summary>
''' Check box with no caption of its own: its text is a separate MyLabel.
''' </summary>
Public Class MyCheckBox
    Inherits CheckBox

    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Public Sub New()
        AutoSize = False
        Cursor = Cursors.Hand
        Size = New Size(20, MyObjDefinition.HeightStd.TextBox)
    End Sub
End Class

''' <summary>
''' Link to a page: LinkData gets "http://" when it has no scheme, and opens in the browser only
''' when the vendor site answers; otherwise MsgConnessione is shown.
''' </summary>
Public Class MyLinkLabel
    Inherits LinkLabel

    Public Property MsgConnessione As String = String.Empty

    Public Sub New()
        AutoSize = True
    End Sub

    Private Sub MyLinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles Me.LinkClicked
        If e.Link.LinkData Is Nothing Then Exit Sub
        Dim Indirizzo As String = e.Link.LinkData.ToString
        If Not Indirizzo.Contains("://") Then Indirizzo = "http://" & Indirizzo
        Dim Web As New GestioneWeb
        If Web.WebSiteIsAvailable() Then
            Web.ApriIndirizzo(Indirizzo)
        Else
            MessageBox.Show(MsgConnessione, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
End Class

''' <summary>
''' Date field bound through DataField, taking part in the focus tracking like MyTextBox.
''' </summary>
Public Class MyDateBox
    Inherits DateTimePicker

    Public Property DataField As String
    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Public Sub New()
        Font = MyObjDefinition.FontStd.TextBox
        Format = DateTimePickerFormat.Short
        Cursor = Cursors.Hand
        Width = TextRenderer.MeasureText(New Date(2000, 12, 28).ToShortDateString, Font).Width + 40
    End Sub

    Private Sub MyDateBox_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        If Not MyObjDefinition.objActiveControl.Oggetto Is Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Text
        End If
    End Sub
End Class

Public Class MyProgressBar
    Inherits ProgressBar
End Class
