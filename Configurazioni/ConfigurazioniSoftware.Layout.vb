Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports C1.Win.C1TrueDBGrid
Imports FunzioniComuni

''' <summary>
''' The visual half: standard look and layout of the forms, filling and saving their fields, the
''' images and the help.
''' </summary>
Partial Public Class ConfigurazioniSoftware

#Region "Layout"
    Private ReadOnly Property MargineX As Integer
        Get
            Return CInt(10 * Constants.Screen.Width_FattoreMoltiplicativo)
        End Get
    End Property
    Private ReadOnly Property MargineY As Integer
        Get
            Return CInt(8 * Constants.Screen.Height_FattoreMoltiplicativo)
        End Get
    End Property

    ''' <summary>
    ''' Standard look, applied before the controls are added: font, colours and a fixed border.
    ''' </summary>
    Public Sub DefinizioneObjStd(ByVal Oggetto As Control, Optional ByVal Tipo As String = "")
        Oggetto.Font = MyObjDefinition.FontStd.Form
        Oggetto.BackColor = Color.GhostWhite
        If TypeOf Oggetto Is Form Then
            With CType(Oggetto, Form)
                .KeyPreview = True
                .FormBorderStyle = FormBorderStyle.FixedSingle
                .MaximizeBox = False
                .StartPosition = FormStartPosition.CenterScreen
            End With
        End If
    End Sub

    ''' <summary>
    ''' Gives labels, buttons and grid columns their texts from IndiceDescrizione, sizes buttons,
    ''' grids and panels, and places every control that has a PosizioneRiga: rows one below the
    ''' other under the toolbar, columns one after the other, aligned across the rows of the same
    ''' container. Inside a MyPanel rows and columns restart at 1. Controls with no row keep their
    ''' place; those with a row but no column get only their Top.
    ''' </summary>
    Public Sub ConfigurazioneStandardOggetti(ByVal Contenitore As Control, ByVal Opzioni As Object)
        ImpostaOggetti(Contenitore)
        Dim Alto As Integer = 0
        For Each c As Control In Contenitore.Controls
            If c.Dock = DockStyle.Top Then Alto += c.Height
        Next
        DisponiContenitore(Contenitore, Alto + MargineY * 2)
    End Sub

    ''' <summary>
    ''' Lays out again the children of one panel, e.g. after the form was resized.
    ''' </summary>
    Public Sub ConfigurazioneStandardOggettiChild(ByVal Form As Control, ByVal Contenitore As Control, ByVal Opzioni As Object, ByVal PercResize As Integer)
        ImpostaOggetti(Contenitore)
        DisponiContenitore(Contenitore, MargineY)
    End Sub

    ''' <summary>
    ''' Sizes one control again, e.g. a grid whose column widths changed.
    ''' </summary>
    Public Sub ConfigurazioneStandardSingleObj(ByVal Form As Control, ByVal Oggetto As Control, ByVal Opzioni As Object, ByVal PercResize As Integer)
        If TypeOf Oggetto Is MyDataGrid Then DimensionaGriglia(CType(Oggetto, MyDataGrid))
    End Sub

    Private Sub ImpostaOggetti(ByVal Contenitore As Control)
        For Each c As Control In Contenitore.Controls
            If TypeOf c Is MyLabel Then
                With CType(c, MyLabel)
                    If .IndiceDescrizione > 0 Then .Text = DescrizioniInLingua(.IndiceDescrizione)
                End With
            ElseIf TypeOf c Is MyButton Then
                DimensionaPulsante(CType(c, MyButton))
            ElseIf TypeOf c Is MyDataGrid Then
                DimensionaGriglia(CType(c, MyDataGrid))
            ElseIf TypeOf c Is MyPanel Then
                ImpostaOggetti(c)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A button with a text is as wide as its text (or its image, if wider) plus a margin; an image
    ''' above the text makes it as tall as both.
    ''' </summary>
    Private Sub DimensionaPulsante(ByVal Pulsante As MyButton)
        With Pulsante
            If .IndiceDescrizione > 0 Then .Text = DescrizioniInLingua(.IndiceDescrizione)
            If .Text.Length = 0 OrElse .AutoSize Then Exit Sub
            Dim Testo As Size = TextRenderer.MeasureText(.Text, .Font)
            Dim Immagine As Size = If(.Image Is Nothing, Size.Empty, .Image.Size)
            .Width = Math.Max(Math.Max(Testo.Width, Immagine.Width) + CInt(30 * Constants.Screen.Width_FattoreMoltiplicativo), CInt(80 * Constants.Screen.Width_FattoreMoltiplicativo))
            If .Image IsNot Nothing AndAlso .ImageAlign = ContentAlignment.TopCenter Then
                .Height = Testo.Height + Immagine.Height + 12
            Else
                .Height = Math.Max(MyObjDefinition.HeightStd.TextBox + 4, Immagine.Height + 6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Captions from IndiceDescrizione, then each column shown only in its split, with its width,
    ''' lock, button and alignment; the grid as wide as its shown columns and as tall as MaxRow rows.
    ''' </summary>
    Private Sub DimensionaGriglia(ByVal Griglia As MyDataGrid)
        Dim Larghezza As Integer = 0
        For Each Colonna As C1DataColumn In Griglia.Columns
            Dim MyColonna As MyDataGridColumn = TryCast(Colonna, MyDataGridColumn)
            If MyColonna Is Nothing Then Continue For
            With MyColonna
                If .IndiceDescrizione > 0 AndAlso .Caption.Length = 0 Then .Caption = DescrizioniInLingua(.IndiceDescrizione)
                Dim Pixel As Integer = .Width
                If Pixel <= 0 Then
                    Pixel = Math.Max(TextRenderer.MeasureText(.Caption, Griglia.Font).Width, TextRenderer.MeasureText(New String("0"c, .CaratteriDati), Griglia.Font).Width) + 12
                    Pixel = Math.Max(Pixel, 28)
                End If
                For s As Integer = 0 To Griglia.Splits.Count - 1
                    With Griglia.Splits(s).DisplayColumns(Colonna)
                        .Visible = MyColonna.Visibile AndAlso s = Math.Min(MyColonna.Split, Griglia.Splits.Count - 1)
                        .Width = Pixel
                        .Locked = MyColonna.Locked
                        If MyColonna.ButtonStyle Then .Button = True
                        If MyColonna.Allineamento = MyDataGridTextColumn.valAllineamento.Centro Then .Style.HorizontalAlignment = AlignHorzEnum.Center
                        If MyColonna.Allineamento = MyDataGridTextColumn.valAllineamento.Destra Then .Style.HorizontalAlignment = AlignHorzEnum.Far
                    End With
                Next
                If .Visibile AndAlso Not (Griglia.DataView = DataViewEnum.GroupBy AndAlso Griglia.GroupedColumns.Contains(Colonna)) Then Larghezza += Pixel
            End With
        Next
        With Griglia
            .Width = Larghezza + If(.RowHeadersVisible, .RowHeadersWidth, 0) + SystemInformation.VerticalScrollBarWidth + 4
            .Height = If(.ColumnHeadersVisible, .ColumnHeadersHeight, 0) + .MaxRow * .RowTemplate.Height + 4
        End With
    End Sub

    Private Shared Function Riga(ByVal c As Control) As Integer
        If TypeOf c Is MyLabel Then Return CType(c, MyLabel).PosizioneRiga
        If TypeOf c Is MyTextBox Then Return CType(c, MyTextBox).PosizioneRiga
        If TypeOf c Is MyComboBox Then Return CType(c, MyComboBox).PosizioneRiga
        If TypeOf c Is MyButton Then Return CType(c, MyButton).PosizioneRiga
        If TypeOf c Is MyCheckBox Then Return CType(c, MyCheckBox).PosizioneRiga
        If TypeOf c Is MyDateBox Then Return CType(c, MyDateBox).PosizioneRiga
        If TypeOf c Is MyPanel Then Return CType(c, MyPanel).PosizioneRiga
        If TypeOf c Is MyDataGrid Then Return CType(c, MyDataGrid).PosizioneRiga
        Return 0
    End Function

    Private Shared Function Colonna(ByVal c As Control) As Integer
        If TypeOf c Is MyLabel Then Return CType(c, MyLabel).PosizioneColonna
        If TypeOf c Is MyTextBox Then Return CType(c, MyTextBox).PosizioneColonna
        If TypeOf c Is MyComboBox Then Return CType(c, MyComboBox).PosizioneColonna
        If TypeOf c Is MyButton Then Return CType(c, MyButton).PosizioneColonna
        If TypeOf c Is MyCheckBox Then Return CType(c, MyCheckBox).PosizioneColonna
        If TypeOf c Is MyDateBox Then Return CType(c, MyDateBox).PosizioneColonna
        If TypeOf c Is MyDataGrid Then Return CType(c, MyDataGrid).PosizioneColonna
        Return 0
    End Function

    ''' <summary>
    ''' Panels first (their size comes from their children), then the rows from Alto down, each
    ''' below the tallest control of the row above and centred on it, then the columns.
    ''' </summary>
    Private Sub DisponiContenitore(ByVal Contenitore As Control, ByVal Alto As Integer)
        For Each c As Control In Contenitore.Controls
            If TypeOf c Is MyPanel Then DisponiContenitore(c, MargineY)
        Next
        Dim Elenco As List(Of Control) = Contenitore.Controls.Cast(Of Control).Where(Function(c) Riga(c) > 0).ToList
        If Elenco.Count = 0 Then Exit Sub

        Dim y As Integer = Alto
        For r As Integer = 1 To Elenco.Max(Function(c) Riga(c))
            Dim NumeroRiga As Integer = r
            Dim InRiga As List(Of Control) = Elenco.Where(Function(c) Riga(c) = NumeroRiga).ToList
            If InRiga.Count = 0 Then Continue For
            Dim Altezza As Integer = InRiga.Max(Function(c) c.Height)
            For Each c As Control In InRiga
                c.Top = y + (Altezza - c.Height) \ 2
            Next
            y += Altezza + MargineY
        Next

        Dim x As Integer = MargineX
        For k As Integer = 1 To Elenco.Max(Function(c) Colonna(c))
            Dim NumeroColonna As Integer = k
            For Each c As Control In Elenco.Where(Function(o) Colonna(o) = NumeroColonna)
                c.Left = x
            Next
            Dim Precedenti As List(Of Control) = Elenco.Where(Function(o) Colonna(o) > 0 AndAlso Colonna(o) <= NumeroColonna).ToList
            If Precedenti.Count > 0 Then x = Math.Max(x, Precedenti.Max(Function(c) c.Right) + MargineX)
        Next

        If TypeOf Contenitore Is MyPanel Then
            Contenitore.Width = Elenco.Max(Function(c) c.Right) + MargineX
            Contenitore.Height = Elenco.Max(Function(c) c.Bottom) + MargineY
        End If
    End Sub
#End Region

#Region "Dati"
    ''' <summary>
    ''' The controls in the order they were added, panels included.
    ''' </summary>
    Private Shared Iterator Function Campi(ByVal Contenitore As Control) As IEnumerable(Of Control)
        For Each c As Control In Contenitore.Controls
            Yield c
            If TypeOf c Is Panel OrElse TypeOf c Is GroupBox Then
                For Each Figlio As Control In Campi(c)
                    Yield Figlio
                Next
            End If
        Next
    End Function

    Private Shared Function CampoDati(ByVal c As Control) As String
        Dim Campo As String = Nothing
        If TypeOf c Is MyTextBox Then Campo = CType(c, MyTextBox).DataField
        If TypeOf c Is MyComboBox Then Campo = CType(c, MyComboBox).DataField
        If TypeOf c Is MyDateBox Then Campo = CType(c, MyDateBox).DataField
        Return If(Campo, String.Empty)
    End Function

    ''' <summary>
    ''' Empties every field: text boxes, combo boxes, check boxes; date boxes go to today.
    ''' </summary>
    Public Sub AzzeraForm(ByVal Form As Control)
        For Each c As Control In Campi(Form)
            If TypeOf c Is TextBoxBase Then
                c.Text = String.Empty
            ElseIf TypeOf c Is ComboBox Then
                With CType(c, ComboBox)
                    ' A bound combo goes back to its first item at the first -1: the second one holds.
                    .SelectedIndex = -1
                    .SelectedIndex = -1
                    If .DropDownStyle <> ComboBoxStyle.DropDownList Then .Text = String.Empty
                End With
            ElseIf TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = False
            ElseIf TypeOf c Is MyDateBox Then
                CType(c, MyDateBox).Value = Date.Today
            End If
        Next
        MyObjDefinition.objActiveControl.OldValue = MyObjDefinition.objActiveControl.Oggetto.Text
    End Sub

    ''' <summary>
    ''' Copies the row into the fields bound to its columns, in the order the fields were added: a
    ''' combo with a ValueMember gets the SelectedValue, a date box the Value; DBNull empties.
    ''' </summary>
    Public Sub RiempiForm(ByVal Form As Control, ByVal Riga As DataRow)
        For Each c As Control In Campi(Form)
            Dim Campo As String = CampoDati(c)
            If Campo.Length = 0 OrElse Not Riga.Table.Columns.Contains(Campo) Then Continue For
            Dim Valore As Object = Riga(Campo)
            If TypeOf c Is MyDateBox Then
                CType(c, MyDateBox).Value = If(Valore Is DBNull.Value, Date.Today, CDate(Valore))
            ElseIf TypeOf c Is MyComboBox AndAlso CType(c, MyComboBox).ValueMember.Length > 0 Then
                With CType(c, MyComboBox)
                    If Valore Is DBNull.Value Then
                        .SelectedIndex = -1
                        .SelectedIndex = -1
                    Else
                        .SelectedValue = Valore
                    End If
                End With
            Else
                c.Text = If(Valore Is DBNull.Value, String.Empty, Convert.ToString(Valore, CultureInfo.CurrentCulture))
            End If
        Next
        MyObjDefinition.objActiveControl.OldValue = MyObjDefinition.objActiveControl.Oggetto.Text
    End Sub

    ''' <summary>
    ''' Refuses an empty field that has an IndiceMsg (its message, the focus on it, False); else
    ''' writes every bound field into the row with the column's type and returns True.
    ''' </summary>
    Public Function SalvataggioDati(ByVal Form As Control, ByVal Riga As DataRow) As Boolean
        For Each c As Control In Campi(Form)
            Dim Messaggio As Integer = 0
            If TypeOf c Is MyTextBox Then Messaggio = CType(c, MyTextBox).IndiceMsg
            If TypeOf c Is MyComboBox Then Messaggio = CType(c, MyComboBox).IndiceMsg
            If Messaggio <> 0 AndAlso c.Text.Trim.Length = 0 Then
                MessageBox.Show(DescrizioniInLingua(Messaggio), DescrizioniInLingua(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                c.Focus()
                Return False
            End If
        Next

        For Each c As Control In Campi(Form)
            Dim Campo As String = CampoDati(c)
            If Campo.Length = 0 OrElse Not Riga.Table.Columns.Contains(Campo) Then Continue For
            Dim Tipo As Type = Riga.Table.Columns(Campo).DataType
            Dim Valore As Object = c.Text.Trim
            If TypeOf c Is MyDateBox Then
                Valore = CType(c, MyDateBox).Value.Date
            ElseIf TypeOf c Is MyComboBox AndAlso CType(c, MyComboBox).ValueMember.Length > 0 AndAlso CType(c, MyComboBox).SelectedValue IsNot Nothing Then
                Valore = CType(c, MyComboBox).SelectedValue
            End If
            If TypeOf Valore Is String AndAlso Tipo IsNot GetType(String) Then
                If CStr(Valore).Length = 0 Then
                    Valore = If(TypeOf c Is MyNumericBox, CObj(0), DBNull.Value)
                ElseIf Tipo.IsPrimitive OrElse Tipo Is GetType(Decimal) Then
                    Valore = Double.Parse(CStr(Valore), NumberStyles.Any, CultureInfo.CurrentCulture)
                End If
            End If
            Riga(Campo) = If(Valore Is DBNull.Value, Valore, Convert.ChangeType(Valore, Tipo, CultureInfo.CurrentCulture))
        Next
        Return True
    End Function
#End Region

#Region "Immagini"
    Private _ToolbarImageList As ImmaginiSegnaposto
    Private _imlStandard, _imlCheck, _imlMenu, _imlSemafori As ImageList

    ''' <summary>
    ''' Toolbar images by key (48 px), made when first asked for.
    ''' </summary>
    Public ReadOnly Property ToolbarImageList As ImmaginiSegnaposto
        Get
            If _ToolbarImageList Is Nothing Then _ToolbarImageList = New ImmaginiSegnaposto(48)
            Return _ToolbarImageList
        End Get
    End Property
    Public ReadOnly Property imlStandard As ImageList
        Get
            If _imlStandard Is Nothing Then _imlStandard = CreaImageList(20, "ATTACH", "ATTACHWD", "ELIMINA", "IMPOSTA", "LOCK", "PDF", "PRIMO", "ULTIMO")
            Return _imlStandard
        End Get
    End Property
    Public ReadOnly Property imlCheck As ImageList
        Get
            If _imlCheck Is Nothing Then _imlCheck = CreaImageList(20, "ON", "OFF")
            Return _imlCheck
        End Get
    End Property
    Public ReadOnly Property imlMenu As ImageList
        Get
            If _imlMenu Is Nothing Then _imlMenu = CreaImageList(32, "ESCI", "MAIL", "REGISTRA")
            Return _imlMenu
        End Get
    End Property
    Public ReadOnly Property imlSemafori As ImageList
        Get
            If _imlSemafori Is Nothing Then _imlSemafori = CreaImageList(32, "GIALLO", "ROSSO")
            Return _imlSemafori
        End Get
    End Property

    Private Shared Function CreaImageList(ByVal Lato As Integer, ByVal ParamArray Chiavi As String()) As ImageList
        CreaImageList = New ImageList With {.ImageSize = New Size(Lato, Lato), .ColorDepth = ColorDepth.Depth32Bit}
        For Each Chiave As String In Chiavi
            CreaImageList.Images.Add(Chiave, ImmaginiSegnaposto.Crea(Chiave, Lato))
        Next
    End Function

    ''' <summary>
    ''' Placeholder images: a square with the key's name written on it, coloured so that ON/OFF and
    ''' the traffic lights can be told apart.
    ''' </summary>
    Public Class ImmaginiSegnaposto
        Private ReadOnly Lato As Integer
        Private ReadOnly Immagini As New Dictionary(Of String, Image)

        Friend Sub New(ByVal Lato As Integer)
            Me.Lato = Lato
        End Sub

        Default Public ReadOnly Property Item(ByVal Chiave As String) As Image
            Get
                If Not Immagini.ContainsKey(Chiave) Then Immagini(Chiave) = Crea(Chiave, Lato)
                Return Immagini(Chiave)
            End Get
        End Property

        Friend Shared Function Crea(ByVal Chiave As String, ByVal Lato As Integer) As Image
            Dim Sfondo As Color
            Select Case Chiave
                Case "ON" : Sfondo = Color.LimeGreen
                Case "OFF" : Sfondo = Color.WhiteSmoke
                Case "GIALLO" : Sfondo = Color.Gold
                Case "ROSSO", "ELIMINA" : Sfondo = Color.Tomato
                Case Else : Sfondo = Color.LightSteelBlue
            End Select
            Dim Immagine As New Bitmap(Lato, Lato)
            Using g As Graphics = Graphics.FromImage(Immagine)
                g.Clear(Sfondo)
                g.DrawRectangle(Pens.DimGray, 0, 0, Lato - 1, Lato - 1)
                Dim Dimensione As Single = Lato / 3.0F
                Dim Carattere As New Font(FontFamily.GenericSansSerif, Dimensione, FontStyle.Bold, GraphicsUnit.Pixel)
                While g.MeasureString(Chiave, Carattere).Width > Lato AndAlso Dimensione > 4
                    Carattere.Dispose()
                    Dimensione -= 1
                    Carattere = New Font(FontFamily.GenericSansSerif, Dimensione, FontStyle.Bold, GraphicsUnit.Pixel)
                End While
                Using Formato As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString(Chiave, Carattere, Brushes.Black, New RectangleF(0, 0, Lato, Lato), Formato)
                End Using
                Carattere.Dispose()
            End Using
            Return Immagine
        End Function
    End Class
#End Region

#Region "Help"
    ''' <summary>
    ''' Opens Help.html, shipped beside this assembly, at the topic's section ("" opens the top).
    ''' </summary>
    Public Sub Help_Avvia(ByVal Argomento As String)
        Dim Indirizzo As String = New Uri(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ConfigurazioniSoftware).Assembly.Location), "Help.html")).AbsoluteUri
        If Argomento.Trim.Length > 0 Then Indirizzo &= "#" & Argomento.Trim.Replace(" "c, "_"c)
        Call New GestioneWeb().ApriIndirizzo(Indirizzo)
    End Sub
#End Region

End Class
