''' <summary>
''' Downloads a page's text on a background thread that the constructor starts, while a Windows
''' Forms timer on the constructing thread polls every 50 ms and raises the shared WebHtml_Done
''' event once that thread has ended. A failure is caught and stored and leaves the HTML empty, and
''' the elapsed milliseconds are recorded in both cases, so handlers read results through the
''' properties instead of catching exceptions.
''' </summary>
Public Class WEBhtml
    Private thrd As System.Threading.Thread
    Private Err As System.Exception
    Private BytesUsed As ULong = 0
    Private Time As UInteger = 0
    Private Html As String = ""
    Private Url As String
    ''' <summary>
    ''' The event is Shared, so every handler hears every instance finish; the sender argument tells
    ''' which download completed.
    ''' </summary>
    Public Shared Event WebHtml_Done(ByRef sender As WEBhtml)
    ''' <summary>
    ''' A Forms timer ticks only while the constructing thread pumps messages, so without a message
    ''' loop the event never fires.
    ''' </summary>
    Private tmr As New System.Windows.Forms.Timer

    Friend Shared Sub RaiseDone(ByRef wh As WEBhtml)
        RaiseEvent WebHtml_Done(wh)
    End Sub

    Private Sub initialize()
        tmr.Interval = 50
        AddHandler tmr.Tick, AddressOf Tick
        tmr.Enabled = True
        tmr.Start()
    End Sub

    Sub New(ByVal Url As String)
        Me.Url = Url
        thrd = New System.Threading.Thread(AddressOf ScaricaPagina)
        initialize()
        thrd.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If thrd.IsAlive = False Then
            tmr.Enabled = False
            RaiseDone(Me)
        End If
    End Sub

    Private Sub ScaricaPagina()
        Dim startTime As Integer = My.Computer.Clock.TickCount
        Try
            Dim Client As New System.Net.WebClient
            Html = Client.DownloadString(Url)
            Time = CUInt(My.Computer.Clock.TickCount - startTime)
        Catch ex As System.Exception
            Err = ex
            Time = CUInt(My.Computer.Clock.TickCount - startTime)
            Html = ""
        End Try
    End Sub
    Public ReadOnly Property Exception() As System.Exception
        Get
            Return Err
        End Get
    End Property
    Public ReadOnly Property TimeTook() As UInteger
        Get
            Return Time
        End Get
    End Property
    Public ReadOnly Property Bytes() As ULong
        Get
            Return BytesUsed
        End Get
    End Property
    Public ReadOnly Property GetHtml() As String
        Get
            Return Html
        End Get
    End Property
    Public ReadOnly Property IsReady() As Boolean
        Get
            Return Not thrd.IsAlive
        End Get
    End Property
End Class
