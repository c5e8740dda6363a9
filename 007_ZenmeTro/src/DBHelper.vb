' Keeps one local SQLite row per mail item, found by the mail's search key, holding the mail's
' identifiers, an email hash and a JSON-serialized EmailStatus. One shared connection is created
' lazily under DBConnectionLock. Before that, HandleTempDBFiles promotes any temp database left by
' an earlier swap. Every select, insert and update then runs under that same lock. Public entry
' points read identifiers from Outlook interop or Redemption mail objects through
' ExtractMailProperties, then look up, insert or update rows. SQLite errors are logged by
' ValidateSQLiteException; a corruption error swaps the live connection between the main and temp
' database files and moves the unusable file to the corrupt path.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Newtonsoft.Json
Imports SQLite
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging
Imports ElveNix
Imports ElveNix.Crypto
Imports ElveNix.IO
Imports Zenbetra.Outlook.DB
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1

Public Class DBHelper
    ''' <summary>
    ''' A single lock object guards both the lazy creation of the connection and every database
    ''' call, so all access to the shared connection is serialized across threads.
    ''' </summary>
    Private Shared ReadOnly DBConnectionLock As New Object

    ''' <summary>
    ''' Stays Nothing until the first read of DBConnection, and is replaced whenever
    ''' SwapDatabaseConnections moves to the other database file.
    ''' </summary>
    Private Shared _dbConnection As IDBConnection

    Public Shared Property DBConnection As IDBConnection
        Get
            ' Monitor locks are reentrant, so the helper methods below can read this property
            ' while already holding DBConnectionLock without deadlocking.
            SyncLock DBConnectionLock
                If _dbConnection Is Nothing Then
                    ' Temp files must be reconciled before opening, so that a temp database left
                    ' from an earlier swap becomes the main file that GetDBConnection then opens.
                    HandleTempDBFiles()
                    _dbConnection = GetDBConnection()
                End If
                ' If GetDBConnection throws, the field is left Nothing and the next read repeats
                ' the reconcile-and-open sequence.
                Return _dbConnection
            End SyncLock
        End Get
        Set(value As IDBConnection)
            ' Assigns without taking the lock; the only caller in this class,
            ' SwapDatabaseConnections, already holds DBConnectionLock when it sets the property.
            _dbConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the main, temp and corrupt file paths used by HandleTempDBFiles,
    ''' SwapDatabaseConnections and MoveOldDatabase, as well as the configuration passed to the
    ''' connection factory.
    ''' </summary>
    Public Shared Property DBConfig As IDBConnectionConfig =
            New DBConnectionConfig With {.DataStoreFolder = DBPath, .SQLiteFolder = "SQLite"}

#Region "public methods"

    ''' <summary>
    ''' A corrupt file at open falls back to the temp database. Any other SQLite error is rethrown,
    ''' leaving _dbConnection unset so the next access tries again; other exception types
    ''' propagate.
    ''' </summary>
    Private Shared Function GetDBConnection() As IDBConnection
        Dim dbConn As IDBConnection = Nothing
        Try
            dbConn = DBConnectionFactory.Instance.Create(DBConfig)
        Catch sqlEx As SQLiteException
            If sqlEx.Result = SQLite3.Result.Corrupt Then
                createLogEntry(LogEntryType.Error, "Database is corrupted, swapping to temp database",
                               sqlEx.Message, sqlEx)
                ' The temp database is opened only for a corrupt main file. The main file stays
                ' where it is, and HandleTempDBFiles on a later start moves it to the corrupt path
                ' once both files exist.
                dbConn = DBConnectionFactory.Instance.CreateTemp(DBConfig)
            Else
                Throw
            End If
        End Try
        Return dbConn
    End Function

    ''' <summary>
    ''' Get Persisted Email data from the database OR
    ''' Fall back to captured mail properties
    ''' 
    ''' Search in the database using SearchKey if Not available use other properties
    ''' Once record is found create a dictionary from it.
    ''' If not insert the record into the database
    ''' </summary>
    ''' <param name="mail"></param>
    ''' <returns></returns>
    Public Shared Function GetPersistedEmailData(mail As Object) As Dictionary(Of MailProperty, String)
        ' The search key is read first and alone, because it is the only column used to find an
        ' existing row.
        Dim persistedProperties =
                New Dictionary(Of MailProperty, String) _
                From {{MailProperty.SearchKey, ExtractMailProperty(mail, MailProperty.SearchKey)}}
        Dim emailRow As EmailRow = RetrieveRecordBySearchKey(persistedProperties(MailProperty.SearchKey))
        If emailRow IsNot Nothing Then
            ' A matching row wins: its stored identifiers replace anything on the mail, and
            ' nothing is written.
            persistedProperties(MailProperty.EntryId) = emailRow.EntryId
            persistedProperties(MailProperty.MessageId) = emailRow.MessageId
            persistedProperties(MailProperty.TsEmailId) = emailRow.TsEmailId
            persistedProperties(MailProperty.SearchKey) = emailRow.SearchKey
            persistedProperties(MailProperty.EmailHash) = emailRow.EmailHash
            persistedProperties(MailProperty.EmailHashVersion) = emailRow.EmailHashVersion
            createLogEntry(LogEntryType.Debug, "Email already exists within the database", emailRow.SearchKey)
        Else
            ' Requesting EmailHash makes ExtractMailProperties add both the hash and its version,
            ' and the EmailHashVersion request adds nothing by itself, so no key is added twice.
            ' SearchKey is not requested here, so it does not clash with the entry already
            ' present.
            persistedProperties.AddRange(ExtractMailProperties(mail,
                                                               MailProperty.EntryId, MailProperty.MessageId,
                                                               MailProperty.TsEmailId, MailProperty.TsStatus,
                                                               MailProperty.EmailHash, MailProperty.EmailHashVersion))
            ' A new row is written only when a non-empty hash was read. Otherwise the caller still
            ' gets the values read from the mail, and nothing is stored.
            If persistedProperties.ContainsKey(MailProperty.EmailHash) AndAlso
               Not String.IsNullOrEmpty(persistedProperties(MailProperty.EmailHash)) Then
                InsertRecord(persistedProperties)
                createLogEntry(LogEntryType.Debug, "Inserting email into database", persistedProperties(MailProperty.EmailHash))
            Else
                createLogEntry(LogEntryType.Info,
                               "EmailHash was empty or null. Will not insert record into the database.",
                               persistedProperties(MailProperty.SearchKey))
            End If
        End If
        Return persistedProperties
    End Function

    ''' <summary>
    ''' Atomic, within single lock, get or set Persisted Email data from the database OR
    ''' Falls back to captured mail properties
    ''' 
    ''' Search in the database using SearchKey if Not available use other properties
    ''' Once record is found create a dictionary from it.
    ''' If not insert the record into the database, handling any race condition that may occur
    ''' </summary>
    ''' <param name="mail"></param>
    ''' <returns></returns>
    Public Shared Function GetOrSetPersistedEmailData(mail As Object) As Dictionary(Of MailProperty, String)
        ' Same lookup as GetPersistedEmailData, but a missing row is always inserted, whether or
        ' not the hash is empty, and a failed insert is resolved by reading the row again.
        Dim persistedProperties =
                New Dictionary(Of MailProperty, String) _
                From {{MailProperty.SearchKey, ExtractMailProperty(mail, MailProperty.SearchKey)}}
        Dim emailRow As EmailRow = RetrieveRecordBySearchKey(persistedProperties(MailProperty.SearchKey))

        ' select email with search key; if empty
        If emailRow Is Nothing Then
            ' TsStatus is read from the mail here, but InsertRecord is called without a status, so
            ' the new row starts with an empty status and NoStatus.
            persistedProperties.AddRange(ExtractMailProperties(mail,
                                                               MailProperty.EntryId,
                                                               MailProperty.MessageId,
                                                               MailProperty.TsEmailId,
                                                               MailProperty.TsStatus,
                                                               MailProperty.EmailHash,
                                                               MailProperty.EmailHashVersion))
            ' The row keeps the mail's email ID, given to the mail here when it has none, as the
            ' other persistences' GetOrSet do: statuses are stored by it (AddTsStatus).
            persistedProperties(MailProperty.TsEmailId) = If(TypeOf mail Is Global.Redemption.RDOMail, RDOHelper.GetOrSetTsEmailID(mail), COMHelper.GetOrSetTsEmailId(mail))

            ' A -1 means InsertRecord caught a failure itself. Looking up the search key again
            ' tells apart a row written by another call since the first lookup from a failure that
            ' left no row at all.
            If InsertRecord(persistedProperties) = -1 Then '  insert, then if row id is - 1 (i.e. no insert, need to select again)
                emailRow = RetrieveRecordBySearchKey(persistedProperties(MailProperty.SearchKey))

                If emailRow IsNot Nothing Then ' if another entry by same search key
                    ' When another call's row is found, its identifiers replace the ones just read
                    ' or assigned, so every caller ends up with the same stored TsEmailId.
                    persistedProperties(MailProperty.EntryId) = emailRow.EntryId
                    persistedProperties(MailProperty.MessageId) = emailRow.MessageId
                    persistedProperties(MailProperty.TsEmailId) = emailRow.TsEmailId
                    persistedProperties(MailProperty.SearchKey) = emailRow.SearchKey
                    persistedProperties(MailProperty.EmailHash) = emailRow.EmailHash
                    persistedProperties(MailProperty.EmailHashVersion) = emailRow.EmailHashVersion
                Else ' error 
                    ' In this branch the dictionary still holds the values read from the mail and
                    ' the email ID assigned above, although no row exists for them.
                    createLogEntry(LogEntryType.Error, "Error on inserting email not caused by a race condition")
                End If
            Else
                createLogEntry(LogEntryType.Debug, "Inserting email into database", persistedProperties(
                            MailProperty.TsEmailId))
            End If
        Else
            ' get data from existing record in DB
            persistedProperties(MailProperty.EntryId) = emailRow.EntryId
            ' Same copy-out as the first lookup; the row's values override the mail's, and the
            ' mail is not written to.
            persistedProperties(MailProperty.MessageId) = emailRow.MessageId
            persistedProperties(MailProperty.TsEmailId) = emailRow.TsEmailId
            persistedProperties(MailProperty.SearchKey) = emailRow.SearchKey
            persistedProperties(MailProperty.EmailHash) = emailRow.EmailHash
            persistedProperties(MailProperty.EmailHashVersion) = emailRow.EmailHashVersion
            createLogEntry(LogEntryType.Debug, "Email already exists within the database", emailRow.SearchKey)
        End If

        Return persistedProperties
    End Function

    ''' <summary>
    ''' Returns Nothing when neither the database nor the mail holds a status, and also when any
    ''' step throws, for example on malformed JSON.
    ''' </summary>
    Public Shared Function GetTsEmailStatus(mail As Object) As EmailStatus
        Dim status As EmailStatus = Nothing
        Try
            My.LogManager.Local.Trace("Metric.DBHelper.GetTsEmailStatus.Start")
            ' The database copy comes first. The status saved on the mail itself is read only when
            ' the row is missing or its status is empty.
            Dim persistedStatus As String = GetTsEmailStatusAsString(mail)
            If Not String.IsNullOrEmpty(persistedStatus) Then
                status = JsonConvert.DeserializeObject(Of EmailStatus)(persistedStatus)
            Else
                Dim savedStatus As String = ExtractMailProperty(mail, MailProperty.TsStatus)
                If Not String.IsNullOrEmpty(savedStatus) Then
                    status = JsonConvert.DeserializeObject(Of EmailStatus)(savedStatus)
                    ' Stores the status found on the mail into the database so later reads find it
                    ' there. AddTsStatus finds no stored status for this mail, so it resets
                    ' DateCreated to the current UTC time before saving.
                    AddTsStatus(mail, status)
                    createLogEntry(LogEntryType.Debug, "Found existing status tagged on email", savedStatus)
                End If
            End If
        Catch ex As Exception
            status = Nothing
            ' Every exception, including failures in AddTsStatus, is logged at debug level and
            ' swallowed, so callers cannot tell an error apart from a mail that has no status.
            My.LogManager.Local.Debug(ex, "TS_email_status is null or empty")
        Finally
            My.LogManager.Local.Trace("Metric.DBHelper.GetTsEmailStatus.Finish")
        End Try
        Return status
    End Function

    Public Shared Sub UpdateTsStatus(mail As Object, emailStatus As EmailStatus)
        Try
            ' The catch only rethrows, so any failure in AddTsStatus reaches the caller unchanged.
            AddTsStatus(mail, emailStatus)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Shared Sub AddTsStatus(mail As Object, status As EmailStatus)
        ' Always True, so the test below reduces to whether the status Id contains
        ' EmailHashV1.Name.
        Dim usesEmailHash As Boolean = True
        Try
            My.LogManager.Local.Trace("Metric.DBHelper.AddTsStatus.Start")
            ' The previous stored status is read only to keep its creation time. Example: an
            ' existing row with DateCreated set keeps that value, while DateModified becomes now.
            Dim oldStatus As String = GetTsEmailStatusAsString(mail)
            Dim statusType As TsStatusType
            If Not String.IsNullOrEmpty(oldStatus) Then
                Dim oldEmailStatus As EmailStatus = JsonConvert.DeserializeObject(Of EmailStatus)(oldStatus)
                ' MinValue is treated as an unset creation time, so a stored status without one
                ' gets the current UTC time.
                If oldEmailStatus.DateCreated = DateTimeOffset.MinValue Then
                    status.DateCreated = DateTimeOffset.UtcNow
                Else
                    status.DateCreated = oldEmailStatus.DateCreated
                End If
            Else
                status.DateCreated = DateTimeOffset.UtcNow
            End If

            ' DateModified uses local time with its offset, whereas DateCreated values set here
            ' use UTC.
            status.DateModified = DateTimeOffset.Now
            ' Status type mapping: a warning pane gives HasWarning, any other status gives
            ' HasStatus. NoStatus stays only as the starting value.
            statusType = TsStatusType.NoStatus
            If status.HasWarningPane Then
                statusType = TsStatusType.HasWarning

                ' The Defender notification is sent only when inbound checking is enabled and the
                ' debugging flag does not turn it off. It runs before serialization and the Id
                ' check, so it still happens when the status cannot be stored.
                If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                    ' send to Defender
                    AddinModule.CurrentInstance.DefenderQueue.Enqueue(
                        New DefenderNotificationContext(mail.EntryID, status))

                    ' The context is enqueued before the message is sent, so whatever handles
                    ' message UpdateDefenderUI finds it already queued. mail is late-bound, so the object
                    ' passed in must expose EntryID.
                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.UpdateDefenderUI)
                End If
            Else
                statusType = TsStatusType.HasStatus
            End If

            ' The serialized string includes the two dates just set, so the stored JSON carries
            ' them.
            Dim tsStatus As String = JsonConvert.SerializeObject(status)

            ' The row to update is chosen by the status Id, not by the mail's search key. Without
            ' an Id nothing is written, and a warning is logged.
            If String.IsNullOrWhiteSpace(status.Id) Then
                createLogEntry(LogEntryType.Warning, "Could not correlate scribe response with mailItem as scribe response has no ID.")
            Else
                ' An Id containing EmailHashV1.Name is treated as an email hash and matched
                ' against hash plus that version name; any other Id is matched against TsEmailId.
                ' The number of changed rows is not checked, so an Id that matches no row stores
                ' nothing.
                If usesEmailHash = status.Id.Contains(EmailHashV1.Name) Then
                    UpdateRecordByEmailHash(tsStatus, statusType, status.Id, EmailHashV1.Name)
                Else
                    UpdateRecordByTsEmailId(tsStatus, statusType, status.Id)
                End If
                createLogEntry(LogEntryType.Debug, "Inserting status into database", tsStatus)
            End If
        Catch ex As Exception
            Throw
        Finally
            My.LogManager.Local.Trace("Metric.DBHelper.AddTsStatusUserProperty.Finish")
        End Try
    End Sub

    Public Shared Sub DeleteTsStatus(mail As Object)
        Try
            My.LogManager.Local.Trace("Metric.DBHelper.DeleteTsStatus.Start")
            ' Clearing uses the mail's search key instead of the status Id, so it reaches the row
            ' even when the status has no Id.
            Dim persistedProperties =
                    New Dictionary(Of MailProperty, String) _
                    From {{MailProperty.SearchKey, ExtractMailProperty(mail, MailProperty.SearchKey)}}
            ' The row is kept; only its status is emptied and its type set to NoStatus, so
            ' GetTsEmailStatus then falls back to the status saved on the mail.
            UpdateRecordBySearchKey(String.Empty, TsStatusType.NoStatus, persistedProperties(MailProperty.SearchKey))
        Catch ex As Exception
            Throw
        Finally
            My.LogManager.Local.Trace("Metric.DBHelper.AddTsStatusUserProperty.Finish")
        End Try
    End Sub

#End Region

#Region "private methods"

    ''' <summary>
    ''' Reads the search key from the mail and delegates to the string overload; the one-entry
    ''' dictionary only carries that key, so the result equals calling ExtractMailProperty for
    ''' SearchKey.
    ''' </summary>
    Private Shared Function GetTsEmailStatusAsString(mail As Object) As String
        Return GetTsEmailStatusAsString((New Dictionary(Of MailProperty, String) _
                    From {{MailProperty.SearchKey, ExtractMailProperty(mail, MailProperty.SearchKey)}
                })(MailProperty.SearchKey))
    End Function

    ''' <summary>
    ''' Returns an empty string both when no row matches and when the row has no status, and callers
    ''' treat the two cases the same.
    ''' </summary>
    Private Shared Function GetTsEmailStatusAsString(searchKey As String) As String
        Dim tsEmailStatus As String = String.Empty
        Dim emailRow As EmailRow = RetrieveRecordBySearchKey(searchKey)
        If emailRow IsNot Nothing Then
            tsEmailStatus = emailRow.TsStatus
            createLogEntry(LogEntryType.Debug, $"Found existing status in database for {emailRow.SearchKey}",
                           tsEmailStatus)
        End If
        Return tsEmailStatus
    End Function

    ''' <summary>
    ''' A SQLiteException is logged, and for corruption it triggers a database swap; then Nothing is
    ''' returned, the same result as a missing row. Other exception types propagate.
    ''' </summary>
    Public Shared Function RetrieveRecordBySearchKey(searchKey As String) As EmailRow
        Dim row As EmailRow = Nothing
        Try
            SyncLock DBConnectionLock
                row = DBConnection.SelectEmailBySearchKey(searchKey)
            End SyncLock
        Catch sqlEx As SQLiteException
            ' The catch runs after the SyncLock block has exited, so ValidateSQLiteException and
            ' any swap it starts take the lock afresh.
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, searchKey)
        End Try
        Return row
    End Function

    ''' <summary>
    ''' Same error handling as RetrieveRecordBySearchKey, with the lookup keyed on hash and version
    ''' instead.
    ''' </summary>
    Public Shared Function RetrieveRecordByEmailHash(emailHash As String, emailHashVersion As String) As EmailRow
        Dim row As EmailRow = Nothing
        Try
            SyncLock DBConnectionLock
                row = DBConnection.SelectEmailByEmailHash(emailHash, emailHashVersion)
            End SyncLock
        Catch sqlEx As SQLiteException
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, emailHashId:=emailHash)
        End Try
        Return row
    End Function

    ''' <summary>
    ''' Returns -1 when a not-null, missing-property or SQLite error was handled here, otherwise what InsertEmail
    ''' returns. The status defaults to "" and NoStatus unless given.
    ''' </summary>
    Public Shared Function InsertRecord(properties As Dictionary(Of MailProperty, String), Optional tsStatus As String = "", Optional tsStatusType As Integer = DBHelper.TsStatusType.NoStatus) As Integer
        ' Stays -1 whenever one of the catches below runs, which is the signal
        ' GetOrSetPersistedEmailData checks.
        Dim rowId As Integer = -1
        Try
            SyncLock DBConnectionLock
                ' Every one of the six mail properties must be present in the dictionary. A
                ' missing one raises KeyNotFoundException before the insert is attempted, and that
                ' case is logged and returns -1.
                rowId = DBConnection.InsertEmail(properties(DBHelper.MailProperty.SearchKey),
                                             properties(DBHelper.MailProperty.EntryId),
                                             properties(DBHelper.MailProperty.MessageId),
                                             properties(DBHelper.MailProperty.TsEmailId), tsStatus, tsStatusType,
                                             properties(DBHelper.MailProperty.EmailHash),
                                             properties(DBHelper.MailProperty.EmailHashVersion))
            End SyncLock

        Catch constraintEx As NotNullConstraintViolationException
            createLogEntry(LogEntryType.Error, "Null Constraint error Inserting record into the database", "", constraintEx)
            createLogEntry(LogEntryType.Warning, "Printing stacktrace for above error", e:=constraintEx)
        Catch keyEx As KeyNotFoundException
            createLogEntry(LogEntryType.Error, "Missing mail property Inserting record into the database", "", keyEx)
        Catch sqlEx As SQLiteException
            ' Indexing properties here can itself throw KeyNotFoundException if SearchKey,
            ' TsEmailId or EmailHash is missing, and that exception would escape this method.
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, properties(MailProperty.SearchKey),
                                    properties(MailProperty.TsEmailId),
                                    properties(MailProperty.EmailHash))
        End Try
        Return rowId
    End Function

    Public Shared Function GetDBStats() As DBStats
        Dim stats As Object = Nothing
        Try
            SyncLock DBConnectionLock
                ' Statistics are read under the lock like every other query. A SQLite error is
                ' logged and leaves the result Nothing.
                stats = DBConnection.GetDBStats
            End SyncLock
        Catch sqlEx As SQLiteException
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name)
        End Try
        Return stats
    End Function

    Public Shared Sub RemoveOldestRows(numRows As Integer)
        Dim outerEx As Exception = Nothing
        ' Unlike the other methods, a SQLite error here is wrapped and rethrown to the caller
        ' instead of being logged, and no database swap happens.
        SyncLock DBConnectionLock
            Try
                DBConnection.DeleteOldRecords(numRows)
            Catch sqlEx As SQLiteException
                outerEx = New Exception("Error on attempting to remove old rows", sqlEx)
            End Try
        End SyncLock
        If outerEx IsNot Nothing Then
            ' Thrown after the lock is released, so callers catching it can still use the
            ' database.
            Throw outerEx
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when a SQLite error was handled here; otherwise returns what the connection
    ''' reports for the update.
    ''' </summary>
    Public Shared Function UpdateRecordByTsEmailId(tsStatus As String, tsStatusType As TsStatusType, tsEmailId As String) As Integer
        Dim changedRows As Integer = -1
        Try
            SyncLock DBConnectionLock
                changedRows = DBConnection.UpdateTsStatusByTsEmailId(tsStatus, tsStatusType, tsEmailId)
            End SyncLock
        Catch sqlEx As SQLiteException
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, tsEmailId:=tsEmailId)
        End Try
        Return changedRows
    End Function

    ''' <summary>
    ''' Used by DeleteTsStatus to clear a status. Its error handling and -1 result match the other
    ''' update methods.
    ''' </summary>
    Public Shared Function UpdateRecordBySearchKey(tsStatus As String, tsStatusType As TsStatusType, searchKey As String) As Integer
        Dim changedRows As Integer = -1
        Try
            SyncLock DBConnectionLock
                changedRows = DBConnection.UpdateTsStatusBySearchKey(tsStatus, tsStatusType, searchKey)
            End SyncLock
        Catch sqlEx As SQLiteException
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, searchKey:=searchKey)
        End Try
        Return changedRows
    End Function

    ''' <summary>
    ''' The version is passed separately, so a row only matches when both the hash and its version
    ''' name agree.
    ''' </summary>
    Public Shared Function UpdateRecordByEmailHash(tsStatus As String, tsStatusType As TsStatusType, emailHash As String, emailHashVersion As String) As Integer
        Dim changedRows As Integer = -1
        Try
            SyncLock DBConnectionLock
                changedRows = DBConnection.UpdateTsStatusByEmailHash(tsStatus, tsStatusType, emailHash, emailHashVersion)
            End SyncLock
        Catch sqlEx As SQLiteException
            ValidateSQLiteException(sqlEx, MethodBase.GetCurrentMethod().Name, emailHashId:=emailHash)
        End Try
        Return changedRows
    End Function

    ''' <summary>
    ''' Both files existing at start means an earlier session swapped to the temp database: the main
    ''' file is moved to the corrupt path and the temp file takes its name. With neither file, or
    ''' only one, nothing changes.
    ''' </summary>
    Private Shared Sub HandleTempDBFiles()
        Try
            Dim hasMainDB As Boolean = File.Exists(DBConfig.GetDataStorePath())
            Dim hasTempDB As Boolean = File.Exists(DBConfig.GetTempDataStorePath())
            Dim hasCorruptDB As Boolean = File.Exists(DBConfig.GetCorruptDataStorePath())
            If hasMainDB And hasTempDB Then
                If hasCorruptDB Then
                    ' An older corrupt copy is deleted first because File.Move throws when the
                    ' destination already exists.
                    File.Delete(DBConfig.GetCorruptDataStorePath())
                End If
                ' Moving the main file before renaming the temp file frees the main path; in the
                ' reverse order the second move would fail.
                File.Move(DBConfig.GetDataStorePath(), DBConfig.GetCorruptDataStorePath())
                File.Move(DBConfig.GetTempDataStorePath(), DBConfig.GetDataStorePath())
            End If
        Catch ioEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handle the different exceptions from and log the issue in the appropriate way
    ''' Only corruption Is common to all
    ''' </summary>
    Public Shared Sub ValidateSQLiteException(sqlEx As SQLiteException, caller As String, Optional searchKey As String = "", Optional tsEmailId As String = "", Optional emailHashId As String = "")
        ' Only corruption changes state, by swapping databases. Constraint errors and all other
        ' results are just logged, and the caller returns its default value.
        Select Case sqlEx.Result
            Case SQLite3.Result.Corrupt
                createLogEntry(LogEntryType.Error, $"Database is corrupted at {caller}", sqlEx.Message, sqlEx)
                SwapDatabaseConnections()
            Case SQLite3.Result.Constraint
                createLogEntry(LogEntryType.Warning, $"Constraint error on {caller}, SearchKey: {searchKey}, TsEmailId: {tsEmailId}, EmailHashId: {emailHashId}", e:=sqlEx)
            Case Else
                createLogEntry(LogEntryType.Error, $"Attempted DB Operation {caller}, SearchKey: {searchKey}, TsEmailId:{tsEmailId}", e:=sqlEx)
                createLogEntry(LogEntryType.Warning, "Printing stacktrace for above error", e:=sqlEx)
        End Select
    End Sub

    ''' <summary>
    ''' Switches to whichever database is not in use. If the connection path matches neither the
    ''' main nor the temp path, nothing happens.
    ''' </summary>
    Public Shared Sub SwapDatabaseConnections()
        SyncLock DBConnectionLock
            ' Reading DBConnection here opens a connection first if none exists yet; the reentrant
            ' lock permits that.
            If DBConnection.ConnectionPath().Contains(DBConfig.GetDataStorePath()) Then
                DBConnection.CloseConnection()
                ' Any temp file from an earlier run is moved to the corrupt path so the temp
                ' database is created fresh. The corrupt main file is left where it is, and
                ' HandleTempDBFiles handles it on the next start.
                MoveOldDatabase(DBConfig.GetTempDataStorePath())
                DBConnection = DBConnectionFactory.Instance.CreateTemp(DBConfig)
                createLogEntry(LogEntryType.Info, "Swapped from Main Database to Temporary Database")
            ElseIf DBConnection.ConnectionPath().Contains(DBConfig.GetTempDataStorePath()) Then
                DBConnection.CloseConnection()
                ' Going back from temp, the existing main file is moved aside so that Create
                ' builds a new main database at that path.
                MoveOldDatabase(DBConfig.GetDataStorePath())
                DBConnection = DBConnectionFactory.Instance.Create(DBConfig)
                createLogEntry(LogEntryType.Info, "Swapped from Temporary Database to Main Database")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps only the most recent unusable database: any earlier corrupt copy is deleted before
    ''' this file is moved onto that path. A missing file is skipped.
    ''' </summary>
    Public Shared Sub MoveOldDatabase(locationOfOldDB As String)
        If File.Exists(locationOfOldDB) Then
            If File.Exists(DBConfig.GetCorruptDataStorePath()) Then
                File.Delete(DBConfig.GetCorruptDataStorePath())
            End If
            File.Move(locationOfOldDB, DBConfig.GetCorruptDataStorePath())
        End If
    End Sub

    ''' <summary>
    ''' Returns the value only when exactly one entry came back. Example: asking for EmailHash alone
    ''' yields two entries, the hash and its version, so this returns an empty string; a failed read
    ''' or an unknown mail type yields zero entries and also an empty string.
    ''' </summary>
    Private Shared Function ExtractMailProperty(mail As Object, requiredproperty As MailProperty) As String
        Dim properties As Dictionary(Of MailProperty, String) = ExtractMailProperties(mail, requiredproperty)
        If properties.Count = 1 Then
            Return properties.First().Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Interop MailItem and Redemption RDOMail are read through their own helpers. Any other object
    ''' gives an empty dictionary.
    ''' </summary>
    Private Shared Function ExtractMailProperties(mail As Object,
                                                  ParamArray requiredProperties() As MailProperty) _
        As Dictionary(Of MailProperty, String)
        Dim properties As New Dictionary(Of MailProperty, String)
        Try
            If TypeOf mail Is Microsoft.Office.Interop.Outlook.MailItem Then
                Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = mail
                ' Properties are added in request order. If a read throws partway through, the
                ' catch below keeps the entries already added, so callers can receive a partial
                ' dictionary.
                For Each requiredProperty As MailProperty In requiredProperties
                    Select Case requiredProperty
                        Case MailProperty.EntryId
                            properties.Add(requiredProperty, mailItem.EntryID)
                        Case MailProperty.MessageId
                            properties.Add(requiredProperty, COMHelper.GetMessageId(mailItem, String.Empty))
                        Case MailProperty.SearchKey
                            properties.Add(requiredProperty, COMHelper.GetPRSearchKey(mailItem))
                        Case MailProperty.TsEmailId
                            properties.Add(requiredProperty, COMHelper.GetTsEmailId(mailItem))
                        Case MailProperty.TsStatus
                            properties.Add(requiredProperty, COMHelper.GetTsEmailStatusAsString(mailItem))
                        Case MailProperty.EmailHash
                            Dim emailHash As ParsedEmailHash = COMHelper.GetEmailHash(mailItem)
                            properties.Add(requiredProperty, emailHash.Hash)
                            ' The version is added as a by-product of the hash, and no Case
                            ' handles EmailHashVersion on its own, so it is never added twice.
                            properties.Add(MailProperty.EmailHashVersion, emailHash.Version)

                    End Select
                Next
            ElseIf TypeOf mail Is Global.Redemption.RDOMail Then
                Dim rdoMail As Global.Redemption.RDOMail = mail
                For Each requiredProperty As MailProperty In requiredProperties
                    Select Case requiredProperty
                        Case MailProperty.EntryId
                            properties.Add(requiredProperty, rdoMail.EntryID)
                        Case MailProperty.MessageId
                            properties.Add(requiredProperty, RDOHelper.GetMessageId(rdoMail, String.Empty))
                        Case MailProperty.SearchKey
                            properties.Add(requiredProperty, RDOHelper.GetPRSearchKey(rdoMail))
                        Case MailProperty.TsEmailId
                            properties.Add(requiredProperty, RDOHelper.GetTsEmailID(rdoMail))
                        Case MailProperty.TsStatus
                            properties.Add(requiredProperty, RDOHelper.GetTsEmailStatusAsString(rdoMail))
                        Case MailProperty.EmailHash
                            Dim eh As ParsedEmailHash = RDOHelper.GetEmailHash(rdoMail)
                            properties.Add(requiredProperty, eh.Hash)
                            properties.Add(MailProperty.EmailHashVersion, eh.Version)
                    End Select
                Next
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown. Callers see missing keys: InsertRecord then
            ' catches KeyNotFoundException, and ExtractMailProperty returns an empty string.
            createLogEntry(LogEntryType.Error, "Error on extracting properties from mail", "", ex)
        End Try
        Return properties
    End Function

#End Region

    ''' <summary>
    ''' InsertRecord takes these values as an Integer, so the numbers are what the status-type
    ''' column holds.
    ''' </summary>
    Public Enum TsStatusType
        NoStatus = 0
        HasStatus = 1
        HasWarning = 2
    End Enum

    ''' <summary>
    ''' EmailHashVersion can be requested, but ExtractMailProperties fills it only as part of
    ''' EmailHash.
    ''' </summary>
    Public Enum MailProperty
        EntryId = 0
        MessageId
        SearchKey
        TsEmailId
        TsStatus
        EmailHash
        EmailHashVersion
    End Enum


End Class
