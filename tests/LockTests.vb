''' <summary>
''' Checks that ReaderWriterLockAcquirer holds a ReaderWriterLock only inside its Using block, and
''' holds nothing after a timed-out acquisition. The lock is owned per thread, so contention comes
''' from a second thread: a helper thread tries for the writer lock, or a reader thread holds the
''' lock while the test thread times out.
''' </summary>
Public Class LockTests

    Private Shared Function OtherThreadGetsWriterLock(RwLock As ReaderWriterLock) As Boolean
        Dim Result As Boolean = False
        Dim Other As New Thread(Sub()
                                    Try
                                        ' Granted only once no reader lock remains. On timeout
                                        ' ReaderWriterLock throws ApplicationException, which
                                        ' leaves Result False.
                                        RwLock.AcquireWriterLock(30000)
                                        Result = True
                                        RwLock.ReleaseWriterLock()
                                    Catch ex As ApplicationException
                                    End Try
                                End Sub)
        Other.Start()
        Other.Join()
        Return Result
    End Function

    <Fact>
    Sub ReadLockIsHeldInsideUsingAndReleasedAfter()
        Dim RwLock As New ReaderWriterLock
        Using Acquirer As New ReaderWriterLockAcquirer(RwLock, AcquisitionMode.Read, 30000)
            Assert.True(Acquirer.IsLocked)
            Assert.True(RwLock.IsReaderLockHeld)
        End Using
        Assert.False(RwLock.IsReaderLockHeld)
        Assert.True(OtherThreadGetsWriterLock(RwLock))
    End Sub

    <Fact>
    Sub WriteLockTimesOutWhileAnotherThreadReadsAndReleasesNothing()
        Dim RwLock As New ReaderWriterLock
        Dim Held As New ManualResetEvent(False), Done As New ManualResetEvent(False)
        Dim Reader As New Thread(Sub()
                                     RwLock.AcquireReaderLock(30000)
                                     Held.Set()
                                     Done.WaitOne()
                                     RwLock.ReleaseReaderLock()
                                 End Sub)
        Reader.Start()
        Assert.True(Held.WaitOne(30000))
        Try
            Using Acquirer As New ReaderWriterLockAcquirer(RwLock, AcquisitionMode.Write, 50)
                ' A 50 ms wait against the held reader lock fails, and Dispose then has nothing to
                ' release.
                Assert.False(Acquirer.IsLocked)
            End Using
            Using Acquirer As New ReaderWriterLockAcquirer(RwLock, AcquisitionMode.Write, TimeSpan.FromMilliseconds(50))
                Assert.False(Acquirer.IsLocked)
            End Using
        Finally
            ' Released in Finally, so the reader thread ends and Join cannot hang when an
            ' assertion fails.
            Done.Set()
            Reader.Join()
        End Try
    End Sub

End Class
