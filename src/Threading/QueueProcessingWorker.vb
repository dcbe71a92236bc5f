Namespace Threading
''' <summary>
''' Provides a base class to be implemented by classes representing operations in some queue which are
''' to be processed by a QueueProcessingManager.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class QueueProcessingWorker
    Inherits BackgroundWorkerWithCancellationWait

    ''' <summary>
    ''' Retrieves a string uniquely representing the worker. This enables us to determine
    ''' when two workers are dealing with the same WorkItem, and therefore must process them
    ''' sequentially, and also helps prevent a worker from being processed twice.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property Id As String


End Class

End Namespace
