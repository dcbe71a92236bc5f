Namespace Threading
''' <summary>
''' The mode of access with which a lock is acquired.
''' </summary>
''' <remarks></remarks>
Public Enum AcquisitionMode As Integer
    ''' <summary>
    ''' Read maps to a shared reader lock, and Write to an exclusive writer lock.
    ''' </summary>
    Read = 0
    Write = 1
End Enum
End Namespace
