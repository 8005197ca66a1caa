' Defines the standard label: a rounded, lavender-backed ReflectionLabel with blue centered text.
' It auto-sizes and has reflection turned off. Its font is scaled by an optional resizing factor,
' and the starting font is kept in OriginalFont. The other properties only store layout positions,
' a description index and a multiline flag for callers, and nothing in this class reads them.
Imports System.Drawing
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Public Class MyLabel
    Inherits ReflectionLabel

    Private _IndiceDescrizione As Integer
    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _OriginalFont As Font
    ''' <summary>
    ''' Defaults to True; the class only stores this flag.
    ''' </summary>
    Private _IsMultiLine As Boolean = True


    Public Sub New(Optional ByVal Resizing As Double = 1.0)
        MyBase.New()
        AutoSize = True
        Text = String.Empty
        ' The font size is the standard label size times Resizing, rounded to an integer by CInt.
        Font = New Font(MyObjDefinition.FontStd.Label.Name, CInt(MyObjDefinition.FontStd.Label.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        OriginalFont = Font
        ' Set to false so that tabbing skips labels.
        TabStop = False
        BackgroundStyle.TextAlignment = eStyleTextAlignment.Center
        BackgroundStyle.CornerType = eCornerType.Rounded
        BackgroundStyle.BackColorGradientAngle = 45
        BackgroundStyle.BackColor = Color.Lavender
        BackgroundStyle.TextColor = Color.MediumBlue
        ' The label takes the standard text box height, so it lines up with the inputs beside it.
        Height = MyObjDefinition.HeightStd.TextBox
        ReflectionEnabled = False
    End Sub

    Public Property IndiceDescrizione() As Integer
        Get
            Return _IndiceDescrizione
        End Get
        Set(ByVal Value As Integer)
            _IndiceDescrizione = Value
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

    Public Property OriginalFont() As Font
        Get
            Return _OriginalFont
        End Get
        Set(Value As Font)
            _OriginalFont = Value
        End Set
    End Property

    Public Property IsMultiLine() As Boolean
        Get
            Return _IsMultiLine
        End Get
        Set(ByVal Value As Boolean)
            _IsMultiLine = Value
        End Set
    End Property

End Class
