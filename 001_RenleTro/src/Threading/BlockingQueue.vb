Imports System.Threading

Namespace Threading

    ''' <summary>
    ''' A first-in first-out queue shared between threads. Enqueue waits while the queue holds
    ''' Capacity items, Dequeue waits while it is empty.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private mQueue As New Queue(Of T)
        Private mCapacity As Integer
        Private mItemsWaiting As New ManualResetEvent(False)

        Public Sub New(ByVal Capacity As Integer)
            mCapacity = Capacity
        End Sub

        ''' <summary>
        ''' Signalled while at least one item is waiting to be dequeued.
        ''' </summary>
        Public ReadOnly Property WaitDequeue() As WaitHandle
            Get
                Return mItemsWaiting
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                SyncLock mQueue
                    Return mQueue.Count = 0
                End SyncLock
            End Get
        End Property

        Public Sub Enqueue(ByVal Item As T)
            SyncLock mQueue
                Do While mQueue.Count >= mCapacity
                    Monitor.Wait(mQueue)
                Loop
                mQueue.Enqueue(Item)
                mItemsWaiting.Set()
                Monitor.PulseAll(mQueue)
            End SyncLock
        End Sub

        Public Function Dequeue() As T
            SyncLock mQueue
                Do While mQueue.Count = 0
                    Monitor.Wait(mQueue)
                Loop
                Dim Item As T = mQueue.Dequeue()
                If mQueue.Count = 0 Then mItemsWaiting.Reset()
                Monitor.PulseAll(mQueue)
                Return Item
            End SyncLock
        End Function

    End Class

End Namespace
