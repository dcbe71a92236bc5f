Namespace Threading
''' <summary>
''' Provides a BackgroundWorker whose owner can wait for its work to terminate, optionally after
''' asking it to cancel.
''' </summary>
''' <remarks></remarks>
Public Class BackgroundWorkerWithCancellationWait
    Inherits System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Set when DoWork has ended, and cleared again before RunWorkerCompleted is raised.
    ''' </summary>
    Private WorkEnded As New System.Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Blocks until the work of the worker has ended. Returns at once when it is not running.
    ''' </summary>
    ''' <remarks>IsBusy stays True until RunWorkerCompleted has been posted, which may need the
    ''' waiting thread, so the end of DoWork ends the wait as well. RunWorkerCompleted handlers are
    ''' never waited for.</remarks>
    Public Sub WaitForTermination()
        While IsBusy AndAlso Not WorkEnded.WaitOne(10)
        End While
    End Sub

    ''' <summary>
    ''' Asks the worker to cancel where it is busy and supports cancellation, then waits for its
    ''' work to terminate.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelAndWait()
        If IsBusy AndAlso WorkerSupportsCancellation Then
            CancelAsync()
        End If
        WaitForTermination()
    End Sub

    Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)
        Try
            MyBase.OnDoWork(e)
        Finally
            WorkEnded.Set()
        End Try
    End Sub

    Protected Overrides Sub OnRunWorkerCompleted(e As System.ComponentModel.RunWorkerCompletedEventArgs)
        WorkEnded.Reset()
        MyBase.OnRunWorkerCompleted(e)
    End Sub

End Class
End Namespace
