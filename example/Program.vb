''' <summary>
''' A caller's part: a manager that dequeues words, and a worker that prints its word.
''' </summary>
Public Class WordManager
    Inherits QueueProcessingManager

    ''' <summary>
    ''' Filled once by the constructor and drained by GetNextOperation, which the manager may call
    ''' from other threads, so a concurrent queue is used.
    ''' </summary>
    Public ReadOnly Words As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly Done As System.Threading.CountdownEvent

    Sub New(Words() As String)
        For Each Word In Words
            Me.Words.Enqueue(Word)
        Next
        ' One count per word, and each worker signals once as its work ends. With no arguments the
        ' count is zero, so the event starts set and Main's Wait returns at once.
        Done = New System.Threading.CountdownEvent(Words.Length)
    End Sub

    Protected Overrides Function GetNextOperation() As QueueProcessingWorker
        Dim Word As String = Nothing
        ' TryDequeue leaves Word as Nothing once the words run out, and Nothing is returned then.
        ' So one worker is made per queued word.
        Return If(Words.TryDequeue(Word), New WordWorker(Word, Done), Nothing)
    End Function
End Class

Public Class WordWorker
    Inherits QueueProcessingWorker

    Private ReadOnly Word As String
    Private ReadOnly Done As System.Threading.CountdownEvent

    Sub New(Word As String, Done As System.Threading.CountdownEvent)
        Me.Word = Word
        Me.Done = Done
    End Sub

    Public Overrides ReadOnly Property Id As String
        Get
            Return Word
        End Get
    End Property

    Private Sub Work(Sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles Me.DoWork
        Console.WriteLine("processed: " & Word)
        ' Signalled only after the line is printed, so Main cannot pass its Wait while a word is
        ' still unprinted.
        Done.Signal()
    End Sub
End Class

Module Program
    Sub Main(Args() As String)
        Dim Manager As New WordManager(Args) With {.ConcurrencyLimit = 2}
        Manager.StartProcessing()
        ' Because of this wait, StopProcessing runs only after every worker has signalled Done.
        Manager.Done.Wait()
        Manager.StopProcessing()
        Console.WriteLine("queue: {0} word(s) processed, processing stopped", Args.Length)

        Dim RwLock As New System.Threading.ReaderWriterLock
        Using Reader As New ReaderWriterLockAcquirer(RwLock, AcquisitionMode.Read, 1000)
            Console.WriteLine("reader lock: IsLocked = {0}", Reader.IsLocked)
        End Using
        ' The TimeSpan overload passes on whole milliseconds, here 1000. The read lock above was
        ' already released by Dispose at its End Using.
        Using Writer As New ReaderWriterLockAcquirer(RwLock, AcquisitionMode.Write, TimeSpan.FromSeconds(1))
            Console.WriteLine("writer lock: IsLocked = {0}", Writer.IsLocked)
        End Using

        For Each Span In {TimeSpan.FromSeconds(45), TimeSpan.FromMinutes(90), TimeSpan.FromDays(2.25)}
            Console.WriteLine("{0} -> {1}", Span, Span.ToFriendlyString())
        Next
        For Each Candidate In {GetType(Integer), GetType(Double?), GetType(String)}
            Console.WriteLine("{0}.IsNumeric = {1}", Candidate, Candidate.IsNumeric())
        Next
        Console.WriteLine("Double.IsConvertableFrom(Decimal) = {0}", GetType(Double).IsConvertableFrom(GetType(Decimal)))
        Console.WriteLine("Int32.IsConvertableFrom(Int64) = {0}", GetType(Integer).IsConvertableFrom(GetType(Long)))
        For Each Found In GetType(QueueProcessingWorker).FindImplementingTypes(AppDomain.CurrentDomain.BaseDirectory)
            Console.WriteLine("implements QueueProcessingWorker: " & Found.FullName)
        Next
    End Sub
End Module
