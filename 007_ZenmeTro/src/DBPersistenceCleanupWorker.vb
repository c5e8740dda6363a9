' Keeps the local SQLite-backed store under a configured megabyte limit and reports its size as
' telemetry. CleanUpDB is the entry point. It reads page statistics, logs them as JSON and posts
' them as metrics. It then asks HasDBExceededSizeThreshold whether used space has reached 85% of
' MaxDiskSize. If so, and no sync is running, it deletes the oldest rows in fixed batches.
' CalculateRowsRequiredForRemoval works out how many rows must go to bring usage down to about 80%
' of the limit.
Imports System.IO
Imports Newtonsoft.Json
Imports Zenbetra.Common.Logging
Imports Zenbetra.API.Model.Telemetry.V1.Metrics
Imports Zenbetra.Outlook.DB

Public Class DBPersistenceCleanupWorker

    Public Property MaxDiskSize As Integer

    Private Property SizeThreshold As Double = 0.85
    Private Property PortionOfDBToRemove As Double = 0.005
    Private Property DeletionBatchSize As Integer = 1000

    ''' <summary>
    ''' A maxSize below 1 is replaced with 100 MB and logged as a configuration error, so later size
    ''' calculations always have a positive limit.
    ''' </summary>
    Public Sub New(ByVal maxSize As Integer)
        If maxSize >= 1 Then
            Me.MaxDiskSize = maxSize
            Return
        End If

        MaxDiskSize = 100
        createLogEntry(LogEntryType.GeneralError, "Maximum DB Size defined less than 1Mb, please check settings", "", Nothing, "", "")

    End Sub

    ''' <summary>
    ''' Stats are always logged and posted as metrics, even when no cleanup follows.
    ''' </summary>
    Public Sub CleanUpDB(synInProgress As Boolean)
        Dim databaseStats As DBStats = DBHelper.GetDBStats()
        createLogEntry(LogEntryType.DB, JsonConvert.SerializeObject(databaseStats), "", Nothing, "", "")
        PostDBMetrics(databaseStats)

        If HasDBExceededSizeThreshold(databaseStats) Then

            ' Cleanup is skipped rather than deferred while a sync runs, so deletions never
            ' compete with sync writes; a later call must retry.
            If synInProgress Then
                createLogEntry(LogEntryType.GeneralError, "Syncing is in progress database cleanup routine not executed", "", Nothing, "", "")
                Return
            End If
            Dim requiredRemovals As Integer = CalculateRowsRequiredForRemoval(databaseStats)

            ' Example: 2500 rows gives 2 full batches of 1000, followed by one call for the
            ' remaining 500.
            Dim numOfBatchRuns As Integer = requiredRemovals \ DeletionBatchSize
            Dim remainingRows As Integer = requiredRemovals Mod DeletionBatchSize

            createLogEntry(LogEntryType.DB, $"Preparing to delete {requiredRemovals} rows from Database in batches of {DeletionBatchSize}", "", Nothing, "", "")

            For i As Integer = 0 To numOfBatchRuns - 1
                DBHelper.RemoveOldestRows(DeletionBatchSize)
            Next
            DBHelper.RemoveOldestRows(remainingRows)

            ' The before/after difference is logged from fresh stats, so it reflects rows actually
            ' removed rather than the requested count.
            Dim rowsBefore = databaseStats.RowCount
            databaseStats = DBHelper.GetDBStats()
            Dim rowsAfter = databaseStats.RowCount
            createLogEntry(LogEntryType.DB, $"Successfully removed {rowsBefore - rowsAfter} rows from the database", "", Nothing, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Calculate if the stats provided constitute an exceeded database size threshold
    ''' </summary>
    ''' <param name="stats">Database size statistics generated from PRAGMA</param>
    ''' <returns>boolean</returns>
    Public Function HasDBExceededSizeThreshold(ByVal stats As DBStats) As Boolean
        If stats Is Nothing Then Return False

        Dim dataPagesInBytes As Integer = stats.PageCount * stats.PageSize
        Dim freePageInBytes As Integer = stats.FreePageCount * stats.PageSize

        ' Used space is total pages minus free pages, converted from bytes to MB. For example,
        ' 30000 pages minus 2000 free, at 4096 bytes each, is about 109.4 MB.
        Dim usedDBSpaceInMb As Double = (dataPagesInBytes - freePageInBytes) / (1024 ^ 2)

        Dim thresholdSize As Double = Me.MaxDiskSize * Me.SizeThreshold

        If usedDBSpaceInMb >= Me.MaxDiskSize Then
            createLogEntry(LogEntryType.GeneralError, $"Database exceeded allocated size, allocated: {Me.MaxDiskSize}Mb, actual: {usedDBSpaceInMb}Mb", "", Nothing, "", "")
        ElseIf usedDBSpaceInMb >= thresholdSize Then
            createLogEntry(LogEntryType.DB, $"Database size within threshold, threshold: {thresholdSize}Mb, actual: {usedDBSpaceInMb}Mb", "", Nothing, "", "")
        Else
            createLogEntry(LogEntryType.DB, $"Database size below threshold, threshold: {thresholdSize}Mb, size: {usedDBSpaceInMb}Mb", "", Nothing, "", "")
        End If

        ' Only the 85% threshold decides the result; exceeding the full limit only changes the log
        ' message.
        Return usedDBSpaceInMb >= thresholdSize
    End Function

    ''' <summary>
    ''' Calculates the amount of DB rows needed to be removed to bring the database size below the threshold.
    ''' </summary>
    ''' <param name="stats">Database size statstics generated from PRAGMA</param>
    ''' <returns>Integer representing number of rows</returns>
    Public Function CalculateRowsRequiredForRemoval(ByVal stats As DBStats) As Integer
        ' The target sits 5 points below the trigger threshold, so cleanup leaves headroom instead
        ' of stopping right at the trigger level.
        Dim threshold As Double = SizeThreshold - 0.05
        Dim safeMaxDBSize As Double = MaxDiskSize * (threshold)
        Dim usedDBSpaceInMb As Double = ((stats.PageCount - stats.FreePageCount) * stats.PageSize) / 1024 ^ 2
        Dim averageSizeOfRow As Double = usedDBSpaceInMb / stats.RowCount

        If usedDBSpaceInMb < 0 Then Return 0

        ' Example: with MaxDiskSize 100 the target is 80 MB; 90 MB used over 9000 rows gives 0.01
        ' MB per row, so (90 − 80) / 0.01 = 1000 rows.
        Dim numberOfRowsToRemove As Integer = Math.Round((usedDBSpaceInMb - safeMaxDBSize) / averageSizeOfRow, 0, MidpointRounding.AwayFromZero)
        ' A negative result, which happens when usage is already below the target, is clamped to
        ' 0.
        Return IIf(numberOfRowsToRemove < 0, 0, numberOfRowsToRemove)
    End Function

    Private Sub PostDBMetrics(ByVal dbStats As DBStats)
        Dim metrics = ConvertDBStatsToMetrics(dbStats)
        If metrics IsNot Nothing Then
            PostMetrics(Of GenericMetric)(LogEntryType.Metrics, metrics, "Metrics")
        End If
    End Sub

    Public Function ConvertDBStatsToMetrics(ByVal dbStats As DBStats) As GenericMetric
        ' The disk figures come from the drive that holds the database file, matched by its root
        ' name such as C:\.
        Dim file = New FileInfo(DBPath)
        Dim dbDirectory = file.Directory
        Dim currentDrive = GetCurrentDrive(dbDirectory.Root.Name)

        ' -1 is reported for both disk figures when no ready drive matches the database's root.
        Dim totalDiskSpace As Long = -1
        Dim availableSpace As Long = -1

        If currentDrive IsNot Nothing Then
            totalDiskSpace = currentDrive.TotalSize
            availableSpace = currentDrive.AvailableFreeSpace
        End If

        Dim metrics = New GenericMetric(CR_Token, UserName, My.Application.Info.Version.ToString)

        metrics.Add("addin_db_row_count", dbStats.RowCount)
        metrics.Add("addin_db_page_size", dbStats.PageSize)
        metrics.Add("addin_db_page_count", dbStats.PageCount)
        metrics.Add("addin_db_free_page_count", dbStats.FreePageCount)
        metrics.Add("addin_db_file_size_bytes", dbStats.PageCount * dbStats.PageSize)
        metrics.Add("addin_db_free_page_size_bytes", dbStats.FreePageCount * dbStats.PageSize)
        metrics.Add("addin_db_disk_size", totalDiskSpace)
        metrics.Add("addin_db_free_disk_size", availableSpace)

        Return metrics
    End Function

    Private Function GetCurrentDrive(driveName As String) As DriveInfo
        For Each drive In DriveInfo.GetDrives()
            ' Drives that are not ready are skipped, because reading their sizes would fail.
            If drive.IsReady And drive.Name = driveName Then
                Return drive
            End If
        Next

        Return Nothing
    End Function
End Class
