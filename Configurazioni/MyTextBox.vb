' The standard text box: an extended text box whose font and maxlength-based width are both scaled
' by a resizing factor. It stores layout positions, a data field name and a reference to an
' associated label for callers. On click or focus, it records itself and its current text in the
' shared MyObjDefinition.objActiveControl; MyNumericBox builds on this behavior.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevComponents.DotNetBar.Controls

Public Class MyTextBox
    Inherits TextBoxX

    Private _DataField As String
    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _IndiceMsg As Integer
    Private _OriginalFont As Font
    Private _Resizing As Double
    Private _lblControlReference As MyLabel


    Public Sub New(Optional ByVal Resizing As Double = 1.0)
        MyBase.New
        AutoSize = False
        ' The standard text box font size times Resizing, rounded by CInt.
        Font = New Font(MyObjDefinition.FontStd.TextBox.Name, CInt(MyObjDefinition.FontStd.TextBox.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        OriginalFont = Font
        ' Kept for Definisci_MaxLength, which scales widths by it.
        Me.Resizing = Resizing
        ' A fixed height, since AutoSize is off.
        Height = MyObjDefinition.HeightStd.TextBox
        BackColor = Color.White
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' A MaxLength of 0 or less changes nothing. Otherwise the width is 8 × Resizing units per
    ''' character, clamped between 30 × Resizing and 750 × Resizing, and all are scaled by the
    ''' screen factor. With Resizing 1.5 and factor 1, a MaxLength of 10 gives 120, and a MaxLength
    ''' of 2 gives 24, raised to 45.
    ''' </summary>
    Public Sub Definisci_MaxLength(Optional ByVal MaxLength As Integer = 0)
        If MaxLength > 0 Then
            Me.MaxLength = MaxLength
            Width = MaxLength * 8 * Resizing * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            If Width < 30 * Resizing * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo Then
                Width = 30 * Resizing * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            ElseIf Width > 750 * Resizing * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo Then
                Width = 750 * Resizing * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
            End If
        End If
    End Sub

    Public Property DataField() As String
        Get
            Return _DataField
        End Get
        Set(ByVal Value As String)
            _DataField = Value
        End Set
    End Property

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

    Public Property Resizing() As Double
        Get
            Return _Resizing
        End Get
        Set(ByVal Value As Double)
            _Resizing = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores a label linked to this box; this class only holds the reference.
    ''' </summary>
    Public Property lblControlReference As MyLabel
        Get
            Return _lblControlReference
        End Get
        Set(ByVal Value As MyLabel)
            _lblControlReference = Value
        End Set
    End Property

    Private Sub MyTextBox_Click(sender As Object, e As EventArgs) Handles Me.Click
        MyGotFocus()
    End Sub

    Private Sub MyTextBox_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        MyGotFocus()
    End Sub

    ''' <summary>
    ''' Changes the active control only on first entry, so OldValue is the text from before editing
    ''' and later clicks do not reselect.
    ''' </summary>
    Private Sub MyGotFocus()
        If Not MyObjDefinition.objActiveControl.Oggetto Is Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Text
            SelectAll()
        End If
    End Sub
End Class
