Imports System.ComponentModel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A worker whose work waits on its Gate, or ends early when it is cancelled.
''' </summary>
Public Class TestWorker
    Inherits QueueProcessingWorker

    ''' <summary>
    ''' Shared by every TestWorker, and MaxRunning keeps the peak of Running. The assembly disables
    ''' test parallelization, so only one test's workers touch these at a time.
    ''' </summary>
    Public Shared Running, MaxRunning As Integer
    ''' <summary>
    ''' Gate holds the work back until a test sets it. Started and Ended let tests see each stage
    ''' without polling the worker.
    ''' </summary>
    Public ReadOnly Gate, Started, Ended As New ManualResetEvent(False)
    Public SawCancellation As Boolean
    Private ReadOnly _Id As String

    Sub New(Id As String, Optional Cancellable As Boolean = False, Optional Open As Boolean = False)
        _Id = Id
        ' CancelAndWait only calls CancelAsync when this is True, which lets the tests cover both
        ' cancellable and plain workers.
        WorkerSupportsCancellation = Cancellable
        ' With the gate preset, the work loop ends on its first wait.
        If Open Then Gate.Set()
    End Sub

    Public Overrides ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property

    Private Sub Work(Sender As Object, e As DoWorkEventArgs) Handles Me.DoWork
        ' Increment and peak update share one lock, so MaxRunning never misses a count that
        ' another worker adds at the same moment.
        SyncLock GetType(TestWorker)
            Running += 1
            MaxRunning = Math.Max(MaxRunning, Running)
        End SyncLock
        Started.Set()
        ' Waiting in 10 ms slices lets a pending cancellation be seen while the gate stays closed.
        While Not Gate.WaitOne(10)
            If CancellationPending Then
                SawCancellation = True
                ' Marks the run as cancelled for RunWorkerCompleted.
                e.Cancel = True
                Exit While
            End If
        End While
        Interlocked.Decrement(Running)
        Ended.Set()
    End Sub

    ''' <summary>Opens the gate from another thread a little later, while the caller waits.</summary>
    Public Sub OpenLater()
        ' The 200 ms delay means the caller is already blocked in StopProcessing or CancelAndWait.
        ' A passing test then shows that call waited for a worker it could not cancel.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Thread.Sleep(200)
                                         Gate.Set()
                                     End Sub)
    End Sub
End Class

''' <summary>
''' A manager whose GetNextOperation dequeues from Queue.
''' </summary>
Public Class TestManager
    Inherits QueueProcessingManager

    Public ReadOnly Queue As New Concurrent.ConcurrentQueue(Of TestWorker)
    Public ReadOnly Log As New Concurrent.ConcurrentQueue(Of String)

    Protected Overrides Function GetNextOperation() As QueueProcessingWorker
        Dim Worker As TestWorker = Nothing
        Queue.TryDequeue(Worker)
        ' Logged on every call, even when the queue is empty. The poll test waits for it as proof
        ' that the manager found the queue dry.
        Log.Enqueue("next")
        Return Worker
    End Function

    Protected Overrides Sub OnStartProcessing()
        Log.Enqueue("start")
    End Sub

    Protected Overrides Sub OnStopProcessing()
        Log.Enqueue("stop")
    End Sub

    Public Function IsProcessing(Id As String) As Boolean
        Return IsProcessingOperation(Id)
    End Function

    Public Function NonCancellableInProgress() As Dictionary(Of String, QueueProcessingWorker)
        Return GetOperationsInProgressWhichDoNotSupportCancellation()
    End Function
End Class

Public Class QueueProcessingTests

    Private Const Bound As Integer = 30000

    Private Shared Function NewManager(ParamArray Workers() As TestWorker) As TestManager
        ' A 50 ms poll interval keeps the late-queued worker test quick. A limit of 2 lets five
        ' workers show queued work being held back.
        Dim Manager As New TestManager With {.ConcurrencyLimit = 2, .PollInterval = TimeSpan.FromMilliseconds(50)}
        For Each Worker In Workers
            Manager.Queue.Enqueue(Worker)
        Next
        Return Manager
    End Function

    <Fact>
    Sub StartProcessingRunsAllOperationsWithinTheConcurrencyLimit()
        ' Reset because MaxRunning is shared with workers from earlier tests.
        TestWorker.MaxRunning = 0
        Dim Workers = Enumerable.Range(1, 5).Select(Function(i) New TestWorker(i.ToString())).ToArray()
        Dim Manager = NewManager(Workers)
        Manager.StartProcessing()
        ' With every gate closed, exactly two started and three still queued shows the limit
        ' holding work back.
        Assert.True(SpinWait.SpinUntil(Function() Workers.Count(Function(w) w.Started.WaitOne(0)) = 2, Bound))
        Assert.Equal(3, Manager.Queue.Count)
        For Each Worker In Workers
            Worker.Gate.Set()
        Next
        Assert.True(WaitHandle.WaitAll(Workers.Select(Function(w) w.Ended).ToArray(), Bound))
        Manager.StopProcessing()
        Assert.Equal(2, TestWorker.MaxRunning)
        ' OnStartProcessing must be logged before the first GetNextOperation call.
        Assert.Equal("start", Manager.Log.First())
    End Sub

    <Fact>
    Sub PollPicksUpOperationsQueuedAfterTheQueueRanDry()
        Dim Manager = NewManager()
        Manager.StartProcessing(False)
        Assert.True(SpinWait.SpinUntil(Function() Manager.Log.Contains("next"), Bound))
        Dim Late As New TestWorker("late", Open:=True)
        Manager.Queue.Enqueue(Late)
        ' Late can only run if the manager asks for an operation again after finding the queue
        ' empty.
        Assert.True(Late.Ended.WaitOne(Bound))
        Manager.StopProcessing()
    End Sub

    <Fact>
    Sub StopProcessingCancelsAndWaitsForBusyWorkersAndStartsNothingAfter()
        Dim Cancellable As New TestWorker("c", Cancellable:=True), Plain As New TestWorker("p")
        Dim Manager = NewManager(Cancellable, Plain)
        Manager.StartProcessing()
        Assert.True(Cancellable.Started.WaitOne(Bound) AndAlso Plain.Started.WaitOne(Bound))
        ' Plain cannot be cancelled, so StopProcessing has to wait roughly 200 ms for its gate.
        Plain.OpenLater()
        Manager.StopProcessing()
        Assert.True(Cancellable.SawCancellation)
        ' WaitOne(0) checks without waiting: both workers had ended by the time StopProcessing
        ' returned.
        Assert.True(Cancellable.Ended.WaitOne(0) AndAlso Plain.Ended.WaitOne(0))
        Assert.Contains("stop", Manager.Log)
        Dim Late As New TestWorker("late", Open:=True)
        Manager.Queue.Enqueue(Late)
        ' After stopping, Late must stay in the queue, so the count below is still 1.
        Assert.False(Late.Started.WaitOne(500))
        Assert.Equal(1, Manager.Queue.Count)
    End Sub

    <Fact>
    Sub SameIdCancelsAndReplacesTheRunningWorker()
        Dim Old As New TestWorker("same", Cancellable:=True)
        Dim Manager = NewManager(Old)
        Manager.StartProcessing()
        Assert.True(Old.Started.WaitOne(Bound))
        ' Same Id as the running Old worker, which is expected to be cancelled while the
        ' replacement runs.
        Dim Replacement As New TestWorker("same", Open:=True)
        Manager.Queue.Enqueue(Replacement)
        Assert.True(Replacement.Ended.WaitOne(Bound))
        Assert.True(Old.SawCancellation)

        ' An old worker that ignores the cancel completes normally after its replacement is tracked.
        Dim Stubborn As New TestWorker("kept"), Successor As New TestWorker("kept")
        Dim StubbornCompleted As New ManualResetEvent(False)
        Manager.Queue.Enqueue(Stubborn)
        Assert.True(Stubborn.Started.WaitOne(Bound))
        AddHandler Stubborn.RunWorkerCompleted, Sub() StubbornCompleted.Set()
        Manager.Queue.Enqueue(Successor)
        ' An empty queue means the manager has taken Successor while Stubborn still runs and
        ' ignores cancellation.
        Assert.True(SpinWait.SpinUntil(Function() Manager.Queue.IsEmpty, Bound))
        Stubborn.Gate.Set()
        Assert.True(Successor.Started.WaitOne(Bound) AndAlso StubbornCompleted.WaitOne(Bound))
        ' Stubborn completing after Successor took the Id must not drop "kept" from tracking.
        Assert.True(Manager.IsProcessing("kept"))
        Successor.Gate.Set()
        Manager.StopProcessing()
    End Sub

    <Fact>
    Sub StatusTellsWhatIsBeingProcessed()
        Dim Cancellable As New TestWorker("c", Cancellable:=True), Plain As New TestWorker("p")
        Dim Manager = NewManager(Cancellable, Plain)
        Manager.StartProcessing()
        Assert.True(Cancellable.Started.WaitOne(Bound) AndAlso Plain.Started.WaitOne(Bound))
        Assert.True(Manager.ProcessingOperations)
        ' True because Plain is busy, and only Plain lacks cancellation support.
        Assert.True(Manager.ProcessingOperationsWhichDoNotSupportCancellation)
        Assert.True(Manager.IsProcessing("p"))
        Assert.True(Manager.OperationIsBeingProcessed(Plain))
        Assert.Equal({"p"}, Manager.NonCancellableInProgress().Keys)

        Plain.Gate.Set()
        ' Removal follows the end of the work asynchronously, so the test spins rather than
        ' checking at once.
        Assert.True(SpinWait.SpinUntil(Function() Not Manager.IsProcessing("p"), Bound))
        Assert.True(Manager.ProcessingOperations)
        Assert.False(Manager.ProcessingOperationsWhichDoNotSupportCancellation)
        Assert.False(Manager.OperationIsBeingProcessed(Plain))
        Assert.Empty(Manager.NonCancellableInProgress())

        Cancellable.Gate.Set()
        Assert.True(SpinWait.SpinUntil(Function() Not Manager.ProcessingOperations, Bound))
        Manager.StopProcessing()
    End Sub

    <Fact>
    Sub CancelAndWaitEndsCancellableWorkersAndWaitsForOthers()
        Dim Idle As New TestWorker("idle")
        ' Not busy, so no cancel is asked and the wait returns at once.
        Idle.CancelAndWait()

        Dim Cancellable As New TestWorker("c", Cancellable:=True)
        Cancellable.RunWorkerAsync()
        Assert.True(Cancellable.Started.WaitOne(Bound))
        ' Supports cancellation, so CancelAsync sets CancellationPending and the worker leaves its
        ' loop at its next 10 ms check.
        Cancellable.CancelAndWait()
        Assert.True(Cancellable.SawCancellation AndAlso Cancellable.Ended.WaitOne(0))

        Dim Plain As New TestWorker("p")
        Plain.RunWorkerAsync()
        Assert.True(Plain.Started.WaitOne(Bound))
        Plain.OpenLater()
        ' No cancellation support, so the call just waits until OpenLater sets the gate.
        Plain.CancelAndWait()
        Assert.True(Plain.Ended.WaitOne(0))
        Assert.False(Plain.SawCancellation)
    End Sub

End Class
