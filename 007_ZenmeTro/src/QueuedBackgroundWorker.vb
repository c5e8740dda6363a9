Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' A serial work queue: each queued job runs on one background thread, one at a time in the order
''' queued, and its completion callback runs on the synchronization context of the caller that
''' queued it (the UI thread when queued from there).
''' </summary>
Public Class QueuedBackgroundWorker
    Private ReadOnly _jobs As New BlockingCollection(Of Action)
    Private _thread As Thread

    Public Sub RunAsync(Of TIn, TOut)(work As Func(Of TIn, TOut), argument As TIn, completed As Action(Of TOut, Exception))
        Dim context As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext())
        _jobs.Add(Sub()
                      Dim result As TOut = Nothing
                      Dim err As Exception = Nothing
                      Try
                          result = work(argument)
                      Catch ex As Exception
                          err = ex
                      End Try
                      context.Post(Sub(state) completed(result, err), Nothing)
                  End Sub)
        SyncLock _jobs
            If _thread Is Nothing Then
                _thread = New Thread(AddressOf RunJobs) With {.IsBackground = True, .Name = NameOf(QueuedBackgroundWorker)}
                _thread.Start()
            End If
        End SyncLock
    End Sub

    Private Sub RunJobs()
        For Each job In _jobs.GetConsumingEnumerable()
            job()
        Next
    End Sub
End Class
