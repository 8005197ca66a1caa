' Turns MyTextBox into a right-aligned numeric input. Definisci_Limiti sets the bounds, the
' decimal places and a width that fits them. KeyDown and KeyPress filter keys as they are typed:
' KeyDown decides from the physical key, and KeyPress from the produced character. LostFocus then
' clamps the text to the bounds or rounds it.
Imports System.Globalization
Imports System.Windows.Forms

Public Class MyNumericBox
    Inherits MyTextBox

    Private m_Maximum As Double
    Private m_Minimum As Double
    Private m_DecimalPlaces As Integer
    ''' <summary>
    ''' Set by KeyDown and read by the KeyPress that follows for the same key.
    ''' </summary>
    Private AccettaChar As Boolean


    Public Sub New()
        MyBase.New
        TextAlign = HorizontalAlignment.Right
    End Sub

    ''' <summary>
    ''' A Max or Min of 0 leaves that bound as it was, so neither bound can be set to 0 here.
    ''' DecimalPlaces is always overwritten. The width allows 9 units per character of Max plus one
    ''' per decimal, with a minimum of 40 units, all scaled by the screen factor. Max 1000 with 2
    ''' decimals gives (4 + 2) × 9 = 54.
    ''' </summary>
    Public Sub Definisci_Limiti(Optional ByVal Max As Integer = 0, Optional Min As Integer = 0, Optional Decimali As Integer = 0)
        If Max <> 0 Then
            Maximum = Max
        End If
        If Min <> 0 Then
            Minimum = Min
        End If
        DecimalPlaces = Decimali
        Width = (Max.ToString.Length + Decimali) * 9 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
        If Width < 40 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo Then
            Width = 40 * MyObjDefinition.Constants.Screen.Width_FattoreMoltiplicativo
        End If
    End Sub


    Public Property Maximum() As Double
        Get
            Return m_Maximum
        End Get
        Set(ByVal Value As Double)
            If Value <> m_Maximum Then
                m_Maximum = Value
            End If
        End Set
    End Property

    Public Property Minimum() As Double
        Get
            Return m_Minimum
        End Get
        Set(ByVal Value As Double)
            If Value <> m_Minimum Then
                m_Minimum = Value
            End If
        End Set
    End Property

    Public Property DecimalPlaces() As Integer
        Get
            Return m_DecimalPlaces
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_DecimalPlaces Then
                m_DecimalPlaces = Value
            End If
        End Set
    End Property

    Private Sub MyNumericBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        AccettaChar = True
        ' Only top-row digits, numpad digits and Backspace count as accepted keys; separators are
        ' handled by the character in KeyPress.
        If (e.KeyCode < Keys.D0 Or e.KeyCode > Keys.D9) AndAlso (e.KeyCode < Keys.NumPad0 Or e.KeyCode > Keys.NumPad9) AndAlso e.KeyCode <> Keys.Back Then
            AccettaChar = False
        End If
    End Sub

    Private Sub MyNumericBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        Dim Testo As String = Text
        Select Case e.KeyChar
            ' A separator is dropped when no decimals are allowed or when the text already has
            ' one. Otherwise it becomes the culture's currency decimal separator; under an Italian
            ' culture, typing "." inserts ",".
            Case ",", "."
                If DecimalPlaces = 0 Then
                    e.KeyChar = String.Empty
                ElseIf Testo.Contains(",") Or Testo.Contains(".") Then
                    e.KeyChar = String.Empty
                ElseIf CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "," Then
                    If e.KeyChar = "." Then
                        e.KeyChar = ","
                    End If
                Else
                    If e.KeyChar = "," Then
                        e.KeyChar = "."
                    End If
                End If
            Case Else
                ' The character itself is checked too: Shift or the keyboard layout can make a
                ' digit key give a symbol.
                If AccettaChar = False OrElse Not (Char.IsDigit(e.KeyChar) OrElse e.KeyChar = vbBack) Then
                    e.KeyChar = String.Empty
                    Exit Sub
                End If
        End Select

        ' The maximum check is skipped for empty text, for Backspace, while text is selected
        ' (typing will replace it), and for text that is not numeric.
        If Text.Length = 0 Then Exit Sub
        If e.KeyChar = vbBack Then Exit Sub
        If SelectionLength > 0 Then Exit Sub
        If IsNumeric(Text) = False Then Exit Sub

        ' The check uses the text before the new character is added. With Maximum 100, a text of
        ' "100" still accepts another "0" and becomes "1000"; LostFocus then clamps it back to
        ' 100.
        If Convert.ToDouble(Text) > Maximum Then
            e.KeyChar = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Empty text is left empty. Non-numeric text becomes Minimum. Values outside the bounds become
    ''' the nearer bound, and values within them are rounded to DecimalPlaces with Math.Round's
    ''' default rounding to even: with 0 places, 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Private Sub MyNumericBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        If Text.Length = 0 Then
            Exit Sub
        End If
        If IsNumeric(Text) = False Then
            Text = Minimum.ToString
            Exit Sub
        End If
        If Convert.ToDouble(Text) > Maximum Then
            Text = Maximum.ToString
        ElseIf Convert.ToDouble(Text) < Minimum Then
            Text = Minimum.ToString
        Else
            Text = Math.Round(Convert.ToDouble(Text), DecimalPlaces).ToString
        End If
    End Sub
End Class
