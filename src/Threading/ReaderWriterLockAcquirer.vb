Namespace Threading
''' <summary>
''' Provides an implementation of the LockAcquirer sceheme for ReaderWriterLocks
''' </summary>
''' <remarks></remarks>
Public Class ReaderWriterLockAcquirer
    Inherits LockAcquirer

    ''' <summary>
    ''' Records whether AcquireLock succeeded, so ReleaseLock never releases a lock that timed out
    ''' or was never taken.
    ''' </summary>
    Private _IsLocked As Boolean

    ''' <summary>
    ''' Creates a new Instance of the ReaderWriterLockAcquirer Class.
    ''' </summary>
    ''' <param name="Lock">A reference to the lock.</param>
    ''' <param name="Mode">The mode of access with which to acquire the lock.</param>
    ''' <param name="Timeout"></param>
    ''' <remarks></remarks>
    Sub New(Lock As System.Threading.ReaderWriterLock, Mode As AcquisitionMode, Optional Timeout As Integer = System.Threading.Timeout.Infinite)
        MyBase.New(Lock, Mode, Timeout)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the ReaderWriterLockAcquirer method.
    ''' </summary>
    ''' <param name="Lock">A reference to the Lock to acquire.</param>
    ''' <param name="Mode">The mode in which to acquire the lock.</param>
    ''' <param name="Timeout"></param>
    ''' <remarks></remarks>
    Sub New(Lock As System.Threading.ReaderWriterLock, Mode As AcquisitionMode, Timeout As TimeSpan)
        MyBase.New(Lock, Mode, Timeout)
    End Sub

    ''' <summary>
    ''' Gets or sets the ReaderWriterLock against which this LockAcquirer
    ''' is controlling locks.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property [Lock] As System.Threading.ReaderWriterLock
        Get
            Return LockObject
        End Get
        Set(value As System.Threading.ReaderWriterLock)
            LockObject = value
        End Set
    End Property

    ''' <summary>
    ''' Acquires the lock.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AcquireLock(Optional Timeout As Integer = System.Threading.Timeout.Infinite)
        Try
            Select Case Mode
                Case AcquisitionMode.Read
                    [Lock].AcquireReaderLock(Timeout)
                    ' A reader request on a thread already holding the writer lock is granted as a
                    ' writer lock, so either flag counts.
                    _IsLocked = Lock.IsReaderLockHeld OrElse Lock.IsWriterLockHeld
                Case AcquisitionMode.Write
                    [Lock].AcquireWriterLock(Timeout)
                    _IsLocked = Lock.IsWriterLockHeld
            End Select
        Catch ex As Exception
            _IsLocked = False
        End Try
    End Sub

    ''' <summary>
    ''' Releases the lock.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ReleaseLock()
        If IsLocked Then
            ' The flag is cleared first, so a second ReleaseLock call releases nothing.
            _IsLocked = False
            Select Case Mode
                Case AcquisitionMode.Read
                    [Lock].ReleaseReaderLock()
                Case AcquisitionMode.Write
                    [Lock].ReleaseWriterLock()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Determines whether or not the lock data (the last acquired lock)
    ''' has been acquired or not.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsLocked As Boolean
        Get
            Select Case Mode
                Case AcquisitionMode.Read
                Case AcquisitionMode.Write
            End Select
            Return _IsLocked
        End Get
    End Property


End Class
End Namespace
