' An extended combo box that shares the sizing and focus conventions of MyTextBox. The font is
' scaled by a resizing factor, and the width can be derived from a maximum length. On click or
' focus, the control records itself and its text in the shared MyObjDefinition.objActiveControl.
' Mouse-wheel scrolling is suppressed so that the wheel cannot change the selection.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Public Class MyComboBox
    Inherits ComboBoxEx
    
    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _IndiceMsg As Integer
    Private _OriginalFont As Font
    Private m_DataField As String


    Public Sub New(Optional Resizing As Double = 1.0)
        MyBase.New
        AutoSize = False
        ' The scaled size is rounded by CInt: a standard size of 9 with Resizing 1.5 gives 13.5,
        ' which rounds to 14.
        Font = New Font(MyObjDefinition.FontStd.ComboBox.Name, CInt(MyObjDefinition.FontStd.ComboBox.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        ' Keeps the starting font so that callers can restore it after changing Font.
        OriginalFont = Font
        Cursor = Cursors.Hand
        ' Items are drawn by the owner and may differ in height, so drawing depends on the
        ' DrawItem/MeasureItem handling of the base control.
        DrawMode = DrawMode.OwnerDrawVariable
        Style = eDotNetBarStyle.StyleManagerControlled
    End Sub

    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Integer)
            _PosizioneRiga = Value
        End Set
    End Property

    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property

    Public Property IndiceMsg() As Integer
        Get
            Return _IndiceMsg
        End Get
        Set(ByVal Value As Integer)
            _IndiceMsg = Value
        End Set
    End Property

    Public Property OriginalFont() As Font
        Get
            Return _OriginalFont
        End Get
        Set(Value As Font)
            _OriginalFont = Value
        End Set
    End Property

    ''' <summary>
    ''' A MaxLength of 0 or less changes nothing. Otherwise the width is 8 units per character,
    ''' clamped between 90 and 350 units, and all three are scaled by the screen width factor. With
    ''' factor 1, a MaxLength of 5 gives 40, raised to 90, and a MaxLength of 50 gives 400, lowered
    ''' to 350.
    ''' </summary>
    Public Sub Definisci_MaxLength(Optional ByVal MaxLength As Integer = 0)
        If MaxLength > 0 Then
            Me.MaxLength = MaxLength
            Width = MaxLength * 8 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            If Width < 90 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo Then
                Width = 90 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            ElseIf Width > 350 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo Then
                Width = 350 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            End If
        End If
    End Sub

    Public Property DataField() As String
        Get
            Return m_DataField
        End Get
        Set(ByVal Value As String)
            If Value <> m_DataField Then
                m_DataField = Value
            End If
        End Set
    End Property

    Private Sub MyComboBox_Click(sender As Object, e As EventArgs) Handles Me.Click
        MyGotFocus()
    End Sub

    Private Sub MyComboBox_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        MyGotFocus()
    End Sub

    ''' <summary>
    ''' Runs only when the control is not already the active control, so OldValue keeps the text
    ''' from the moment of entry. Later clicks do not reselect the text, which lets the user place
    ''' the caret.
    ''' </summary>
    Private Sub MyGotFocus()
        If Not MyObjDefinition.objActiveControl.Oggetto Is Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Text
            SelectAll()
        End If
    End Sub

    Private Sub MyComboBox_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        ' WinForms passes HandledMouseEventArgs for wheel events; setting Handled stops the base
        ' combo box from scrolling through its items.
        CType(e, Windows.Forms.HandledMouseEventArgs).Handled = True
    End Sub
End Class
