Namespace Threading
''' <summary>
''' Provides a base class for acquirers which take a lock when they are created, and release it
''' when they are disposed, so that a Using block scopes the lock.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class LockAcquirer
    Implements IDisposable

    Private _LockObject As Object
    Private _Mode As AcquisitionMode

    ''' <summary>
    ''' Creates a new instance of the LockAcquirer class, and acquires the lock.
    ''' </summary>
    ''' <param name="Lock">A reference to the lock.</param>
    ''' <param name="Mode">The mode of access with which to acquire the lock.</param>
    ''' <param name="Timeout">The timeout in milliseconds.</param>
    ''' <remarks></remarks>
    Sub New(Lock As Object, Mode As AcquisitionMode, Timeout As Integer)
        _LockObject = Lock
        _Mode = Mode
        AcquireLock(Timeout)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the LockAcquirer class, and acquires the lock.
    ''' </summary>
    ''' <param name="Lock">A reference to the lock.</param>
    ''' <param name="Mode">The mode of access with which to acquire the lock.</param>
    ''' <param name="Timeout">The timeout, handed on in whole milliseconds.</param>
    ''' <remarks></remarks>
    Sub New(Lock As Object, Mode As AcquisitionMode, Timeout As TimeSpan)
        Me.New(Lock, Mode, CInt(Timeout.TotalMilliseconds))
    End Sub

    ''' <summary>
    ''' Gets or sets the lock against which this LockAcquirer is controlling locks.
    ''' </summary>
    Protected Property LockObject As Object
        Get
            Return _LockObject
        End Get
        Set(value As Object)
            _LockObject = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the mode of access with which the lock is acquired.
    ''' </summary>
    Protected ReadOnly Property Mode As AcquisitionMode
        Get
            Return _Mode
        End Get
    End Property

    ''' <summary>
    ''' Acquires the lock.
    ''' </summary>
    Protected MustOverride Sub AcquireLock(Optional Timeout As Integer = System.Threading.Timeout.Infinite)

    ''' <summary>
    ''' Releases the lock.
    ''' </summary>
    Protected MustOverride Sub ReleaseLock()

    ''' <summary>
    ''' Determines whether or not the lock has been acquired.
    ''' </summary>
    Public MustOverride ReadOnly Property IsLocked As Boolean

    ''' <summary>
    ''' Releases the lock, where it was acquired.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseLock()
    End Sub

End Class
End Namespace
