''' <summary>
''' A thread-safe queue of QueueItem that tells, by its event, that an item was queued.
''' </summary>
Public Class ObservableQueue
    Private ReadOnly _queue As New Queue(Of QueueItem)

    Public Event ItemEnqueued(item As QueueItem)

    Public Sub enqueue(item As QueueItem)
        SyncLock _queue
            _queue.Enqueue(item)
            System.Threading.Monitor.PulseAll(_queue)
        End SyncLock
        RaiseEvent ItemEnqueued(item)
    End Sub

    ''' <summary>
    ''' Takes the oldest item, waiting up to timeoutMs for one; Nothing when none came.
    ''' </summary>
    Public Function dequeue(timeoutMs As Integer) As QueueItem
        SyncLock _queue
            If _queue.Count = 0 Then System.Threading.Monitor.Wait(_queue, timeoutMs)
            If _queue.Count = 0 Then Return Nothing
            Return _queue.Dequeue()
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            SyncLock _queue
                Return _queue.Count
            End SyncLock
        End Get
    End Property

    Public Sub clear()
        SyncLock _queue
            _queue.Clear()
        End SyncLock
    End Sub
End Class
