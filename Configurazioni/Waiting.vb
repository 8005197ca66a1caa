' Shows a modal wait dialog with a progress bar and a step label for a sequence of named
' operations. The caller fills OperationsInProgress, may supply cumulative seconds from an earlier
' run in LastExecutionProgress, and calls WaitingStart, which blocks in ShowDialog. While the
' dialog is shown, NextStep is called once for each finished step. A one-second timer advances the
' bar and rescales its pace against the earlier timings. Once every step is done, three faster
' ticks run before WaitingEnd closes the dialog and stores the new timings.
Imports FunzioniComuni
Imports Configurazioni.ConstantsClass
Imports System.Data.SqlClient
Imports System.Threading
Imports DevComponents.DotNetBar

Public Class Waiting

    Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    Private ReadOnly ProgressExport As New MyProgressBar
    Private ReadOnly lblInProcess As New MyLabel(1)
    Private ReadOnly WaitingTimer As New System.Windows.Forms.Timer

    Private StartingTime As Date
    Public Property LastExecutionProgress As New List(Of Int32)
    Public Property ActiveExecutionProgress As New List(Of Int32)
    Public Property OperationsInProgress As New List(Of String)
    Private ActiveOperation As Int32
    Public Property IsAlive As Boolean = True
    Private ExecutedTimes As Int32 = 0
    Private LastExecutedProcess As Int32 = 0
    Private ExecutedTimesEnd As Int32 = 0

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Cursor = Cursors.WaitCursor

        AddHandler WaitingTimer.Tick, AddressOf WaitingTimer_Tick

        Visible = False

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")


        With ProgressExport
            .Top = My.Computer.Screen.Bounds.Height * 0.02
            .Height = My.Computer.Screen.Bounds.Height * 0.03
            .Left = My.Computer.Screen.Bounds.Width * 0.01
            .Width = My.Computer.Screen.Bounds.Width * 0.5
            .Visible = True
            Controls.Add(ProgressExport)
        End With

        With lblInProcess
            .Top = ProgressExport.Top + ProgressExport.Height + My.Computer.Screen.Bounds.Width * 0.01
            .Left = ProgressExport.Left
            .BackgroundStyle.TextAlignment = eStyleTextAlignment.Near
            .BackgroundStyle.PaddingLeft = 5
            Controls.Add(lblInProcess)
        End With
        Width = ProgressExport.Left * 2 + ProgressExport.Width

        ConfiguraOggetti()

        Visible = True

    End Sub

    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        lblInProcess.Width = ProgressExport.Width
        lblInProcess.Height = My.Computer.Screen.Bounds.Height * 0.03

        Height = lblInProcess.Top + lblInProcess.Height + My.Computer.Screen.Bounds.Height * 0.035

        CenterToScreen()

    End Sub

    Public Sub WaitingStart()


        WaitingTimer.Interval = 1000

        If LastExecutionProgress.Count = 0 Then
            ' With no history each step is assumed to take an equal share of 100, for example 25
            ' for four operations. An empty OperationsInProgress divides by zero here, so at least
            ' one entry is required.
            LastExecutionProgress.Add(100 / OperationsInProgress.Count)
        End If

        ' Scales the last recorded time up to all operations and adds 10% headroom. The default 25
        ' with four operations gives 100, then 110; a history of 5, 12 and 30 seconds for three
        ' operations gives 30, then 33.
        ProgressExport.Maximum = LastExecutionProgress.Item(LastExecutionProgress.Count - 1) * OperationsInProgress.Count / LastExecutionProgress.Count
        ProgressExport.Maximum = ProgressExport.Maximum * 1.1
        ProgressExport.Value = 1

        WaitingTimer.Start()

        StartingTime = Now

        ShowDialog()

    End Sub

    Private Sub WaitingTimer_Tick(ByVal sender As System.Object, ByVal e As EventArgs)

        ' Finishing phase: the interval drops to 1000, then 500 ms, and the bar closes half of the
        ' remaining gap on each tick, so 40 of 110 becomes 75, then 92. The third tick ends the
        ' dialog.
        If ActiveOperation = OperationsInProgress.Count Then
            ExecutedTimesEnd += 1
            WaitingTimer.Interval = 1000 / ExecutedTimesEnd
            ProgressExport.Value = ProgressExport.Value + ((ProgressExport.Maximum - ProgressExport.Value) / 2)
            If ExecutedTimesEnd >= 3 Then
                WaitingEnd()
            End If
        Else
            ' While steps run, the bar creeps up one unit per tick but stays at least 3 below
            ' Maximum, leaving room for the finishing phase.
            If ProgressExport.Value < ProgressExport.Maximum - 3 Then
                ProgressExport.Value += 1
            End If

            If LastExecutedProcess < ActiveOperation Then
                ' After a step finishes, the interval is scaled by the current value over the
                ' earlier run's time for that step. With interval 1000, value 20 and a recorded
                ' 10, the interval becomes 2000 ms, which slows a bar that is running ahead. A
                ' recorded 0 uses 10 instead, and a missing entry leaves the interval unchanged.
                If LastExecutionProgress.Count <= LastExecutedProcess OrElse LastExecutionProgress.Item(LastExecutedProcess) = 0 Then
                    If LastExecutionProgress.Count > LastExecutedProcess Then
                        WaitingTimer.Interval = WaitingTimer.Interval * ProgressExport.Value / 10
                    End If
                Else
                    If LastExecutionProgress.Count > LastExecutedProcess Then
                        WaitingTimer.Interval = WaitingTimer.Interval * ProgressExport.Value / LastExecutionProgress.Item(LastExecutedProcess)
                    End If
                End If

                LastExecutedProcess = ActiveOperation
            End If
        End If

        If IsAlive Then
            ExecutedTimes += 1

            ' Shows the current step's name followed by one to five dots, which cycle with each
            ' tick.
            lblInProcess.Text = OperationsInProgress.Item(LastExecutedProcess) & New String("."c, ExecutedTimes)

            If ExecutedTimes = 5 Then
                ExecutedTimes = 0
            End If
        End If

    End Sub

    Public Sub NextStep()

        ActiveOperation += 1
        ' Stores cumulative whole seconds since WaitingStart, the form that LastExecutionProgress
        ' expects on a later run.
        ActiveExecutionProgress.Add(DateDiff(DateInterval.Second, StartingTime, Now))
    End Sub

    Private Sub WaitingEnd()

        ProgressExport.Value = ProgressExport.Maximum
        WaitingTimer.Stop()


        ' Pads the timings with the current elapsed time for any counted but unrecorded steps, so
        ' the stored list has one entry per step.
        For i As Int32 = ActiveExecutionProgress.Count To ActiveOperation - 1
            ActiveExecutionProgress.Add(DateDiff(DateInterval.Second, StartingTime, Now))
        Next


        LastExecutionProgress = ActiveExecutionProgress

        IsAlive = False
        Close()

    End Sub

End Class
