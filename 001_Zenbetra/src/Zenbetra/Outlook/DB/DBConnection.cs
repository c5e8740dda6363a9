/*
 * Keeps a local SQLite cache of email records, each keyed by a search key and holding ids, a
 * status and its type. The constructor opens the file, creates the original table and indexes,
 * then applies numbered migrations tracked in the database's user_version. Callers then insert
 * rows, look them up by search key or by hash plus hash version, update a status (which also
 * refreshes the row's timestamp), read file statistics and trim the oldest low-status rows. One
 * sqlite-net connection field serves every call until CloseConnection clears it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using SQLite;

namespace Zenbetra.Outlook.DB
{
    public class DBConnection : IDBConnection
    {
        /// <summary>
        /// These names are public so that EmailRow's mapping attributes use them; the hand-written
        /// SQL strings below spell the same names out, so both must change together.
        /// </summary>
        public const string SQL_EMAIL_TABLE = "email";
        public const string SQL_EMAIL_SEARCH_KEY_COLUMN = "search_key";
        public const string SQL_EMAIL_ENTRY_ID_COLUMN = "entry_id";
        public const string SQL_EMAIL_MESSAGE_ID_COLUMN = "message_id";
        public const string SQL_EMAIL_TS_EMAIL_ID_COLUMN = "ts_email_id";
        public const string SQL_EMAIL_TIMESTAMP_COLUMN = "timestamp";
        public const string SQL_EMAIL_TS_STATUS_COLUMN = "ts_status";
        public const string SQL_EMAIL_TS_STATUS_TYPE_COLUMN = "ts_status_type";
        // `email_hash` and `email_hash_version` are columns that were genarated and added by the 1st 
        // sql migration. Please refer the `SqlMigrations` dictionary for the 1st sql migration
        public const string SQL_EMAIL_EMAIL_HASH_COLUMN = "email_hash";
        public const string SQL_EMAIL_EMAIL_HASH_VERSION_COLUMN = "email_hash_version";

        // Fields
        private const string SQL_DATETIME_NOW = "(STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW'))";

        private const string SQL_EMAIL_TABLE_ROW_COUNT = "SELECT COUNT(*) FROM email";

        /// <summary>
        /// Creates the pre-migration shape, with no hash columns and a non-null ts_email_id;
        /// migration 1 rebuilds the table, so a fresh file and an upgraded file end in the same
        /// shape.
        /// </summary>
        private const string SQL_EMAIL_TABLE_CREATE =
            "CREATE TABLE IF NOT EXISTS 'email' ('search_key' varchar primary key not null,'entry_id' varchar not null,'message_id' varchar,'ts_email_id' varchar not null,'ts_status_type' integer default 0,'ts_status' varchar,'timestamp' datetime default (STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW')))";

        private const string SQL_EMAIL_SEARCH_KEY_INDEX = "email_search_key";

        private const string SQL_EMAIL_SEARCH_KEY_INDEX_CREATE =
            "CREATE UNIQUE INDEX IF NOT EXISTS 'email_search_key' ON 'email' ('search_key')";

        private const string SQL_EMAIL_TS_EMAIL_ID_INDEX = "email_ts_email_id";

        /// <summary>
        /// Partial unique index: any number of rows may have a null ts_email_id, but two equal
        /// non-null values are rejected.
        /// </summary>
        private const string SQL_EMAIL_TS_EMAIL_ID_INDEX_CREATE =
            "CREATE UNIQUE INDEX IF NOT EXISTS 'email_ts_email_id' ON 'email' ('ts_email_id') WHERE [ts_email_id] IS NOT NULL";

        private const string SQL_EMAIL_EMAIL_HASH_INDEX = "email_email_hash";

        private const string SQL_EMAIL_EMAIL_HASH_INDEX_CREATE =
            "CREATE UNIQUE INDEX IF NOT EXISTS 'email_email_hash' ON 'email' ('email_hash') WHERE [email_hash] IS NOT NULL";

        private const string SQL_EMAIL_FIELD_LIST =
            "[search_key],[entry_id],[message_id],[ts_email_id],[ts_status_type],[ts_status],[email_hash],[email_hash_version]";

        private const string SQL_EMAIL_SELECT_BY_SEARCH_KEY =
            "SELECT [search_key],[entry_id],[message_id],[ts_email_id],[ts_status_type],[ts_status],[email_hash],[email_hash_version] FROM email WHERE [search_key] = ?";

        private const string SQL_EMAIL_SELECT_BY_EMAIL_HASH =
            "SELECT [search_key],[entry_id],[message_id],[ts_email_id],[ts_status_type],[ts_status],[email_hash],[email_hash_version] FROM email WHERE [email_hash] = ? AND [email_hash_version] = ?";

        /// <summary>
        /// The inner select takes the rows with the oldest timestamps whose status type is below 2,
        /// up to the bound count; rows with status type 2 or higher are never removed here.
        /// </summary>
        private const string SQL_DELETE_OLD_ROWS =
            "DELETE FROM email WHERE ROWID IN (SELECT ROWID FROM email WHERE [ts_status_type] < 2 ORDER BY [timestamp] ASC LIMIT ?)";

        /// <summary>
        /// Each status update resets timestamp to now, which moves the row to the back of the
        /// deletion order used by SQL_DELETE_OLD_ROWS.
        /// </summary>
        private const string SQL_EMAIL_UPDATE_TS_STATUS_BY_SEARCH_KEY =
            "UPDATE email SET [ts_status] = ?, [ts_status_type] = ?, [timestamp] = (STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW'))WHERE [search_key] = ?";

        private const string SQL_EMAIL_UPDATE_TS_STATUS_BY_TS_EMAIL_ID =
            "UPDATE email SET [ts_status] = ?, [ts_status_type] = ?, [timestamp] = (STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW'))WHERE [ts_email_id] = ?";

        private const string SQL_EMAIL_UPDATE_TS_STATUS_BY_EMAIL_HASH =
            "UPDATE email SET [ts_status] = ?, [ts_status_type] = ?, [timestamp] = (STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW'))WHERE [email_hash] = ? AND [email_hash_version] = ?";

        private const string SQL_DB_PAGE_SIZE = "SELECT * FROM PRAGMA_PAGE_SIZE";

        private const string SQL_DB_FREE_PAGE_COUNT = "SELECT * FROM PRAGMA_FREELIST_COUNT";

        private const string SQL_DB_PAGE_COUNT = "SELECT * FROM PRAGMA_PAGE_COUNT";

        /// <summary>
        /// user_version is an integer in the database header, 0 on a new file, here holding the
        /// last applied migration number.
        /// </summary>
        private const string SQL_GET_USER_VERSION = @"PRAGMA user_version;";

        private const string SQL_SET_USER_VERSION_FORMAT = @"PRAGMA user_version = {0};";

        // This requires the new email row to contain the `email_hash` and `email_hash_version` for all
        // the legacy rows that were present in the db before the new version got installed
        private static readonly IDictionary<int, List<string>> SqlMigrations;

        /// <summary>
        /// The one sqlite-net connection used by every query, set in the constructor and cleared by
        /// CloseConnection.
        /// </summary>
        private SQLiteConnection _connection;

        static DBConnection()
        {
            // Keys are target user_version values, and each list runs as one transaction in
            // RunMigration. Migration 1 copies every row with NULL in both hash columns and
            // recreates all three indexes, because dropping the old table drops its indexes.
            SqlMigrations = new Dictionary<int, List<string>>();
            SqlMigrations[1] = new List<string>()
            {
                @"CREATE TABLE new_email ('search_key' varchar primary key not null, 'entry_id' varchar not null, 'message_id' varchar, 'ts_email_id' varchar, 'ts_status_type' integer default 0, 'ts_status' varchar, 'timestamp' datetime default (STRFTIME('%Y-%m-%d %H:%M:%f', 'NOW')), 'email_hash' varchar, 'email_hash_version' varchar );",
                @"INSERT INTO new_email SELECT search_key, entry_id, message_id, ts_email_id, ts_status_type, ts_status, timestamp, NULL, NULL FROM email;",
                @"DROP TABLE email;",
                @"ALTER TABLE new_email RENAME to email;",
                @"CREATE UNIQUE INDEX IF NOT EXISTS 'email_search_key' ON 'email' ('search_key');",
                @"CREATE UNIQUE INDEX IF NOT EXISTS 'email_ts_email_id' ON 'email' ('ts_email_id') WHERE [ts_email_id] IS NOT NULL;",
                @"CREATE UNIQUE INDEX IF NOT EXISTS 'email_email_hash' ON 'email' ('email_hash') WHERE [email_hash] IS NOT NULL;"
            };
        }

        public DBConnection(string dataStorePath)
        {
            if (string.IsNullOrEmpty(dataStorePath))
            {
                throw new ArgumentException("dataStorePath");
            }

            _connection = GetConnection(dataStorePath);
            // Creation and migration both run here, so a returned instance already has the current
            // table shape.
            InitializeSchema(_connection);
        }

        /// <summary>
        /// storeDateTimeAsTicks false makes sqlite-net store DateTime values as text, like the
        /// STRFTIME timestamps.
        /// </summary>
        private SQLiteConnection GetConnection(string dataStorePath)
        {
            // SQLite.Net
            return new SQLiteConnection(dataStorePath, storeDateTimeAsTicks: false);
        }

        private void InitializeSchema(SQLiteConnection connection)
        {
            // Creation runs first because the migration statements read from an existing email
            // table; on an existing file the IF NOT EXISTS statements do nothing.
            CreateSchema(connection);
            MigrateSchema();
        }
        
        private void CreateSchema(SQLiteConnection connection)
        {
            connection.Execute(SQL_EMAIL_TABLE_CREATE);
            connection.Execute(SQL_EMAIL_SEARCH_KEY_INDEX_CREATE);
            connection.Execute(SQL_EMAIL_TS_EMAIL_ID_INDEX_CREATE);
        }

		public virtual void MigrateSchema()
		{
            int currentVersion = GetCurrentVersion();
            // Migrations run in ascending key order, skipping any at or below the stored version.
            // Example: a file at version 0 runs migration 1 and reaches 1; a file already at 1
            // runs nothing.
            foreach (var migration in SqlMigrations.OrderBy(kv => kv.Key))
            {
                if (currentVersion < migration.Key)
                {
                    currentVersion = RunMigration(migration.Key, migration.Value);
                }
            }
        }

        public virtual int RunMigration(int newVersion, IEnumerable<string> sqlStatements)
        {
            int currentVersion = GetCurrentVersion();

            // We already upgraded the db to the this version, no work to do
            if (newVersion <= currentVersion)
            {
                return currentVersion;
            }

            try
            {
                // The statements and the version change share one transaction, so if any step
                // throws, Rollback restores the old table and version and the exception
                // propagates.
                _connection.BeginTransaction();

                foreach (var statement in sqlStatements)
                {
                    if (!string.IsNullOrWhiteSpace(statement))
                    {
                        _connection.Execute(statement);
                    }
                }
                _connection.Execute(String.Format(SQL_SET_USER_VERSION_FORMAT, newVersion));

                _connection.Commit();
            }
            catch
            {
                _connection.Rollback();
                throw;
            }

            // The version read back after commit becomes MigrateSchema's bar for the next
            // migration.
            return GetCurrentVersion();
        }

        public virtual int GetCurrentVersion()
        {
            return _connection.ExecuteScalar<int>(SQL_GET_USER_VERSION);
        }

		public void CloseConnection()
        {
            // Once the field is null, every other member of this instance needs a new
            // DBConnection.
            _connection.Close();
            _connection = null;
        }

        /// <summary>
        /// Get current SQLite database file path.
        /// </summary>
        /// <returns>Path of database file.</returns>
        public string ConnectionPath()
        {
            return _connection.DatabasePath;
        }

        public int InsertEmail(EmailRow email)
        {
            try
            {
                return _connection.Insert(email);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Blank tsEmailId, emailHash and emailHashVersion become null, so the partial unique
        /// indexes skip them: two rows with an empty hash do not collide, while a repeated
        /// searchKey still fails on the primary key.
        /// </summary>
        public int InsertEmail(string searchKey, string entryId, string messageId, string tsEmailId, string tsStatus, int tsStatusType, string emailHash, string emailHashVersion)
        {
            try
            {
                var email = new EmailRow()
                {
                    SearchKey = searchKey,
                    EntryId = entryId,
                    MessageId = messageId,
                    TsEmailId = string.IsNullOrWhiteSpace(tsEmailId) ? null : tsEmailId,
                    TsStatus = tsStatus,
                    TsStatusType = tsStatusType,
                    EmailHash = string.IsNullOrWhiteSpace(emailHash) ? null : emailHash,
                    EmailHashVersion = string.IsNullOrWhiteSpace(emailHashVersion) ? null : emailHashVersion
                };
                return InsertEmail(email);
            }
            catch
            {
                throw;
            }
        }

        public EmailRow SelectEmailBySearchKey(string searchKey)
        {
            try
            {
                // search_key is the primary key, so at most one row matches, and null is returned
                // when none does.
                return _connection.Query<EmailRow>(SQL_EMAIL_SELECT_BY_SEARCH_KEY, searchKey).FirstOrDefault();
            }
            catch
            {
                throw;
            }
        }

        public EmailRow SelectEmailByEmailHash(string emailHash, string emailHashVersion)
        {
            try
            {
                // Both hash and version must match; null is returned when no row does.
                return _connection.Query<EmailRow>(SQL_EMAIL_SELECT_BY_EMAIL_HASH, emailHash, emailHashVersion).FirstOrDefault();
            }
            catch
            {
                throw;
            }
        }

        public int UpdateTsStatusBySearchKey(string tsStatus, int tsStatusType, string searchKey)
        {
            try
            {
                // Execute returns the number of rows changed, so 0 means no row had this key.
                return _connection.Execute(SQL_EMAIL_UPDATE_TS_STATUS_BY_SEARCH_KEY,
                    tsStatus, tsStatusType, searchKey);
            }
            catch
            {
                throw;
            }
        }

        public int UpdateTsStatusByTsEmailId(string tsStatus, int tsStatusType, string tsEmailId)
        {
            try
            {
                return _connection.Execute(SQL_EMAIL_UPDATE_TS_STATUS_BY_TS_EMAIL_ID,
                    tsStatus, tsStatusType, tsEmailId);
            }
            catch
            {
                throw;
            }
        }

        public int UpdateTsStatusByEmailHash(string tsStatus, int tsStatusType, string emailHash, string emailHashVersion)
        {
            // A null emailHash matches nothing, since equality with NULL is never true in SQL.
            return _connection.Execute(SQL_EMAIL_UPDATE_TS_STATUS_BY_EMAIL_HASH,
                tsStatus, tsStatusType, emailHash, emailHashVersion);
        }

        public DBStats GetDBStats()
        {
            try
            {
                // File size in bytes is PageSize times PageCount; for example 4096-byte pages, 250
                // pages and 10 free pages give 1,024,000 bytes, of which 40,960 are in unused
                // pages.
                return new DBStats()
                {
                    PageSize = _connection.ExecuteScalar<int>(SQL_DB_PAGE_SIZE),
                    PageCount = _connection.ExecuteScalar<int>(SQL_DB_PAGE_COUNT),
                    FreePageCount = _connection.ExecuteScalar<int>(SQL_DB_FREE_PAGE_COUNT),
                    RowCount = _connection.ExecuteScalar<int>(SQL_EMAIL_TABLE_ROW_COUNT),
                    Version = GetCurrentVersion()
                };
            }
            catch
            {
                throw;
            }
        }

        public int DeleteOldRecords(int rowThreshold)
        {
            try
            {
                // The bound count caps how many rows are deleted: 0 removes none, and in SQLite a
                // negative LIMIT removes every eligible row.
                return _connection.Query<int>(SQL_DELETE_OLD_ROWS, rowThreshold).FirstOrDefault();
            }
            catch
            {
                throw;
            }
        }
    }
}
