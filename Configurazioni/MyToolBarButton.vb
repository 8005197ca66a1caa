' A push-style ToolBarButton that stores a description index for callers; setting an equal value
' changes nothing.
Imports System.Windows.Forms
Public Class MyToolBarButton
    Inherits ToolBarButton

    Private m_IndiceDescrizione As Integer


    Public Sub New()
        Style = ToolBarButtonStyle.PushButton
    End Sub

    Public Property IndiceDescrizione() As Integer
        Get
            Return m_IndiceDescrizione
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_IndiceDescrizione Then
                m_IndiceDescrizione = Value
            End If
        End Set
    End Property
End Class
