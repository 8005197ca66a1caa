' A MonthCalendar with the standard calendar font and a hand cursor, whose weeks start on Monday.
' PosizioneRiga stores a row position for callers.
Imports System.Drawing
Imports System.Windows.Forms

Public Class MyMonthCalendar
    Inherits MonthCalendar

    Private m_PosizioneRiga As Integer


    Public Sub New()
        MyBase.New
        Font = MyObjDefinition.FontStd.MonthCalendar
        Cursor = Cursors.Hand
        FirstDayOfWeek = Day.Monday
    End Sub

    Public Property PosizioneRiga() As Integer
        Get
            Return m_PosizioneRiga
        End Get
        Set(ByVal Value As Integer)
            ' Assigning an equal value leaves the field unchanged.
            If Value <> m_PosizioneRiga Then
                m_PosizioneRiga = Value
            End If
        End Set
    End Property
End Class
