Imports System.Threading

Public Class WorkerTests

    <Fact>
    Public Sub QueuedJobsRunOneAtATimeInOrderOnOneThread()
        Dim worker As New QueuedBackgroundWorker()
        Dim results As New List(Of String)
        ' Reaches zero once each of the three callbacks has signalled.
        Dim done As New CountdownEvent(3)
        ' Collects the id of every thread a job runs on; a single entry means all jobs shared one
        ' thread.
        Dim threads As New HashSet(Of Integer)
        For Each name In {"a", "b", "c"}
            worker.RunAsync(Of String, String)(Function(input)
                                                   threads.Add(Thread.CurrentThread.ManagedThreadId)
                                                   ' The delay gives jobs time to overlap, which would
                                                   ' show up as extra thread ids if they ran in
                                                   ' parallel.
                                                   Thread.Sleep(20)
                                                   Return input.ToUpper()
                                               End Function, name, Sub(result, err)
                                                                       ' Callbacks may run off the test thread, so
                                                                       ' additions to the list are locked.
                                                                       SyncLock results
                                                                           results.Add(result)
                                                                       End SyncLock
                                                                       done.Signal()
                                                                   End Sub)
        Next

        ' The 5000 ms limit makes a stalled worker fail the test rather than hang it.
        Assert.True(done.Wait(5000))
        ' The results must match the enqueue order a, b, c, upper-cased.
        Assert.Equal({"A", "B", "C"}, results)
        Assert.Single(threads)
    End Sub

    <Fact>
    Public Sub AFailingJobHandsItsErrorToTheCallback()
        Dim worker As New QueuedBackgroundWorker()
        Dim received As Exception = Nothing
        Dim done As New ManualResetEventSlim()

        worker.RunAsync(Of String, String)(Function(input)
                                               ' The job throws with its input as the message.
                                               Throw New InvalidOperationException(input)
                                           End Function, "boom",
                                           Sub(result, err)
                                               ' On failure the exception arrives in err; result is
                                               ' ignored.
                                               received = err
                                               done.Set()
                                           End Sub)

        Assert.True(done.Wait(5000))
        ' IsType both checks the type and returns the typed exception, whose message must equal
        ' the input "boom".
        Assert.Equal("boom", Assert.IsType(Of InvalidOperationException)(received).Message)
    End Sub

End Class
