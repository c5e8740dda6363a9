''' <summary>
''' Any pair involving the Idle process compares as equal, and so does a pair whose
''' TotalProcessorTime can't be read; that error is logged.
''' </summary>
Public Class ProcessComparer
    Implements IComparer(Of Process)
    Public Function Compare(x As Process, y As Process) As Integer Implements IComparer(Of Process).Compare
        Dim rVal As Integer
        Dim sortByTime As Boolean = False
        Try
            ' removing "idle" processes by name
            If x.ProcessName = "Idle" Or y.ProcessName = "Idle" Then
                rVal = 0
                Return 0
            End If
            sortByTime = (x.TotalProcessorTime.CompareTo(y.TotalProcessorTime) <> 0)
        Catch ex As Exception
            My.LogManager.Statistics.[Error](ex, "Can't compare processes by using the TotalProcessorTime property.")
        End Try
        rVal = CInt(sortByTime)
        Return rVal

    End Function
End Class
