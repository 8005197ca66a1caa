Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Standard fonts and heights of the controls, and the control that has the focus: usable before
''' any ConfigurazioniSoftware exists, since controls are built as field initialisers.
''' </summary>
Public NotInheritable Class MyObjDefinition

    Public Shared ReadOnly Property Constants As New ConstantsClass
    Public Shared ReadOnly Property FontStd As New FontStdClass
    Public Shared ReadOnly Property HeightStd As New HeightStdClass
    Public Shared ReadOnly Property objActiveControl As New ActiveControlClass

    Public Class FontStdClass
        Public ReadOnly Property Menu As New Font("Trebuchet MS", 9, FontStyle.Regular, GraphicsUnit.Point)
        Public ReadOnly Property Form As New Font("Trebuchet MS", 9, FontStyle.Regular, GraphicsUnit.Point)
        Public ReadOnly Property Label As New Font("Trebuchet MS", 10, FontStyle.Regular, GraphicsUnit.Point)
        Public ReadOnly Property TextBox As New Font("Trebuchet MS", 10, FontStyle.Regular, GraphicsUnit.Point)
        Public ReadOnly Property ComboBox As New Font("Trebuchet MS", 10, FontStyle.Regular, GraphicsUnit.Point)
        Public ReadOnly Property MonthCalendar As New Font("Trebuchet MS", 9, FontStyle.Regular, GraphicsUnit.Point)
    End Class

    Public Class HeightStdClass
        ''' <summary>
        ''' The text box font's line height plus room for the border.
        ''' </summary>
        Public ReadOnly Property TextBox As Integer = FontStd.TextBox.Height + 8
    End Class

    ''' <summary>
    ''' Oggetto starts as a blank control, so forms can compare its text before any field had the
    ''' focus.
    ''' </summary>
    Public Class ActiveControlClass
        Public Property Oggetto As Control = New Control
        Public Property OldValue As String = String.Empty
    End Class

End Class
