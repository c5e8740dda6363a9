/*
 * Tests of the static MAPIManager against stores built by MapiHostFixture: per-thread RDO
 * sessions, context shared across threads, the logger's level mapping, and the Run family of
 * scans. BuildStore fills one store with mails that each exercise one rule: folder name filters,
 * hidden folders, non-mail folders, message class, sync count and dates before the onboarding
 * date. Each scan returns entry id and date pairs, and Keys turns them into sorted subjects for
 * comparison. Because the manager is static, state set here, such as Context.ComplianceFolderID,
 * stays for later tests in the collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using NLog;
using NLog.Targets;
using Redemption;
using Xunit;
using Zenbetra.Common.Logging;
using Zenbetra.MAPI;

namespace Zenbetra.Tests.MAPI
{
    [Collection("MAPIManager")]
    public class MapiManagerTests
    {
        /// <summary>
        /// Onboarding is the cutoff passed to every scan; Before falls earlier and is what the date
        /// rule leaves out, while After and Later fall after it.
        /// </summary>
        private static readonly DateTime Onboarding = new DateTime(2024, 1, 1);
        private static readonly DateTime After = new DateTime(2024, 3, 5, 10, 20, 30);
        private static readonly DateTime Later = new DateTime(2024, 3, 6, 8, 0, 0);
        private static readonly DateTime Before = new DateTime(2023, 6, 1);

        private readonly MapiHostFixture _host;

        public MapiManagerTests(MapiHostFixture host)
        {
            _host = host;
        }

        /// <summary>
        /// A store with nested folders: what a scan must find, and what the folder filters and the
        /// sync-count and date rules must leave out.
        /// </summary>
        private RDOStore BuildStore(Dictionary<string, string> ids, out RDOFolder projects)
        {
            // Against the Run calls: "new" is found by both kinds, "synced" by neither, "behind",
            // "old" and "invite" by only one kind, and every mail added after the Projects folder
            // except "nested" and "sent" is absent.
            var store = _host.NewStore();
            var inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            MapiHostFixture.AddMail(inbox, ids, "new", After, Later);
            MapiHostFixture.AddMail(inbox, ids, "synced", After, Later, syncCount: 5);
            MapiHostFixture.AddMail(inbox, ids, "behind", After, Later, syncCount: 1);
            MapiHostFixture.AddMail(inbox, ids, "old", Before, Before);
            MapiHostFixture.AddMail(inbox, ids, "invite", After, Later, messageClass: "IPM.Appointment");
            projects = inbox.Folders.Add("Projects");
            MapiHostFixture.AddMail(projects, ids, "nested", After, After);
            var hidden = projects.Folders.Add("Hidden");
            // Sets a boolean property tag on the folder; the scans are expected to skip this
            // folder's mail.
            hidden.Fields["http://schemas.microsoft.com/mapi/proptag/0x10F4000B"] = true;
            MapiHostFixture.AddMail(hidden, ids, "hidden", After, After);
            // The folder names differ in case from the filter strings "JUNK" and "secret" passed
            // to Run, and these mails are still expected absent.
            MapiHostFixture.AddMail(store.IPMRootFolder.Folders.Add("Junk Stuff"), ids, "ignored", After, After);
            MapiHostFixture.AddMail(store.IPMRootFolder.Folders.Add("Secret"), ids, "blacklisted", After, After);
            MapiHostFixture.AddMail(store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar), ids, "calendar", After, After, messageClass: "IPM.Note");
            // A received time of MinValue makes Run report the sent time for this mail instead.
            MapiHostFixture.AddMail(store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail), ids, "sent", After, DateTime.MinValue);
            return store;
        }

        /// <summary>
        /// Sorting makes the comparison independent of scan order; an entry id not seeded by
        /// BuildStore makes the lookup throw.
        /// </summary>
        private static string[] Keys(List<KeyValuePair<string, DateTime>> found, Dictionary<string, string> ids) =>
            found.Select(p => ids[p.Key]).OrderBy(k => k).ToArray();

        [Fact]
        public void RdoSession_IsOnePerThread_AndASecondThreadLogsOnToTheMainProfile()
        {
            var mine = MAPIManager.RdoSession;
            // Repeated reads on one thread return the same session object.
            Assert.Same(mine, MAPIManager.RdoSession);
            Assert.Equal(_host.Profile.Name, mine.ProfileName);
            Assert.Equal("alice@example.test", MAPIManager.MainAccount.Name);

            var store = _host.NewStore();
            RDOSession first = null, second = null;
            string opened = null;
            var thread = new Thread(() =>
            {
                first = MAPIManager.RdoSession;
                opened = first.GetStoreFromID(store.EntryID).Name;
                // After ReleaseSession the next read on this thread creates a new session, and the
                // released one throws COMException when used.
                MAPIManager.ReleaseSession();
                second = MAPIManager.RdoSession;
            });
            thread.Start();
            thread.Join();

            Assert.Equal(store.Name, opened);
            Assert.NotSame(mine, first);
            Assert.NotSame(first, second);
            Assert.Throws<COMException>(() => first.ProfileName);
        }

        [Theory]
        [InlineData("sql", new[] { "invite", "nested", "new", "old", "sent" })]
        [InlineData("restriction", new[] { "behind", "nested", "new", "sent" })]
        public void Run_ScansTheWholeStore(string searchKind, string[] expected)
        {
            var ids = new Dictionary<string, string>();
            var store = BuildStore(ids, out _);

            // With "sql", "old" and the appointment are returned and "behind" is not; with
            // "restriction" it is the reverse. Both leave out "synced" with a count of 5 when 2 is
            // passed.
            var found = MAPIManager.Run(store.EntryID, new List<string> { "JUNK" }, new List<string> { "secret" }, Onboarding, searchKind, null, true, 2, "olOnline");

            Assert.Equal(expected, Keys(found, ids));
            // The reported date is the received time when one is set, so "new" gives Later and
            // "sent" falls back to After.
            Assert.Equal(Later, found.Single(p => ids[p.Key] == "new").Value);
            Assert.Equal(After, found.Single(p => ids[p.Key] == "sent").Value);
        }

        [Fact]
        public void Run_WithTheCallersQuery_SelectsWhatItSays()
        {
            var ids = new Dictionary<string, string>();
            var store = BuildStore(ids, out _);
            // A caller's query replaces the built-in selection: "old" is returned despite
            // predating the onboarding date, and only the two named subjects are returned.
            var sql = "SELECT EntryID, SentOn, ReceivedTime from FOLDER where Subject = 'old' OR Subject = 'nested' order by LastModificationTime desc";

            var found = MAPIManager.Run(store.EntryID, new List<string>(), null, Onboarding, "sql", sql);

            Assert.Equal(new[] { "nested", "old" }, Keys(found, ids));
        }

        [Fact]
        public void RunInboxSync_ScansOnlyTheInbox()
        {
            var ids = new Dictionary<string, string>();
            var store = BuildStore(ids, out _);

            var found = MAPIManager.RunInboxSync(store.EntryID, new List<string>(), null, Onboarding, "restriction", null, true, 2);

            // Only the inbox's own mails are scanned: "nested" in its Projects subfolder is
            // absent, and the restriction rules still drop "old", "synced" and the appointment.
            Assert.Equal(new[] { "behind", "new" }, Keys(found, ids));
        }

        [Fact]
        public void RunSentItemsSync_ScansOnlySentItems()
        {
            var ids = new Dictionary<string, string>();
            var store = BuildStore(ids, out _);

            var found = MAPIManager.RunSentItemsSync(store.EntryID, new List<string>(), null, Onboarding);

            Assert.Equal(new[] { "sent" }, Keys(found, ids));
        }

        [Fact]
        public void RunRedirectFoldersSync_ScansTheGivenFoldersOnly()
        {
            var ids = new Dictionary<string, string>();
            var store = BuildStore(ids, out var projects);
            var folders = new HashSet<string> { projects.EntryID, store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).EntryID };

            // Only the two listed folders are scanned; the Hidden subfolder under Projects
            // contributes nothing, and the inbox mails are absent.
            var found = MAPIManager.RunRedirectFoldersSync(store.EntryID, new List<string>(), null, folders, Onboarding, "sql", null, true, 1, "olOnline");

            Assert.Equal(new[] { "nested", "sent" }, Keys(found, ids));
        }

        [Fact]
        public void Context_IsSharedAcrossThreads()
        {
            // This writes to the shared static context and is not reset afterwards.
            MAPIManager.Context.ComplianceFolderID = "folder-1";
            Zenbetra.MAPI.AppContext seen = null;
            var thread = new Thread(() => seen = MAPIManager.Context);
            thread.Start();
            thread.Join();

            // Unlike RdoSession, Context is one instance for all threads.
            Assert.Same(MAPIManager.Context, seen);
            Assert.Equal("folder-1", seen.ComplianceFolderID);
        }

        [Fact]
        public void Logger_WritesMetricAndVerboseEntries()
        {
            var target = new MemoryTarget { Layout = "${level}|${message}" };
            var config = new NLog.Config.LoggingConfiguration();
            config.AddRuleForAllLevels(target);
            var logger = new LogFactory { Configuration = config }.GetLogger("mapi");

            Zenbetra.MAPI.Logger.createLogEntry(logger, LogEntryType.Metric, "Folders scanned", "{\"n\": 3}");
            Zenbetra.MAPI.Logger.createLogEntry(logger, LogEntryType.Verbose, "Skipping hidden", "x");

            // Metric entries log at Info and Verbose at Trace, each message formatted as the
            // title, ", value: " and the value.
            Assert.Equal(new[] { "Info|Folders scanned, value: {\"n\": 3}", "Trace|Skipping hidden, value: x" }, target.Logs);
        }
    }
}
