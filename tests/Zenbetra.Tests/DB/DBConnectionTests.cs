/*
 * Exercises the SQLite-backed e-mail store through IDBConnection. Each test gets a fresh store in
 * its own temporary folder, inserts rows with InsertEmail, then checks lookups, status updates,
 * uniqueness of the search key, pruning of old rows and the store's statistics. xUnit builds a new
 * instance of the class for every test, so the constructor and Dispose bracket each test and no
 * rows carry over between tests.
 */
using System;
using System.IO;
using SQLite;
using Xunit;
using Zenbetra.Outlook.DB;

namespace Zenbetra.Tests.DB
{
    public class DBConnectionTests : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits without hyphens, so each instance gets its own folder
        /// under the temp path.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "zdb-" + Guid.NewGuid().ToString("N"));
        private readonly IDBConnection _db;

        public DBConnectionTests()
        {
            Directory.CreateDirectory(_folder);
            _db = DBConnectionFactory.Instance.Create(new DBConnectionConfig { DataStoreFolder = _folder, SQLiteFolder = "." });
        }

        public void Dispose()
        {
            // Closing the connection first keeps the store file from being held open while the
            // folder is deleted recursively.
            _db.CloseConnection();
            Directory.Delete(_folder, true);
        }

        [Fact]
        public void CreatesTheStoreMigratedToVersion1()
        {
            Assert.Equal(Path.Combine(_folder, "Zenbetra.LocalStore.dat"), _db.ConnectionPath());
            var stats = _db.GetDBStats();
            Assert.Equal(1, stats.Version);
            Assert.Equal(0, stats.RowCount);
            Assert.True(stats.PageSize > 0 && stats.PageCount > 0);
        }

        [Fact]
        public void InsertsAndReadsBackBySearchKeyAndHash()
        {
            Assert.Equal(1, _db.InsertEmail("sk1", "entry1", "<m1@x>", " ", "{}", 1, "h1", "1"));
            var row = _db.SelectEmailBySearchKey("sk1");
            Assert.Equal("entry1", row.EntryId);
            // The fourth InsertEmail argument is the TsEmailId, as UpdateTsStatusByTsEmailId
            // finding "ts1" below shows, and a blank one reads back as null.
            Assert.Null(row.TsEmailId);
            Assert.Equal("sk1", _db.SelectEmailByEmailHash("h1", "1").SearchKey);
            // A hash lookup matches only when the version matches too: "h1" with version "2" finds
            // nothing, and the update below with "2" touches no row.
            Assert.Null(_db.SelectEmailByEmailHash("h1", "2"));
            Assert.Null(_db.SelectEmailBySearchKey("nope"));
        }

        [Fact]
        public void ASecondInsertOfTheSameKeyIsAConstraintError()
        {
            _db.InsertEmail("sk1", "e1", "m1", "ts1", "", 0, "", "");
            var e = Assert.Throws<SQLiteException>(() => _db.InsertEmail("sk1", "e2", "m2", "ts2", "", 0, "", ""));
            Assert.Equal(SQLite3.Result.Constraint, e.Result);
        }

        [Fact]
        public void UpdatesTheStatusByEachKey()
        {
            _db.InsertEmail("sk1", "e1", "m1", "ts1", "", 0, "h1", "1");
            Assert.Equal(1, _db.UpdateTsStatusBySearchKey("a", 1, "sk1"));
            Assert.Equal("a", _db.SelectEmailBySearchKey("sk1").TsStatus);
            Assert.Equal(1, _db.UpdateTsStatusByTsEmailId("b", 2, "ts1"));
            Assert.Equal(2, _db.SelectEmailBySearchKey("sk1").TsStatusType);
            Assert.Equal(1, _db.UpdateTsStatusByEmailHash("c", 1, "h1", "1"));
            Assert.Equal("c", _db.SelectEmailBySearchKey("sk1").TsStatus);
            Assert.Equal(0, _db.UpdateTsStatusByEmailHash("d", 1, "h1", "2"));
        }

        [Fact]
        public void DeletesTheOldestRowsBelowType2Only()
        {
            _db.InsertEmail("warn", "e0", "m0", "t0", "", 2, "", "");
            // Types come out as 1, 0, 1 for sk1 to sk3, so of the four rows only "warn" has type
            // 2; two rows must remain, with "warn" among them.
            for (int i = 1; i <= 3; i++)
            {
                _db.InsertEmail("sk" + i, "e" + i, "m" + i, "t" + i, "", i % 2, "", "");
            }
            _db.DeleteOldRecords(2);
            Assert.Equal(2, _db.GetDBStats().RowCount);
            Assert.NotNull(_db.SelectEmailBySearchKey("warn"));
        }
    }
}
