Imports Zenbetra.Outlook.DB

''' <summary>
''' The DB cleanup the add-in's hourly timer runs: a database over its share of the limit loses
''' its oldest rows, but not while the sync the caller names is running.
''' </summary>
Public Class DBCleanupTests

    <Fact>
    Public Sub ADatabaseThatCannotBeOpenedFindsNoRecord()
        StandIn.UseStandIn()
        Dim config = DBHelper.DBConfig
        ' This folder is never created. Clearing DBConnection makes the next call build its
        ' connection from this config, and the Finally block restores both values.
        DBHelper.DBConfig = New DBConnectionConfig With {.DataStoreFolder = Path.Combine(StandIn.DataFolder, "no-folder-" & Guid.NewGuid().ToString("N")), .SQLiteFolder = "SQLite"}
        DBHelper.DBConnection = Nothing
        Try
            ' A store that cannot be opened yields Nothing rather than an exception.
            Assert.Null(DBHelper.RetrieveRecordBySearchKey("key1"))
        Finally
            DBHelper.DBConfig = config
            DBHelper.DBConnection = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ADatabaseOverItsLimitLosesItsOldestRowsUnlessTheCallerSaysASyncRuns()
        StandIn.UseStandIn()
        Dim folder = Directory.CreateDirectory(Path.Combine(StandIn.DataFolder, "db-" & Guid.NewGuid().ToString("N"))).FullName
        ' Each test gets a new folder and connection, so the row counts below start from an empty
        ' database.
        DBHelper.DBConnection = DBConnectionFactory.Instance.Create(New DBConnectionConfig With {.DataStoreFolder = folder, .SQLiteFolder = "SQLite"})
        Try
            ' 500 rows, each with a 2000-character payload, make the database grow. The keys rise
            ' with insertion order, so key1 is the oldest row.
            For i = 1 To 500
                DBHelper.InsertRecord(New Dictionary(Of DBHelper.MailProperty, String) From {
                    {DBHelper.MailProperty.SearchKey, $"key{i}"}, {DBHelper.MailProperty.EntryId, $"entry{i}"},
                    {DBHelper.MailProperty.MessageId, $"<{i}@example.com>"}, {DBHelper.MailProperty.TsEmailId, $"id{i}"},
                    {DBHelper.MailProperty.EmailHash, $"hash{i}"}, {DBHelper.MailProperty.EmailHashVersion, "1"}}, New String("x"c, 2000))
            Next
            Dim rows = DBHelper.GetDBStats().RowCount
            Dim worker As New DBPersistenceCleanupWorker(1)
            ' Clearing the shared flag leaves the argument to CleanUpDB as the only signal that a
            ' sync is running.
            Module1.syncInProcess = False

            ' True means the caller says a sync is running, so no rows may be removed.
            worker.CleanUpDB(True)
            Assert.Equal(rows, DBHelper.GetDBStats().RowCount)

            worker.CleanUpDB(False)
            ' False allows cleanup to run. Some rows must go but not all of them: the oldest
            ' (key1) is removed and the newest (key{rows}) is kept.
            Assert.InRange(DBHelper.GetDBStats().RowCount, 1, rows - 1)
            Assert.Null(DBHelper.RetrieveRecordBySearchKey("key1"))
            Assert.NotNull(DBHelper.RetrieveRecordBySearchKey($"key{rows}"))
        Finally
            ' Clearing the connection keeps later tests from using this test's folder.
            DBHelper.DBConnection = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub AnItemThatIsNotAMessageHasEmptyPersistedData()
        StandIn.UseStandIn()
        Dim folder = Directory.CreateDirectory(Path.Combine(StandIn.DataFolder, "db-" & Guid.NewGuid().ToString("N"))).FullName
        DBHelper.DBConnection = DBConnectionFactory.Instance.Create(New DBConnectionConfig With {.DataStoreFolder = folder, .SQLiteFolder = "SQLite"})
        Try
            ' A plain Object stands for any item that is not a message. It must give empty
            ' strings, not Nothing or an exception.
            Dim data = New DBPersistence().GetPersistedEmailData(New Object())

            Assert.Equal(String.Empty, data.EntryId)
            Assert.Equal(String.Empty, data.EmailHash)
        Finally
            DBHelper.DBConnection = Nothing
        End Try
    End Sub

End Class
