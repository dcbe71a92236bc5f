Namespace Threading
''' <summary>
''' Provides queue-based methods of processing operations that may be executed from any shared queue source.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class QueueProcessingManager
    Private _Enabled As Boolean = False
    Private _ConcurrencyLimit As Integer = 4
    Private _Workers As New Dictionary(Of String, QueueProcessingWorker)
    Private WorkersLock As New Object
    Private QueueLock As New Object
    ''' <summary>
    ''' The interval starts at 60000 ms. The constructor disables the timer, so nothing polls until
    ''' StartProcessing.
    ''' </summary>
    Private PollImpulse As New System.Timers.Timer(TimeSpan.FromMinutes(1).TotalMilliseconds)

    ''' <summary>
    ''' Creates a new instance of the QueueProcessingManager class, with polling initially disabled.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        PollImpulse.Enabled = False
        ' Elapsed fires on a pool thread, so CommenceOperations can run alongside completion
        ' callbacks.
        AddHandler PollImpulse.Elapsed, AddressOf CommenceOperations
    End Sub


    ''' <summary>
    ''' Retrieves a new Queue Processing Worker. Any derived class must implement this function
    ''' in such a way as to retrieve the next operation to be processed from an external source.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function GetNextOperation() As QueueProcessingWorker

    ''' <summary>
    ''' Starts the processing of the QueueProcessingManager instance.
    ''' </summary>
    ''' <param name="bProcessImmediately">True if processing should start immediately or false if we should
    ''' wait until the next poll event before processing.</param>
    ''' <remarks></remarks>
    Public Sub StartProcessing(Optional bProcessImmediately As Boolean = True)

        ' The hook runs before Enabled is set, so setup finishes before the first GetNextOperation
        ' call.
        OnStartProcessing()
        Enabled = True
        If bProcessImmediately Then
            CommenceOperations()
        Else
            ' Without immediate processing, the first work waits one full PollInterval.
            PollImpulse.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Stops the processing of the instance, and disables it.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopProcessing()

        ' The hook runs while workers may still be active.
        OnStopProcessing()
        ' Clearing Enabled first stops the CommenceOperations loop from starting further workers.
        Enabled = False
        PollImpulse.Enabled = False

        SyncLock WorkersLock
            For Each Worker As QueueProcessingWorker In Workers.Values

                ' As long as that worker is currently busy, and supports cancellation,
                ' we're ok to send the cancel signal.
                If Worker.IsBusy AndAlso Worker.WorkerSupportsCancellation Then
                    Worker.CancelAsync()
                End If

            Next

            ' The given fixing operations will now have been asked to cancel. In the event our 
            ' requests were ignored or ineffective, we're going to wait for the given operations
            ' to terminate in any case. Cancellation simply means we tried, but that Operations may
            ' choose to use the background worker cancellation in some other manner and these should
            ' therefore ignore cancellation calls. We are therefore left waiting.
            For Each Worker As QueueProcessingWorker In Workers.Values
                Worker.WaitForTermination()
            Next

            ' At this point, all workers should have completed. Therefore, there's no need to worry
            ' about stopping issues: all workers have stopped.
            Workers.Clear()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Enables the implementing class to perform additional operations as required when processing starts.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnStartProcessing()
    End Sub

    ''' <summary>
    ''' Enables the implementing class to perform additional operatins as required when processing stops.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnStopProcessing()
    End Sub

    ''' <summary>
    ''' Determines if there are any operations currently being processed, for which the workers do
    ''' not support the process of aborting early.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ProcessingOperationsWhichDoNotSupportCancellation As Boolean
        Get
            Dim result As Boolean = False
            SyncLock WorkersLock
                For Each Worker As QueueProcessingWorker In Workers.Values
                    If Worker.IsBusy AndAlso Not Worker.WorkerSupportsCancellation Then
                        result = True
                        Exit For
                    End If
                Next
            End SyncLock
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Determines if the current instance is processing any operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ProcessingOperations As Boolean
        Get
            Dim result As Boolean = False
            SyncLock WorkersLock
                For Each Worker As QueueProcessingWorker In Workers.Values
                    If Worker.IsBusy Then
                        result = True
                        Exit For
                    End If
                Next
            End SyncLock
            Return result
        End Get
    End Property


    ''' <summary>
    ''' Commences the processing of operations up to the ConcurrencyLimit defined for the class instance.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub CommenceOperations()

        ' Disable the polling mechanism while we do our processing...
        PollImpulse.Enabled = False

        ' The poll timer and completion callbacks may run this at once: QueueLock keeps the count
        ' check and the start of the next operation together, so ConcurrencyLimit holds.
        SyncLock QueueLock
            While (Enabled) AndAlso (ActiveWorkerCount < ConcurrencyLimit)
                ' False only when GetNextOperation returns Nothing. A duplicate Id still counts as
                ' progress, so the loop keeps asking.
                If Not CommenceNextOperation() Then
                    ' no further operations to commence: terminate the loop
                    Exit While
                End If
            End While
        End SyncLock


        ' Re-enable the polling mechanism once we done (until the next polling event).
        PollImpulse.Enabled = True

    End Sub

    ''' <summary>
    ''' Commences processing of the next operation.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CommenceNextOperation() As Boolean

        Dim ArgsSet As Boolean = False
        Dim NewOperation As QueueProcessingWorker = GetNextOperation()
        ArgsSet = NewOperation IsNot Nothing

        If ArgsSet Then

            ' Check for an existing operation instance in the workers table, and if there is one, 
            ' cancel it...
            SyncLock WorkersLock
                ' A worker already tracked under the same Id is cancelled, waited for and removed,
                ' so the new instance replaces it.
                If OperationIsBeingProcessed(NewOperation) Then
                    Workers(NewOperation.Id).CancelAndWait()
                    Workers.Remove(NewOperation.Id)
                End If
            End SyncLock

            AddHandler NewOperation.RunWorkerCompleted, AddressOf OnOperationComplete
            SyncLock WorkersLock
                ' only add this worker if we don't already have a worker with this id. Otherwise this means it
                ' is currently processing: adding it again would overwrite the active worker, which would be
                ' a bad idea.
                If Not Workers.ContainsKey(NewOperation.Id) Then
                    Workers.Add(NewOperation.Id, NewOperation)
                    NewOperation.RunWorkerAsync()
                End If

            End SyncLock

        End If
        Return ArgsSet
    End Function

    ''' <summary>
    ''' Returns a boolean value indicating whether or not the operation represented
    ''' by the given fixing record is currently being processed.
    ''' </summary>
    ''' <param name="Operation">The operation record to check.</param>
    ''' <returns>A boolean value indicating whether or not the given operation is
    ''' currently being processed.</returns>
    ''' <remarks></remarks>
    Function OperationIsBeingProcessed(Operation As QueueProcessingWorker) As Boolean

        Dim result As Boolean = False
        SyncLock WorkersLock
            result = Workers.ContainsKey(Operation.Id)
        End SyncLock
        Return result

    End Function

    ''' <summary>
    ''' Handles the completion of an operation. This means we detach the operation from the container
    ''' and we try to ascertain whether or not there are any operations in the queue, upon which we'll
    ''' trigger commencement if ActiveWorkerCount < ConcurrencyLimit
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="Info"></param>
    ''' <remarks></remarks>
    Private Sub OnOperationComplete(Sender As Object, Info As System.ComponentModel.RunWorkerCompletedEventArgs)

        Dim AsWorker As QueueProcessingWorker = Sender
        RemoveHandler AsWorker.RunWorkerCompleted, AddressOf OnOperationComplete
        ' Cancelled workers stay tracked. Whoever cancelled them removes them, either
        ' CommenceNextOperation or the Clear in StopProcessing, and they do not trigger new work.
        If Not (Info.Cancelled) Then
            ' remove the worker from the workers container if it was not cancelled: otherwise,
            ' it'll have been aborted externally.
            SyncLock WorkersLock
                ' Removing the entry first frees a slot below ConcurrencyLimit before looking for
                ' more work. A replacement under the same Id may already hold it: that one stays.
                If Workers.ContainsKey(AsWorker.Id) AndAlso Workers(AsWorker.Id) Is AsWorker Then
                    Workers.Remove(AsWorker.Id)
                End If
            End SyncLock

            ' try to commence the next operation (if any).
            CommenceOperations()
        End If


    End Sub

    ''' <summary>
    ''' Determines whether or not the process should be enabled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating the number of operations which may be processed concurrently.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property ConcurrencyLimit As Integer
        Get
            Return _ConcurrencyLimit
        End Get
        Set(value As Integer)
            ' Not validated. Zero or a negative value stops any new work from starting.
            _ConcurrencyLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating the current number of workers processing operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property ActiveWorkerCount As Integer
        Get
            Dim result As Integer = 0
            SyncLock WorkersLock
                ' Counts every tracked entry, busy or not.
                result = Workers.Count
            End SyncLock
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Determines whether or not the given operation id is currently being processed.
    ''' </summary>
    ''' <param name="OperationId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsProcessingOperation(OperationId As String) As Boolean

        Dim result As Boolean = False
        SyncLock WorkersLock
            result = Workers.ContainsKey(OperationId)
        End SyncLock
        Return result

    End Function

    ''' <summary>
    ''' Retrieves a set of operations currently in progress which do not support the process
    ''' of being cancelled early.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetOperationsInProgressWhichDoNotSupportCancellation() As Dictionary(Of String, QueueProcessingWorker)

        ' Includes idle workers, unlike the IsBusy check in
        ' ProcessingOperationsWhichDoNotSupportCancellation. A new dictionary is returned so
        ' callers can enumerate it without the lock.
        Dim ops As New Dictionary(Of String, QueueProcessingWorker)
        SyncLock WorkersLock
            For Each op As QueueProcessingWorker In Workers.Values
                If Not op.WorkerSupportsCancellation Then
                    ops.Add(op.Id, op)
                End If
            Next
        End SyncLock
        Return ops

    End Function


    ''' <summary>
    ''' Gets or sets a list of workers which are currently processing Operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property Workers As Dictionary(Of String, QueueProcessingWorker)
        Get
            ' Callers must hold WorkersLock while reading or changing this dictionary.
            Return _Workers
        End Get
    End Property


    ''' <summary>
    ''' Gets or sets a value used to modify the rate at which the system polls for operations
    ''' to process, by effecting the Poll Impulse to trip at more or less regular intervals.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PollInterval As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(PollImpulse.Interval)
        End Get
        Set(value As TimeSpan)
            ' Milliseconds, so 30 seconds becomes 30000. Timer rejects zero or negative intervals
            ' with ArgumentException.
            PollImpulse.Interval = value.TotalMilliseconds
        End Set
    End Property

End Class


End Namespace
