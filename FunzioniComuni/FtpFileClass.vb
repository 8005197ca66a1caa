''' <summary>
''' Pairs a file name with its last update time, defaulting to empty and MinValue.
''' </summary>
Public Class FtpFileClass
    Public Property FileName As String = String.Empty
    Public Property LastUpdate As DateTime = DateTime.MinValue

End Class
