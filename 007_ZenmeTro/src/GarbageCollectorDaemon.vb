Imports System.Threading
Imports Zenbetra.Common.Logging

''' <summary>
''' Collects garbage on a timer, so the RCWs of released Outlook objects are finalised even when
''' the add-in allocates little.
''' </summary>
Public Class GarbageCollectorDaemon
    Public Shared ReadOnly Interval As TimeSpan = TimeSpan.FromMinutes(5)
    Private Shared _timer As Timer

    Public Shared Sub Initialize()
        If _timer IsNot Nothing Then Return
        _timer = New Timer(AddressOf Collect, Nothing, Interval, Interval)
    End Sub

    Private Shared Sub Collect(state As Object)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        createLogEntry(LogEntryType.Debug, "Garbage collected", GC.GetTotalMemory(False).ToString())
    End Sub
End Class
