Imports System.Threading
Imports Zenbetra.Common.Logging
Imports System.Timers
Imports Timer = System.Timers.Timer

Namespace Threading
''' <summary>
''' Syncs the auto-complete list on a single shared timer. A run that is still going causes the next
''' one to be skipped, not queued.
''' </summary>
Public Class AutoCompleteSynchronizationDaemon

    ''' <summary>
    ''' Type used to prevent overlapping timer intervals in cases where the auto-complete list sync
    ''' runs for longer than the time between ticks.
    ''' </summary>
    Private Shared ReadOnly DaemonSemaphore As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' The minimum time between auto-complete sync events.
    ''' </summary>
    Private Shared _interval As TimeSpan

    ''' <summary>
    ''' Lazily created <see cref="Timer"/> instance, making it a singleton.
    ''' </summary>
    Private Shared ReadOnly LazyTimer As New Lazy(Of Timer)(AddressOf CreateTimer, LazyThreadSafetyMode.ExecutionAndPublication)

    ''' <summary>
    ''' Used to keep track of when the next run is scheduled for in cases where <see cref="_interval"/>
    ''' is greater than <see cref="MaximumInterval"/>.
    ''' </summary>
    Private Shared ReadOnly MaximumInterval As TimeSpan = TimeSpan.FromDays(1)

    ''' <summary>
    ''' Used to synchronize access to the <see cref="Timer"/> object.
    ''' </summary>
    Private Shared ReadOnly IntervalLock As New Object()


    ''' <summary>
    ''' Singleton type to host timer, used to periodically sync auto-complete list.
    ''' </summary>
    Public Shared ReadOnly Property Timer As Timer
        Get
            Return LazyTimer.Value
        End Get
    End Property

    Public Shared Function Initialize(interval As TimeSpan) As Timer

        SyncLock IntervalLock
            ' An unchanged interval returns early, so repeated calls do not reschedule the pending
            ' run.
            If _interval.Equals(interval) Then Return Timer

            ' On the first call the timer is created after this assignment, so it starts from the
            ' new interval.
            _interval = interval
            Timer.Interval = TimeUntilNextRunUnsafe.TotalMilliseconds
            ' Removing before adding keeps exactly one handler registered, however often this is
            ' called.
            RemoveHandler Timer.Elapsed, AddressOf OnTimedEventAsync
            AddHandler Timer.Elapsed, AddressOf OnTimedEventAsync
        End SyncLock
        Return Timer
    End Function

    Private Shared Function CreateTimer() As Timer
        SyncLock IntervalLock
            ' AutoReset is False, so the timer fires once. The handler re-arms it by setting
            ' Interval after each run.
            Return New Timer With {
                .Interval = TimeUntilNextRunUnsafe.TotalMilliseconds,
                .AutoReset = False,
                .Enabled = True
            }
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns  the time until the next auto-complete list sync is due.
    ''' </summary>
    Private Shared Function TimeUntilNextRunUnsafe() As TimeSpan
        ' Reads _interval, so callers hold IntervalLock. An interval of one day or more switches
        ' to one run daily at 00:15.
        Return If(_interval >= MaximumInterval,
               TimeUntilOnceADayRun(), _interval)
    End Function

    Private Shared Function TimeUntilOnceADayRun() As TimeSpan
        Dim current = DateTimeOffset.Now
        Dim nextRun = current.AddDays(1)
        ' For example, at 14:00 the next run is 00:15 tomorrow, which is 10 h 15 min away.
        Return New DateTimeOffset(nextRun.Year, nextRun.Month, nextRun.Day,
                                  0, 15, 0,
                                nextRun.Offset
                                  ) - current
    End Function


    Public Shared Async Function SynchronizeAsync() As Task
        createLogEntry(LogEntryType.InfoLog, "Starting SynchronizeAsync()", "", Nothing, "", "")
        ' A timeout of 0 means this returns False at once if a sync holds the semaphore.
        Dim hasSemaphore = Await DaemonSemaphore.WaitAsync(millisecondsTimeout:=0)
        If hasSemaphore Then
            createLogEntry(LogEntryType.InfoLog, "Aquired semaphore.", "", Nothing, "", "")
            Try
                getAutocompleteList()
            Finally
                ' Releasing in Finally keeps an exception in the sync from blocking every later
                ' run.
                DaemonSemaphore.Release()
                createLogEntry(LogEntryType.InfoLog, "Released semaphore.", "", Nothing, "", "")
            End Try
        Else
            createLogEntry(LogEntryType.CommonError, "Did not synchronize auto-complete list as it was already executing.", "", Nothing, "", "")
        End If
    End Function

    Private Shared Async Function OnTimedEventAsync(sender As Object, e As ElapsedEventArgs) As Task
        createLogEntry(LogEntryType.DetailedInfoLog, "Auto-complete resynchronization started.", "", Nothing, "", "")
        Await SynchronizeAsync()
        ' Re-arming after the sync ends counts the next interval from the end of this run.
        SyncLock IntervalLock
            Timer.Interval = TimeUntilNextRunUnsafe.TotalMilliseconds
        End SyncLock
        createLogEntry(LogEntryType.DetailedInfoLog, "Auto-complete resynchronization finished.", "", Nothing, "", "")
    End Function

End Class
End Namespace
