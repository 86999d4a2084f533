Imports System.Threading
Imports RenleTro.Threading

Namespace Library
    ''' <summary>
    ''' Polls ShutdownEvent as LLRPControl.ThreadMain does, then takes Linger ms to finish.
    ''' </summary>
    Public Class PollingThread
        Inherits ThreadManager

        ''' <summary>
        ''' Milliseconds ThreadMain sleeps after shutdown is signalled. The default of zero lets the
        ''' thread end at once, and a large value makes a short ShutdownWithWait run out of time.
        ''' </summary>
        Public Linger As Integer
        ''' <summary>
        ''' Set from inside the thread, so the test can check that Start made a background thread.
        ''' </summary>
        Public RanInBackground As Boolean

        Protected Overrides Sub ThreadMain()
            RanInBackground = Thread.CurrentThread.IsBackground
            ' Checks ShutdownEvent every 50 ms, so shutdown is noticed within about 50 ms of the
            ' signal.
            Do Until ShutdownEvent.WaitOne(50, False)
            Loop
            Thread.Sleep(Linger)
        End Sub
    End Class

    Public Class ThreadingTests
        <Fact>
        Public Sub ThreadStopsWithinItsWaitButNotWithinATooShortOne()
            Dim Quick As New PollingThread()
            Quick.Start()
            Assert.True(Quick.ShutdownWithWait(2000))
            Assert.True(Quick.RanInBackground)

            Dim Slow As New PollingThread() With {.Linger = 1000}
            Slow.Start()
            ' 100 ms is shorter than the 1000 ms linger, so the wait runs out and returns False
            ' while the thread still runs. The next call waits long enough for it to end.
            Assert.False(Slow.ShutdownWithWait(100))
            Assert.True(Slow.ShutdownWithWait(3000))
        End Sub

        <Fact>
        Public Sub QueueSignalsWaitingItemsAndDequeueWaitsForOne()
            Dim Queue As New BlockingQueue(Of String)(Int32.MaxValue)
            Assert.True(Queue.IsEmpty)
            ' A zero timeout makes WaitDequeue report whether items are waiting without blocking.
            Assert.False(Queue.WaitDequeue.WaitOne(0, False))
            Queue.Enqueue("a")
            Queue.Enqueue("b")
            Assert.True(Queue.WaitDequeue.WaitOne(0, False))
            Assert.Equal("a", Queue.Dequeue())
            Assert.True(Queue.WaitDequeue.WaitOne(0, False))
            Assert.Equal("b", Queue.Dequeue())
            Assert.False(Queue.WaitDequeue.WaitOne(0, False))

            ' An empty queue's Dequeue waits for an item from another thread.
            Dim Producer As New Thread(Sub()
                                           Thread.Sleep(200)
                                           Queue.Enqueue("c")
                                       End Sub)
            Producer.Start()
            Assert.Equal("c", Queue.Dequeue())
            Producer.Join()

            ' A full queue's Enqueue waits until an item is taken.
            Dim Small As New BlockingQueue(Of Integer)(1)
            Small.Enqueue(1)
            Dim Second As New Thread(Sub() Small.Enqueue(2))
            Second.Start()
            ' Join(200) returning False shows that the second Enqueue is still blocked on the
            ' capacity of 1. It stays blocked until the Dequeue below frees the slot.
            Assert.False(Second.Join(200))
            Assert.Equal(1, Small.Dequeue())
            Assert.True(Second.Join(2000))
            Assert.Equal(2, Small.Dequeue())
        End Sub
    End Class
End Namespace
