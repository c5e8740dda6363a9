/*
 * Wraps Redemption (RDO) access to an Outlook MAPI profile for mailbox scanning. Initialize stores
 * the main thread's MAPI object, and the RdoSession property then gives each managed thread its
 * own RDOSession, cached in a static dictionary keyed by thread ID and logged on by profile name
 * when the main object cannot be attached. The Run overloads and the inbox, sent-items and
 * redirect-folder variants resolve a store, turn the named property ZenbetraSyncCount into a
 * PT_LONG tag, and collect folder entry IDs for GetEmailEntryIDs, which filters folders and
 * queries each one by SQL or by a MAPI restriction. Results pair message entry IDs with the later
 * of their sent and received times, and AddUserProperty writes the counter those queries test. All
 * state is static, so Initialize must run first on the thread whose ID it is given, and the first
 * release ends the manager for the whole process.
 */
using Zenbetra.Common.Logging;

using ADODB;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Reflection;
using Redemption;

namespace Zenbetra.MAPI
{
    /// <summary>
    /// Instances carry no data of their own: every field is static, and the instance members only
    /// route Dispose and finalization to the static ReleaseManager.
    /// </summary>
    public class MAPIManager: IDisposable
    {
        #region [ Class Fields ]

        /// <summary>
        /// Set by the first Initialize call and never cleared; RdoSession returns null while it is
        /// false, and later Initialize calls are ignored once it is true.
        /// </summary>
        private static bool _isInitialized = false;
        /// <summary>
        /// Shared lock for the lazy Context getter, the RdoSession getter and both ReleaseSession
        /// overloads, which read or change the session dictionary or the context.
        /// </summary>
        private static object _sync = new object();

        // The default folder IDs
        private static string _offlineSendFolderEntryId = string.Empty;
        private static string _complianceAlertsFolderEntryId = string.Empty;
        private static string _hiddenFoldersStoreId = string.Empty;
        /// <summary>
        /// Created lazily by the Context property under _sync and then shared by every caller.
        /// </summary>
        private static AppContext _context;

        // Holds the main mapi object which was passed through the Initialize()
        private static object _mainThreadMapiObject;

        // Holds the profile name associated with the _mailThreadMapiObject
        // mainThreadMapiObject is actually a Microsoft.Office.Interop.Outlook.NameSpace COM object
        private static string _profileName;

        /// <summary>
        /// Becomes true the first time a non-main thread has to call Logon and stays true; from
        /// then on, releasing a session calls Logoff as long as more than one session is cached.
        /// </summary>
        private static bool _isLogonRequired = false;

        /// <summary>
        /// Supplied by Initialize and passed to every Logger.createLogEntry call in this class, so
        /// it is null until Initialize runs.
        /// </summary>
        private static NLog.ILogger _logger;

        // This dictionary is used in multi-threaded applications where we need to create an RDOSession for each non-main thread.
        private static Dictionary<int, object> _sessions;

        /// <summary>
        /// Created by Initialize and bound to the main thread's MAPI object; the MAPIUtils property
        /// returns this same instance to every thread.
        /// </summary>
        private static Redemption.MAPIUtils _utils;

        /// <summary>
        /// Thread ID given to Initialize; RdoSession compares the current ManagedThreadId with it
        /// to decide whether to record the profile name and whether the Logon fallback is allowed.
        /// </summary>
        private static int _mainThreadId;

        /// <summary>
        /// Static, so it marks the whole manager as released: after the first ReleaseManager call,
        /// ReleaseManager and the parameterless ReleaseSession return at once for every caller and
        /// every instance.
        /// </summary>
        private static bool disposed = false;
        #endregion [ Class Fields ]

        #region [ Destructor ]

        // Implement this Dispose() method to be able to make explicit calls in the using() context of the C# language 
        public void Dispose()
        {
            // Routes explicit disposal to the shared static teardown and suppresses finalization,
            // so this instance does not reach ReleaseManager a second time from the finalizer.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not consulted: explicit disposal and finalization both end in
        /// ReleaseManager, which releases the static per-thread sessions shared by all callers.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            ReleaseManager();
        }

        // Destructor() will be called when this class is destroyed if the client code doesn't call Dispose()
        ~MAPIManager()
        {
            // Runs on the finalizer thread when Dispose was not called, so finalizing any instance
            // also tears down the shared sessions.
            Dispose(false);
        }

        #endregion [ Destructor ]

        #region [ Class Methods ]

        /// <summary>
        /// Empties the session dictionary one entry at a time, taking the last enumerated entry
        /// each round, logging off where required and releasing each COM wrapper. If Initialize
        /// never ran, _sessions is null and the outer catch only logs the failure.
        /// </summary>
        private static void ReleaseCOMObjects()
        {
            try
            {
                // This is only needed for the non-main threads/sessions, you can't release a session on the main thread here
                while (_sessions.Count > 0)
                {
                    // Get the last item in the list
                    var item = _sessions.Last();

                    try
                    {
                        // Release the RDO session associated with that thread
                        var obj = item.Value;

                        // Logoff applies only once some thread needed Logon, and is skipped for
                        // the final remaining entry (Count equal to 1), which is released without
                        // logging off.
                        if (obj != null && _isLogonRequired && _sessions.Count != 1)
                        {
                            var session = obj as RDOSession;
                            if (session != null)
                            {
                                session.Logoff();
                            }
                        }
                        // ReleaseComObject decrements the wrapper's reference count by one; any
                        // failure here is logged by the inner catch and does not stop the loop.
                        Marshal.ReleaseComObject(obj);
                        obj = null;
                    }
                    catch (Exception ex)
                    {
                        // Removal happens after this catch, so an entry whose logoff or release
                        // threw is still removed and the loop cannot pick it again.
                        Logger.createLogEntry(_logger, LogEntryType.Error, $"Unable to release an RDO session object.", "", ex);
                    }

                    // Remove the item
                    _sessions.Remove(item.Key);
                }
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
        }

        /// <summary>
        /// Resolves the store from its entry ID through the calling thread's session, asks it for
        /// the named property's ID in the public-strings set, and releases the store before
        /// returning. Invalid arguments throw before the try, while a failed lookup is logged and
        /// yields 0, which callers must read as failure.
        /// </summary>
        private static uint GetUserPropertyID(string storeID, string userPropertyName)
        {
            if (string.IsNullOrWhiteSpace(storeID))
            {
                throw new ArgumentNullException("A MAPI object ID is not valid. It can't be null (Nothing in VB.NET) or empty string.");
            }

            if (string.IsNullOrWhiteSpace(userPropertyName))
            {
                throw new ArgumentNullException(nameof(userPropertyName), "The user property name can't be null or empty string.");
            }

            uint userPropertyID = 0;
            RDOStore store = null;

            try
            {
                // Get the RDOStore
                store = RdoSession.GetStoreFromID(storeID);

                // Get the ID for our user defined custom property from the public strings property set.
                userPropertyID = (uint)store.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", userPropertyName);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                // This overload obtained the store itself, so it releases it; the RDOStore
                // overload below leaves release to its caller.
                if (store != null)
                {
                    Marshal.ReleaseComObject(store);
                }
            }

            return userPropertyID;
        }

        /// <summary>
        /// Same lookup against a store the caller already holds; the caller keeps ownership. The
        /// value returned is the raw ID from GetIDsFromNames, and the Run methods add 3 to it to
        /// form the PT_LONG tag used in queries.
        /// </summary>
        private static uint GetUserPropertyID(RDOStore store, string userPropertyName)
        {
            uint userPropertyID = 0;
            if (store == null)
            {
                throw new ArgumentNullException("A MAPI object is not valid. It can't be null (Nothing in VB.NET)");
            }

            if (string.IsNullOrWhiteSpace(userPropertyName))
            {
                throw new ArgumentNullException(nameof(userPropertyName), "The user property name can't be null or empty string.");
            }

            try
            {
                // Get the ID for our user defined custom property from the public strings property set.
                userPropertyID = (uint)store.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", userPropertyName);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }

            return userPropertyID;
        }

        /// <summary>
        /// Same lookup made through a single message instead of its store; 0 again signals that
        /// GetIDsFromNames threw.
        /// </summary>
        private static uint GetUserPropertyID(RDOMail mail, string userPropertyName)
        {
            uint userPropertyID = 0;
            if (mail == null)
            {
                throw new ArgumentNullException("A MAPI object is not valid. It can't be null (Nothing in VB.NET)");
            }

            if (string.IsNullOrWhiteSpace(userPropertyName))
            {
                throw new ArgumentNullException(nameof(userPropertyName), "The user property name can't be null or empty string.");
            }

            try
            {
                // Get the ID for our user defined custom property from the public strings property set.
                userPropertyID = (uint)mail.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", userPropertyName);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }

            return userPropertyID;
        }

        /// <summary>
        /// Runs one SQL query against a folder's contents table and turns each row into an entry ID
        /// paired with the later of its SentOn and ReceivedTime. Without searchCriteria it selects
        /// rows whose sync-count property is null, newest modification first; with searchCriteria
        /// the string replaces the whole query, so it must select EntryID, SentOn and ReceivedTime
        /// or every row fails and is skipped. A bad row is logged and skipped, while a failed query
        /// makes the method return null.
        /// </summary>
        private static List<KeyValuePair<string, DateTime>> GetEntryIDsPerFolderUsingSQL(MAPITable mapiTable, uint userPropertyID, string searchCriteria = null, string outlookMode = null)
        {
            if (mapiTable == null)
            {
                throw new ArgumentNullException("A MAPI object is not valid. It can't be null (Nothing in VB.NET)");
            }

            if (userPropertyID == 0)
            {
                throw new ArgumentNullException(nameof(userPropertyID), "The user property ID can't be equal to zero or less than one.");
            }
            List<KeyValuePair<string, DateTime>> listEntryIDs = null;
            string userPropertyIDString;

            try
            {
                // The tag becomes the column name in the WHERE clause, quoted as hex: a tag of
                // 0x80230003 gives "0x80230003", so the default query keeps only items that have
                // never had the counter written.
                userPropertyIDString = "0x" + userPropertyID.ToString("X"); // The DASL property name for the custom property: https://docs.microsoft.com/en-us/exchange/client-developer/exchange-mapi-programmers-guide/creating-custom-canonical-properties
                string sqlstring = string.Empty;

                if (string.IsNullOrWhiteSpace(searchCriteria))
                {
                    sqlstring = "SELECT EntryID, SentOn, ReceivedTime from FOLDER where \"" + userPropertyIDString + "\" is null order by LastModificationTime desc";
                }
                else
                {
                    sqlstring = searchCriteria;
                }

                // Get the ADO Recordset
                Logger.createLogEntry(_logger, LogEntryType.Trace, $"Before executing SQL query", "");
                // ExecSQL returns an ADO Recordset that is read forward only, through EOF and
                // MoveNext below.
                Recordset rs = mapiTable.ExecSQL(sqlstring);
                Logger.createLogEntry(_logger, LogEntryType.Trace, $"After executing SQL query", "");

                // PageCount times PageSize rounds up to whole pages, so it can exceed the real row
                // count: 23 rows with a page size of 10 give 3 pages and 30. It serves only as the
                // logged count and the list's initial capacity.
                int totalRecords = rs.PageCount * rs.PageSize;

                // Create a new list with the capacity that we think we'll need
                listEntryIDs = new List<KeyValuePair<string, DateTime>>(rs.PageCount * rs.PageSize);
                Logger.createLogEntry(_logger, LogEntryType.Trace, $"Number of items found",totalRecords.ToString());
                // For an empty result EOF is true at once, so the method returns an empty list
                // rather than null.
                while (!rs.EOF)
                {
                    string tempEntryID = string.Empty;
                    DateTime propDateTimeSent = DateTime.MinValue;
                    DateTime propDateTimeReceived = DateTime.MinValue;
                    DateTime propDateTimeMAX = DateTime.MinValue;

                    try
                    {
                        // SentOn property: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/pidtagclientsubmittime-canonical-property - PT_SYSTIME
                        // The DateTime is stored as UTC, on DB and displayed in the same UTC
                        var sent_on_value = rs.Fields["SentOn"].Value;
                        // Each date is read on its own; a null or non-DateTime value leaves that
                        // date at DateTime.MinValue, and a failed cast only logs a warning.
                        if (sent_on_value != null)
                        {
                            try
                            {
                                propDateTimeSent = (DateTime)sent_on_value;
                            }
                            catch (Exception ex)
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Warning, $"The SentOn property is absent", "", ex);
                            }
                        }

                        // ReceivedTime property: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/pidtagmessagedeliverytime-canonical-property - PT_SYSTIME
                        // The DateTime is stored as UTC, on DB and displayed in the same UTC
                        var receive_time_value = rs.Fields["ReceivedTime"].Value;
                        if (receive_time_value != null)
                        {
                            try
                            {
                                propDateTimeReceived = (DateTime)receive_time_value;
                            }
                            catch (Exception ex)
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Warning, $"The ReceivedTime property is absent", "", ex);
                            }
                        }

                        // A row is kept only when at least one date was read and its EntryID is
                        // not null. Example: SentOn 09:00 and ReceivedTime 09:02 pair the entry
                        // with 09:02, while a row with neither date is dropped.
                        if (propDateTimeSent != DateTime.MinValue || propDateTimeReceived != DateTime.MinValue)
                        {
                            // Get the bigger DateTime value between the Sent and Received.
                            propDateTimeMAX = (propDateTimeReceived > propDateTimeSent) ? propDateTimeReceived : propDateTimeSent;

                            var entry_id_value = rs.Fields["EntryID"].Value;
                            if (entry_id_value != null)
                            {
                                tempEntryID = (string)entry_id_value;
                                listEntryIDs.Add(new KeyValuePair<string, DateTime>(tempEntryID, propDateTimeMAX));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.createLogEntry(_logger, LogEntryType.Warning, $"A MAPITable's data query", "", ex);
                    }

                    // Every row, kept or skipped, goes through Helpers.ThrottleOnlineMode with 25
                    // and the caller's mode before the cursor advances.
                    Helpers.ThrottleOnlineMode(25, outlookMode);

                    // MoveNext sits outside the per-row try, so a failing row still advances the
                    // cursor and the loop does not stop on it.
                    rs.MoveNext();
                }
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            return listEntryIDs;
        }

        /// <summary>
        /// Filters the folder's contents table with a MAPI restriction instead of SQL, reads the
        /// matching rows in batches of 100 and returns each row's hex entry ID with the later of
        /// its submit and delivery times. Unlike the SQL path it applies syncCount and
        /// onboardingStartDate, and it keeps rows whose dates fail to parse, pairing them with
        /// DateTime.MinValue. A failure stops the read and returns the rows gathered so far.
        /// </summary>
        private static List<KeyValuePair<string, DateTime>> GetEntryIDsPerFolderUsingRestriction(MAPITable table, uint userPropertyID, int syncCount, DateTime onboardingStartDate, string outlookMode = null)
        {

            if (table == null)
            {
                throw new ArgumentNullException("A MAPI object is not valid. It can't be null (Nothing in VB.NET)");
            }

            if (userPropertyID == 0 || userPropertyID < 1)
            {
                throw new ArgumentNullException(nameof(userPropertyID), "The user property ID can't be equal to zero or less than one.");
            }
            // Created before the try, so this method returns an empty or partial list on failure,
            // never null.
            List<KeyValuePair<string, DateTime>> listEntryIDs = new List<KeyValuePair<string, DateTime>>();

            // Declare the redemption objects (COM objects) here and then release them in the finally block. This way the code is cleaner and it is easy to manage the lifetime of those COM objects.
            TableFilter filter = null;
            RestrictionExist restrictionExist = null;
            RestrictionNot restrictionNot = null;
            MAPIUtils utils = null;
            RestrictionAnd restrictionAnd = null;
            RestrictionOr restrictionOrAnd = null;
            RestrictionNot restrictionNotAnd = null;
            RestrictionOr restrictionOrSent = null;
            RestrictionNot restrictionNotSent = null;
            RestrictionProperty restrictionProperty = null;
            RestrictionContent restrictionAppointment = null;
            RestrictionContent restrictionContact = null;
            RestrictionContent restrictionTask = null;
            RestrictionContent restrictionActivity = null;
            RestrictionContent restrictionStickyNote = null;

            try
            {
                // Clearing first drops any restriction left on this table object before the new
                // tree is built.
                filter = table.Filter;
                filter.Clear();

                // The tree built below is AND( NOT(message class starts with one of five non-mail
                // prefixes), OR(count < syncCount, count absent), OR(submit time >
                // onboardingStartDate, delivery time > onboardingStartDate) ).
                restrictionAnd = filter.SetKind(RestrictionKind.RES_AND) as RestrictionAnd;

                restrictionNotSent = restrictionAnd.Add(RestrictionKind.RES_NOT) as RestrictionNot;
                // The five content conditions below hang under this OR, and the NOT above it
                // excludes any item they match; each uses FL_PREFIX with FL_IGNORECASE, so
                // "IPM.Task" also excludes a class such as "ipm.task.custom".
                restrictionOrSent = restrictionNotSent.SetKind(RestrictionKind.RES_OR) as RestrictionOr;

                // 1703967 = PR_MESSAGE_CLASS_W (0x001A001F)
                restrictionAppointment = restrictionOrSent.Add(RestrictionKind.RES_CONTENT) as RestrictionContent;
                restrictionAppointment.ulPropTag = 1703967;
                restrictionAppointment.ulFuzzyLevel = ContentFuzzyLevel.FL_PREFIX | ContentFuzzyLevel.FL_IGNORECASE;
                restrictionAppointment.lpProp = "IPM.Appointment";

                restrictionContact = restrictionOrSent.Add(RestrictionKind.RES_CONTENT) as RestrictionContent;
                restrictionContact.ulPropTag = 1703967;
                restrictionContact.ulFuzzyLevel = ContentFuzzyLevel.FL_PREFIX | ContentFuzzyLevel.FL_IGNORECASE;
                restrictionContact.lpProp = "IPM.Contact";

                restrictionTask = restrictionOrSent.Add(RestrictionKind.RES_CONTENT) as RestrictionContent;
                restrictionTask.ulPropTag = 1703967;
                restrictionTask.ulFuzzyLevel = ContentFuzzyLevel.FL_PREFIX | ContentFuzzyLevel.FL_IGNORECASE;
                restrictionTask.lpProp = "IPM.Task";

                restrictionActivity = restrictionOrSent.Add(RestrictionKind.RES_CONTENT) as RestrictionContent;
                restrictionActivity.ulPropTag = 1703967;
                restrictionActivity.ulFuzzyLevel = ContentFuzzyLevel.FL_PREFIX | ContentFuzzyLevel.FL_IGNORECASE;
                restrictionActivity.lpProp = "IPM.Activity";

                restrictionStickyNote = restrictionOrSent.Add(RestrictionKind.RES_CONTENT) as RestrictionContent;
                restrictionStickyNote.ulPropTag = 1703967;
                restrictionStickyNote.ulFuzzyLevel = ContentFuzzyLevel.FL_PREFIX | ContentFuzzyLevel.FL_IGNORECASE;
                restrictionStickyNote.lpProp = "IPM.StickyNote";

                // Second AND branch: the item's sync count is below syncCount, or the item has no
                // count at all. With syncCount 1, an item counted 0 or not counted passes, and one
                // counted 1 or more is filtered out.
                restrictionOrAnd = restrictionAnd.Add(RestrictionKind.RES_OR) as RestrictionOr;

                restrictionProperty = restrictionOrAnd.Add(RestrictionKind.RES_PROPERTY) as RestrictionProperty;
                // The tags the Run methods pass in already carry PT_LONG through their added 3, so
                // the comparison is made against an integer value.
                restrictionProperty.ulPropTag = (int)userPropertyID;
                restrictionProperty.relop = PropsRelop.RELOP_LT;
                restrictionProperty.lpProp = syncCount;

                restrictionNotAnd = restrictionOrAnd.Add(RestrictionKind.RES_NOT) as RestrictionNot;
                restrictionExist = restrictionNotAnd.SetKind(RestrictionKind.RES_EXIST) as RestrictionExist;
                restrictionExist.ulPropTag = (int)userPropertyID;

                // Third AND branch: the item was submitted or delivered after onboardingStartDate;
                // an item lacking one of the two times can still pass on the other.
                var restrictionSecondOrOperator = restrictionAnd.Add(RestrictionKind.RES_OR) as RestrictionOr;

                var propertySent = restrictionSecondOrOperator.Add(RestrictionKind.RES_PROPERTY) as RestrictionProperty;
                propertySent.relop = PropsRelop.RELOP_GT;
                propertySent.ulPropTag = 3735616; // PR_CLIENT_SUBMIT_TIME (0x00390040)
                propertySent.lpProp = onboardingStartDate;

                var propertyReceived = restrictionSecondOrOperator.Add(RestrictionKind.RES_PROPERTY) as RestrictionProperty;
                propertyReceived.relop = PropsRelop.RELOP_GT;
                propertyReceived.ulPropTag = 235274304; // PR_MESSAGE_DELIVERY_TIME (0x0E060040)
                propertyReceived.lpProp = onboardingStartDate;

                // Restrict applies the tree to the table, so RowCount and GetRows below see only
                // matching rows.
                filter.Restrict();



                // Column order fixes the row indexes read below: 2 is PR_ENTRYID, 3 the submit
                // time and 4 the delivery time; subject and creation time are fetched at 0 and 1
                // but not read.
                int[] wantedColumns = new[] {
          3604510, // PR_SUBJECT, http://schemas.microsoft.com/mapi/proptag/0x0037001E
					805765184, // PR_CREATION_TIME, http://schemas.microsoft.com/mapi/proptag/0x30070040
					268370178, // PR_ENTRYID, http://schemas.microsoft.com/mapi/proptag/0x0FFF0102
					3735616, // PR_CLIENT_SUBMIT_TIME, http://schemas.microsoft.com/mapi/proptag/0x00390040
					235274304, // PR_MESSAGE_DELIVERY_TIME, http://schemas.microsoft.com/mapi/proptag/0x0E060040
				};
                table.Columns = wantedColumns;

                // The PR_CLIENT_SUBMIT_TIME MAPI property: http://schemas.microsoft.com/office/outlook/2003/mapi/proptag/0x00390040
                table.Sort(3735616, true);

                // With the descending sort above, rows arrive newest submit time first, and the
                // returned list keeps that order.
                object[] row_item = null;
                object[] row_items = null;

                // A separate MAPIUtils instance is created for this call and released in finally;
                // it converts the binary entry IDs to hex strings.
                utils = RedemptionLoader.new_MAPIUtils();
                table.GoToFirst();
                // RowCount is read after Restrict and serves only progress logging.
                int totalRowCount = table.RowCount;
                Logger.createLogEntry(_logger, LogEntryType.Info, $"table.RowCount", totalRowCount.ToString());
                int countRowsProcessed = 0;
                do
                {
                    // GetRows(100) returns up to 100 rows from the current position, and the loop
                    // ends only when it returns null: 250 matches are read as 100, 100 and 50, and
                    // the next call ends the loop.
                    row_items = table.GetRows(100);
                    // Called after every batch with 25 and the caller's mode.
                    Helpers.ThrottleOnlineMode(25, outlookMode);
                    if (row_items != null)
                    {
                        // Each element of the batch is itself an object array holding one row's
                        // five columns.
                        for (int j = 0; j < row_items.Count(); j++)
                        {
                            row_item = (object[])row_items[j];
                            if (row_item != null)
                            {
                                countRowsProcessed++;

                                // PR_ENTRYID: http://schemas.microsoft.com/mapi/proptag/0x0FFF0102 or 0x0FFF or  4095
                                // The Redemption utils only works with MAPIBinary objects (MAPI_BINARY), i.e. for the properties that end with the "01 02" suffix
                                string hexValue = utils.HrArrayToString(row_item[2]);
                                // Progress is logged at every 100th processed row, e.g. at 100,
                                // 200 and 300 of 320 rows.
                                if (countRowsProcessed % 100 == 0)
                                {
                                    Logger.createLogEntry(_logger, LogEntryType.Info, $"Processing row_item {countRowsProcessed} / {totalRowCount}", "");

                                }

                                // SentOn property: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/pidtagclientsubmittime-canonical-property - PT_SYSTIME
                                // The DateTime is stored as UTC, on DB and displayed in the same UTC
                                DateTime sentOnDateTime;
                                // Dates are round-tripped through ToString and DateTime.TryParse
                                // in the current culture; a null or unparsable value becomes
                                // DateTime.MinValue.
                                if (row_item[3] != null)
                                {
                                    if (!DateTime.TryParse(row_item[3].ToString(), out sentOnDateTime))
                                    {
                                        sentOnDateTime = DateTime.MinValue;
                                    }
                                }
                                else
                                {
                                    sentOnDateTime = DateTime.MinValue;
                                }

                                // ReceivedTime property: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/pidtagmessagedeliverytime-canonical-property - PT_SYSTIME
                                // The DateTime is stored as UTC, on DB and displayed in the same UTC
                                DateTime receivedTimeDateTime;
                                if (row_item[4] != null)
                                {
                                    if (!DateTime.TryParse(row_item[4].ToString(), out receivedTimeDateTime))
                                    {
                                        receivedTimeDateTime = DateTime.MinValue;
                                    }
                                }
                                else
                                {
                                    receivedTimeDateTime = DateTime.MinValue;
                                }


                                // Get the bigger DateTime value between the Sent and Received.
                                DateTime maxDateTime = (receivedTimeDateTime > sentOnDateTime) ? receivedTimeDateTime : sentOnDateTime;

                                // Only an empty entry ID drops a row; when both dates are MinValue
                                // the row is still kept with MinValue as its time.
                                if (!string.IsNullOrWhiteSpace(hexValue))
                                {
                                    listEntryIDs.Add(new KeyValuePair<string, DateTime>(hexValue, maxDateTime));
                                }
                            }
                        }
                    }
                } while (row_items != null);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                // Runs whether building or reading succeeded; each non-null wrapper in the
                // variables declared before the try is released once.
                if (filter != null)
                {
                    Marshal.ReleaseComObject(filter);
                }

                if (restrictionExist != null)
                {
                    Marshal.ReleaseComObject(restrictionExist);
                }

                if (restrictionNot != null)
                {
                    Marshal.ReleaseComObject(restrictionNot);
                }

                if (utils != null)
                {
                    Marshal.ReleaseComObject(utils);
                }

                if (restrictionAnd != null)
                {
                    Marshal.ReleaseComObject(restrictionAnd);
                }

                if (restrictionOrAnd != null)
                {
                    Marshal.ReleaseComObject(restrictionOrAnd);
                }

                if (restrictionNotAnd != null)
                {
                    Marshal.ReleaseComObject(restrictionNotAnd);
                }

                if (restrictionOrSent != null)
                {
                    Marshal.ReleaseComObject(restrictionOrSent);
                }

                if (restrictionNotSent != null)
                {
                    Marshal.ReleaseComObject(restrictionNotSent);
                }

                if (restrictionProperty != null)
                {
                    Marshal.ReleaseComObject(restrictionProperty);
                }

                if (restrictionAppointment != null)
                {
                    Marshal.ReleaseComObject(restrictionAppointment);
                }

                if (restrictionContact != null)
                {
                    Marshal.ReleaseComObject(restrictionContact);
                }

                if (restrictionTask != null)
                {
                    Marshal.ReleaseComObject(restrictionTask);
                }

                if (restrictionActivity != null)
                {
                    Marshal.ReleaseComObject(restrictionActivity);
                }
                if (restrictionStickyNote != null)
                {
                    Marshal.ReleaseComObject(restrictionStickyNote);
                }
            }

            return listEntryIDs;
        }


        /// <summary>
        /// Stores an integer on the message as the ZenbetraSyncCount user property and saves the
        /// message; this is the counter that the SQL query tests for null and the restriction
        /// compares with syncCount. Any non-int value, a boxed long included, does nothing, and a
        /// null value throws inside the try and is only logged.
        /// </summary>
        public static void AddUserProperty(RDOMail mail, object value)
        {
            RDOUserProperties userProperties = null;
            RDOUserProperty userProperty = null;

            try
            {
                if (value.GetType() == typeof(int))
                {
                    userProperties = mail.UserProperties;

                    // https://msdn.microsoft.com/en-us/library/office/dn946074.aspx
                    userProperty = userProperties.Find("ZenbetraSyncCount");
                    if (userProperty == null)
                    {
                        userProperty = userProperties.Add("ZenbetraSyncCount", rdoUserPropertyType.olInteger, true, 3);
                        userProperty.Value = value;
                        userProperty.Printable = false;
                    }
                    else
                    {
                        // A property of another type is removed and recreated as olInteger before
                        // the value is set, so the counter is written to an integer property that
                        // the PT_LONG tag can match.
                        if (userProperty.Type != rdoUserPropertyType.olInteger)
                        {
                            userProperties.Remove("ZenbetraSyncCount");
                            userProperty = userProperties.Add("ZenbetraSyncCount", rdoUserPropertyType.olInteger, true, 3);
                        }
                        userProperty.Value = value;
                        userProperty.Printable = false;
                    }

                    // Commit the changes to the properties of the object.
                    mail.Save();
                    // Released and nulled here so the finally block does not release the same
                    // wrapper a second time.
                    Marshal.ReleaseComObject(userProperty);
                    userProperty = null;
                }
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally { 
                if (userProperty != null)
                {
                    Marshal.ReleaseComObject(userProperty);
                }

                if (userProperties != null)
                {
                    Marshal.ReleaseComObject(userProperties);
                }
            }
        }

        #endregion [ Class Methods ]

        #region [ Class Public Methods ]

        /// <summary>
        /// Releases every cached session once per process; the flag is set after ReleaseCOMObjects,
        /// which catches its own errors, so it is set even when some release failed.
        /// </summary>
        public static void ReleaseManager()
        {
            if (disposed)
            {
                return;
            }

            ReleaseCOMObjects();
            disposed = true;
        }

        #endregion [ Class Public Methods ]

        #region [ Class Static Properties ]

        /// <summary>
        /// Created on first read under _sync; the field is assigned only once, so every later read
        /// returns the same instance.
        /// </summary>
        public static AppContext Context
        {
            get
            {
                lock (_sync)
                {
                    if (_context == null)
                    {
                        _context = new AppContext();
                    }
                }
                return _context;
            }
        }



        #endregion [ Class Static Properties ]

        #region [ Class Public Methods ]

        /// <summary>
        /// Initializes the Redemption engine.
        /// </summary>
        /// <param name="mainThreadMapiObject">It is the same as the Session.MAPIOBJECT in VBA.</param>
        /// <param name="logger"></param>
        /// <param name="mainThreadId"></param>
        public static void Initialize(object mainThreadMapiObject, NLog.ILogger logger, int mainThreadId)
        {
            // Only the first call has any effect: later calls skip even the null check and keep
            // the first logger, thread ID and MAPI object.
            if (!_isInitialized)
            {
                if (mainThreadMapiObject == null)
                {
                    throw new ArgumentNullException("A MAPI object is not valid. It can't be null (Nothing in VB.NET)");
                }
                _mainThreadId = mainThreadId;
                _sessions = new Dictionary<int, object>();
                _mainThreadMapiObject = mainThreadMapiObject;
                _logger = logger;

                // The flag is set before RdoSession is read below, because the getter returns null
                // while it is false.
                _isInitialized = true;

                _utils = RedemptionLoader.new_MAPIUtils();
                _utils.MAPIOBJECT = _mainThreadMapiObject;

                // Reading RdoSession here creates and caches the session for the calling thread;
                // when that thread has the ID just given, the profile name is recorded, which
                // later lets other threads fall back to Logon.
                if (RdoSession != null)
                {
                    Logger.createLogEntry(_logger, LogEntryType.Info, "MAPIManager was initialized successfully.");
                }
            }
        }


        /// <summary>
        /// This method is useful to release the Redemption session that the current thread holds. Especially when crossing the bridging from C# to COM (VBA code).
        /// </summary>
        public static void ReleaseSession()
        {
            // Returns at once after ReleaseManager has run. The lock statement has no braces and
            // covers the whole if, so lookup, release and removal all happen under _sync.
            if (disposed)
            {
                return;
            }
            try
            {
                // This is only needed for the non-main threads/sessions, you can't release a session on the main thread here
                lock (_sync)
                if (_sessions.Count > 0 )
                {
                    var currentThreadId = Thread.CurrentThread.ManagedThreadId;
                    object mapiObject = null;
                    // Get the session associated with the current thread
                    if (_sessions.TryGetValue(currentThreadId, out mapiObject))
                    {
                        try
                        {
                            // Release the RDO session associated with that thread
                            var session = mapiObject as RDOSession;
                            // Same rule as in ReleaseCOMObjects: Logoff runs only after some
                            // thread needed Logon, and not when this is the last cached session.
                            if (session != null && _isLogonRequired && _sessions.Count != 1)
                            {
                                session.Logoff();
                            }
                            Marshal.ReleaseComObject(mapiObject);
                        }
                        catch (Exception ex)
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Error, $"Unable to release an RDO session object.", "", ex);
                        }

                        // Remove the session from the list of sessions
                        _sessions.Remove(currentThreadId);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
        }


        /// <summary>
        /// Returns the calling thread's RDOSession, creating it on first use and caching it by
        /// ManagedThreadId under _sync; before Initialize it returns null. Every thread, the main
        /// one included, gets its own RDOSession object, each first attached to the main thread's
        /// MAPI object.
        /// </summary>
        public static RDOSession RdoSession
        {
            get
            {
                lock (_sync)
                {
                    if (_isInitialized)
                    {
                        // Check to see if there's a session for the current thread
                        var currentThreadId = Thread.CurrentThread.ManagedThreadId;

                        RDOSession newRdoSession = null;
                        // A thread seen for the first time gets a new session; the loader paths
                        // are set just before creating it, so Redemption loads its 64-bit or
                        // 32-bit library from the application's base directory.
                        if (!_sessions.ContainsKey(currentThreadId))
                        {
                            // The (static) application, dialogs and main thread all use the same session object
                            // Any new thread requires a new session object
                            RedemptionLoader.DllLocation64Bit = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "redemption64.dll");
                            RedemptionLoader.DllLocation32Bit = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "redemption.dll");

                            newRdoSession = RedemptionLoader.new_RDOSession();

                            try
                            {
                                newRdoSession.MAPIOBJECT = _mainThreadMapiObject;  // on main thread

                                // Only the thread registered as main records the profile name; on
                                // other threads the attach either succeeds or drops into the Logon
                                // path below.
                                if (currentThreadId == _mainThreadId)
                                {
                                    _profileName = newRdoSession.ProfileName;
                                }
                            }
                            catch (Exception)
                            {
                                // Fallback when attaching the main MAPI object throws: a non-main
                                // thread logs on to the recorded profile by name and marks logon
                                // as required. On the main thread, or before any profile name was
                                // recorded, the exception is rethrown and nothing is cached, so
                                // the next read tries again.
                                if (!string.IsNullOrWhiteSpace(_profileName) && currentThreadId != _mainThreadId)
                                {
                                    newRdoSession.Logon(_profileName, Type.Missing, Type.Missing, Type.Missing, Type.Missing, true);
                                    Logger.createLogEntry(_logger, LogEntryType.Info, "Logon was called on a secondary thread successfully. Profile name: " + _profileName);
                                    _isLogonRequired = true;
                                }
                                else
                                {
                                    throw;
                                }
                            }

                            // Create a session for the current (non-main) thread, and save it to our dictionary
                            _sessions.Add(currentThreadId, newRdoSession);
                        }
                        else
                        {
                            // Return the session that we already have in our collection
                            // We did a cast, because the currentThread.Value, returns an object, not the RDOSession that we intended to pass around.
                            // Otherwise Add(currentThreadId, mainThreadMapiObject); would be enough to just add the collection
                            newRdoSession = (RDOSession)_sessions[currentThreadId];
                        }
                        return newRdoSession;
                    }

                    return null;
                }
            }
        }

        /// <summary>
        /// Returns the first mail account in the profile's account order (RDO collections start at
        /// 1, so Item(1) is the first), or null when any step throws. The order list and accounts
        /// collection are released here; the returned account is not, so the caller owns it.
        /// </summary>
        public static RDOAccount MainAccount
        {
            get
            {
                RDOAccounts rdoAccounts = null;
                RDOAccount myAccount = null;
                RDOAccountOrderList orderList = null;

                try
                {
                    rdoAccounts = RdoSession.Accounts;
                    orderList = rdoAccounts.GetOrder(rdoAccountCategory.acMail);
                    myAccount = orderList.Item(1);
                    
                }
                catch (Exception ex)
                {
                    Logger.createLogEntry(_logger, LogEntryType.Error, "Trying to get the main account.", "", ex);
                }
                finally
                {
                    if (orderList != null)
                    {
                        Marshal.ReleaseComObject(orderList);
                        orderList = null;
                    }
                    // Release the RDO account collection
                    if (rdoAccounts != null)
                    {
                        Marshal.ReleaseComObject(rdoAccounts);
                        rdoAccounts = null;
                    }
                }

                return myAccount;
            }
        }


        /// <summary>
        /// It releases an RDO session. This can be useful when working with a non-main thread or a thread that does not have a pump.
        /// </summary>
        /// <param name="threadId"></param>
        public static void ReleaseSession(int threadId)
        {
            // Releases the session cached for a given thread ID, without Logoff and without
            // checking the disposed flag. An ID with no entry makes the indexer throw
            // KeyNotFoundException, which is caught and logged; an entry that is not an RDOSession
            // is left in place.
            if (_sessions == null || !_isInitialized)
            {
                return;
            }

            try
            { 
                lock (_sync)
                {
                    RDOSession mapiObject = _sessions[threadId] as RDOSession;
                    if ( mapiObject != null)
                    {
                        var retVal = _sessions.Remove(threadId);
                        if (retVal)
                        {
                            Marshal.ReleaseComObject(mapiObject);
                            mapiObject = null;
                        }
                    }
                    
                }
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
        }

        /// <summary>
        /// Returns the shared instance created by Initialize, or null before it runs.
        /// </summary>
        public static MAPIUtils MAPIUtils { 
            get {
                return _utils;
            } 
        }


        /// <summary>
        /// Runs a caller-supplied WHERE condition against each folder named in folderIds and
        /// returns each matching EntryID with column 0x0FFB0102 (the standard PR_STORE_ENTRYID tag)
        /// as MailIDs. condition is pasted into the SQL text as given, so it must be valid for
        /// ExecSQL. A failing folder is logged and skipped; the list stays null when no folder's
        /// query ran, and an error outside the per-folder loop returns what was gathered without
        /// logging.
        /// </summary>
        public static List<MailIDs> Run(string condition, string folderIds)
        {
          if (string.IsNullOrWhiteSpace(condition))
          {
            throw new ArgumentNullException(nameof(condition), "The condition can't be empty.");
          }

          if (string.IsNullOrWhiteSpace(folderIds))
          {
            throw new ArgumentNullException("folderId", "The folder IDs can't be empty.");
          }
          RDOFolder folder = null;
          RDOItems items = null;
          MAPITable mapiTable = null;
          List<MailIDs> listEntryIDs = null;
          try
          {
              var folderPaths = Helpers.GetFolderPaths(folderIds);
              foreach (string path in folderPaths)
              {

                  try
                  {
                      // Strips single quotes from both ends, so a path given as '\\Mailbox\\Inbox'
                      // is looked up as \\Mailbox\\Inbox.
                      var folderPath = path.Trim('\'');
                      folder = RdoSession.GetFolderFromPath(folderPath);
                      items = folder.Items;
                      mapiTable = items.MAPITable;

                      string sqlstring = "SELECT EntryID, \"http://schemas.microsoft.com/mapi/proptag/0x0FFB0102\"  from FOLDER where " + condition + " order by LastModificationTime desc";
                      Recordset rs = mapiTable.ExecSQL(sqlstring);
                          _ = rs.PageCount;
                          _ = rs.PageSize;
                          // Created for the first folder that reaches this point, sized from that
                          // folder's page estimate; later folders append to the same list.
                          if (listEntryIDs == null)
                          {
                              listEntryIDs = new List<MailIDs>(rs.PageCount * rs.PageSize);
                          }
                          while (!rs.EOF)
                          {
                              string tempEntryID = string.Empty;
                              var entry_id_value = rs.Fields["EntryID"].Value;
                        
                              // The store-ID column is read for every row; a null EntryID drops
                              // only that row, not the rest of the folder.
                              string firewallResponse = (string)rs.Fields["http://schemas.microsoft.com/mapi/proptag/0x0FFB0102"].Value;
                              if (entry_id_value != null)
                              {
                                  tempEntryID = (string)entry_id_value;
                                  listEntryIDs.Add(new MailIDs(tempEntryID,firewallResponse));
                              }
                              rs.MoveNext();
                          }
                      
                  }
                  catch (Exception ex) {
                      Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
                  }
                  finally
                  {
                      // Released and nulled after every folder, so on a normal run the outer
                      // finally finds all three null.
                      if (mapiTable != null)
                      {
                          Marshal.ReleaseComObject(mapiTable);
                          mapiTable = null;
                      }
                      if (items != null)
                      {
                          Marshal.ReleaseComObject(items);
                          items = null;
                      }
                      if (folder != null)
                      {
                          Marshal.ReleaseComObject(folder);
                          folder = null;
                      }
                  }
              }
              
          }
          catch (Exception) {

          }
          finally
          {
              if (folder != null)
              {
                  Marshal.ReleaseComObject(folder);
              }

              if (items != null)
              {
                  Marshal.ReleaseComObject(items);
              }

              if (mapiTable != null)
              {
                  Marshal.ReleaseComObject(mapiTable);
              }

            }




            return listEntryIDs;
        }

        /// <summary>
        /// Scans a whole store: it resolves the store, builds the sync-count tag, walks the folder
        /// tree from the IPM root and returns GetEmailEntryIDs' result for every collected folder.
        /// It returns null when resolving the store or the walk throws; the store and root folder
        /// are released here.
        /// </summary>
        public static List<KeyValuePair<string, DateTime>> Run(string storeID, List<string> ignore_folders, List<string> blacklists_folders, DateTime onboardingStartDate, string searchKind = "sql", string searchCriteria = null, bool recursively = true, int syncCount = 1, string outlookMode = null)
        {
            List<KeyValuePair<string, DateTime>> listEntryIDs = null;
            List<string> folderIDs = new List<string>();
            uint userPropertyID = 0;

            if (string.IsNullOrWhiteSpace(storeID))
            {
                throw new ArgumentNullException(nameof(storeID), "A parameter can't be null (Nothing in VB.NET)");
            }

            RDOStore store = null;
            RDOFolder rdoFolder = null;
            // Inside the try, GetUserPropertyID returns the named-property ID and adding 3 puts
            // PT_LONG in its low word, e.g. 0x80230000 becomes 0x80230003, the tag under which
            // AddUserProperty's integer counter is read.
            try
            {
                // Get the RDOStore
                store = (RDOStore)RdoSession.GetStoreFromID(storeID);

                // Get the user property tag for syncCount (PT_LONG = 3)
                userPropertyID = GetUserPropertyID(store, "ZenbetraSyncCount") + 3;

                // Get the root folder
                rdoFolder = store.IPMRootFolder;

                // The walk lists child folders before their parents and ends with the IPM root
                // itself; GetEmailEntryIDs then applies the ignore and blacklist lists again to
                // each folder's own name.
                folderIDs = GetFolderEntryIDIterative(rdoFolder, userPropertyID, ignore_folders, blacklists_folders, recursively, outlookMode);
                
                // The metric detail is a JSON string, e.g. {"number_folders_scanned": 12} for
                // twelve folders.
                Logger.createLogEntry(_logger, LogEntryType.Metric, "Folders scanned using MAPI", $"{{\"number_folders_scanned\": {folderIDs.Count}}}");
                // Get the entry_id of the email messages based on pagination to avoid possible stall
                listEntryIDs = GetEmailEntryIDs(folderIDs, userPropertyID, ignore_folders, blacklists_folders, onboardingStartDate, recursively, searchKind, searchCriteria, syncCount, outlookMode);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally {
                // This method obtained both objects, so it releases them; child folders inside the
                // walk are released by GetFolderEntryIDIterative itself.
                if(store != null)
                {
                    Marshal.ReleaseComObject(store);
                }
                if (rdoFolder != null)
                {
                    Marshal.ReleaseComObject(rdoFolder);
                }
            }

            return listEntryIDs;
        }

        /// <summary>
        /// Same flow as the store scan, but the folder list holds only the store's default Inbox,
        /// so no walk runs and folders below the Inbox are not scanned.
        /// </summary>
        public static List<KeyValuePair<string, DateTime>> RunInboxSync(string storeID, List<string> ignore_folders, List<string> blacklists_folders, DateTime onboardingStartDate, string searchKind = "sql", string searchCriteria = null, bool recursively = true, int syncCount = 1, string outlookMode = null)
        {
            List<KeyValuePair<string, DateTime>> listEntryIDs = null;
            List<string> folderIDs = new List<string>();
            uint userPropertyID = 0;

            if (string.IsNullOrWhiteSpace(storeID))
            {
                throw new ArgumentNullException(nameof(storeID), "A parameter can't be null (Nothing in VB.NET)");
            }

            RDOStore store = null;
            RDOFolder rdoFolder = null;
            try
            {
                // Get the RDOStore
                store = (RDOStore)RdoSession.GetStoreFromID(storeID);

                // Get the user property tag for syncCount (PT_LONG = 3)
                userPropertyID = GetUserPropertyID(store, "ZenbetraSyncCount") + 3;

                // Get the inbox folder
                rdoFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
                folderIDs.Add(rdoFolder.EntryID);
                Logger.createLogEntry(_logger, LogEntryType.Metric, "Folders scanned using MAPI", $"{{\"number_folders_scanned\": {folderIDs.Count}}}");

                // Get the entry_id of the email messages based on pagination to avoid possible stall
                listEntryIDs = GetEmailEntryIDs(folderIDs, userPropertyID, ignore_folders, blacklists_folders, onboardingStartDate, recursively, searchKind, searchCriteria, syncCount, null);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                if (store != null)
                {
                    Marshal.ReleaseComObject(store);
                }
            }

            return listEntryIDs;
        }

        /// <summary>
        /// Same single-folder flow as RunInboxSync, using the store's default Sent Items folder.
        /// </summary>
        public static List<KeyValuePair<string, DateTime>> RunSentItemsSync(string storeID, List<string> ignore_folders, List<string> blacklists_folders, DateTime onboardingStartDate, string searchKind = "sql", string searchCriteria = null, bool recursively = true, int syncCount = 1, string outlookMode = null)
        {
            List<KeyValuePair<string, DateTime>> listEntryIDs = null;
            List<string> folderIDs = new List<string>();
            uint userPropertyID = 0;

            if (string.IsNullOrWhiteSpace(storeID))
            {
                throw new ArgumentNullException(nameof(storeID), "A parameter can't be null (Nothing in VB.NET)");
            }

            RDOStore store = null;
            RDOFolder rdoFolder = null;
            try
            {
                // Get the RDOStore
                store = (RDOStore)RdoSession.GetStoreFromID(storeID);

                // Get the user property tag for syncCount (PT_LONG = 3)
                userPropertyID = GetUserPropertyID(store, "ZenbetraSyncCount") + 3;

                // Get the sent items folder
                rdoFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail);
                folderIDs.Add(rdoFolder.EntryID);

                Logger.createLogEntry(_logger, LogEntryType.Metric, "Folders scanned using MAPI", $"{{\"number_folders_scanned\": {folderIDs.Count}}}");

                // Get the entry_id of the email messages based on pagination to avoid possible stall
                listEntryIDs = GetEmailEntryIDs(folderIDs, userPropertyID, ignore_folders, blacklists_folders, onboardingStartDate, recursively, searchKind, searchCriteria, syncCount, outlookMode);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                if (store != null)
                {
                    Marshal.ReleaseComObject(store);
                }
            }

            return listEntryIDs;
        }

        /// <summary>
        /// Takes the caller's folder entry IDs as they are, with no walk, and resolves the store
        /// only to build the sync-count tag. A null set makes ToList throw inside the try, so the
        /// method logs and returns null.
        /// </summary>
        public static List<KeyValuePair<string, DateTime>> RunRedirectFoldersSync(string storeID, List<string> ignore_folders, List<string> blacklists_folders, HashSet<string> redirectFolders, DateTime onboardingStartDate, string searchKind = "sql", string searchCriteria = null, bool recursively = true, int syncCount = 1, string outlookMode = null)
        {
            List<KeyValuePair<string, DateTime>> listEntryIDs = null;
            List<string> folderIDs = new List<string>();
            uint userPropertyID = 0;

            if (string.IsNullOrWhiteSpace(storeID))
            {
                throw new ArgumentNullException(nameof(storeID), "A parameter can't be null (Nothing in VB.NET)");
            }


            try
            {
                // The list follows the HashSet's enumeration order, which sets the order of
                // folders in the result.
                folderIDs = redirectFolders.ToList();

                // Get the user property tag for syncCount (PT_LONG = 3)
                userPropertyID = GetUserPropertyID(RdoSession.GetStoreFromID(storeID), "ZenbetraSyncCount") + 3;

                Logger.createLogEntry(_logger, LogEntryType.Metric, "Folders scanned using MAPI", $"{{\"number_folders_scanned\": {folderIDs.Count}}}");

                // Get the entry_id of the email messages based on pagination to avoid possible stall
                listEntryIDs = GetEmailEntryIDs(folderIDs, userPropertyID, ignore_folders, blacklists_folders, onboardingStartDate, recursively, searchKind, searchCriteria, syncCount, outlookMode);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }


            return listEntryIDs;
        }

        /// <summary>
        /// Opens each folder by entry ID with the calling thread's session and skips it when
        /// hidden, when its default message class is not mail, or when its lowercased name contains
        /// an ignore or blacklist entry; otherwise it queries the contents through the SQL or
        /// restriction path named by searchKind. Results are appended in folder order, and a
        /// failing folder is logged while the loop moves on.
        /// </summary>
        public static List<KeyValuePair<string, DateTime>> GetEmailEntryIDs(List<string> folder_entry_ids, uint userPropertyID, List<string> ignore_folders, List<string> blacklists_folders, DateTime onboardingStartDate, bool recursively = true, string searchKind = "sql", string searchCriteria = null, int syncCount= 1, string outlookMode = null)
        {
            List<KeyValuePair<string, DateTime>> entryIDList = new List<KeyValuePair<string, DateTime>>();
            // 0x10F4000B is the boolean PR_ATTR_HIDDEN tag, read through Fields by its proptag
            // URL.
            string psPSETID_CommonProp_IsHiddenUniqueURI = "http://schemas.microsoft.com/mapi/proptag/0x10F4000B";
            bool isHidden = false;
            RDOItems items = null;
            RDOFolders rdoFolders = null;
            RDOFolder rdoFolder = null;
            MAPITable mapiTable = null;
            try
            {
                List<KeyValuePair<string,DateTime>> entryIDListInner = null;
                Logger.createLogEntry(_logger, LogEntryType.Trace, $"Subfolders:  " + folder_entry_ids.Count);
                for (var i = 0; i <= folder_entry_ids.Count - 1; i++)
                {
                    try
                    {
                        // RdoSession supplies the calling thread's own session, so this can run on
                        // a worker thread once Initialize has run.
                        rdoFolder = RdoSession.GetFolderFromID(folder_entry_ids[i]);
                        string tempFolderName = rdoFolder.Name.ToLower();
                        try
                        {
                            isHidden = rdoFolder.Fields[psPSETID_CommonProp_IsHiddenUniqueURI];
                        }
                        catch
                        {
                            // Skip if the property does not exists
                            isHidden = false;
                        }
                        // Each continue inside this try still runs the finally below, so a skipped
                        // folder's wrapper is released too.
                        if (isHidden)
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Trace, $"Skipping hidden", tempFolderName);
                            continue;
                        }

                        string defaultMessageClass = rdoFolder.DefaultMessageClass;
                        // An empty class passes, as does any class starting with IPM.Note or
                        // IPM.Imap in any case: "IPM.Note.Custom" is scanned, while
                        // "IPM.Appointment" or "IPM.Contact" is skipped.
                        if (!string.IsNullOrWhiteSpace(defaultMessageClass) && !defaultMessageClass.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) && !defaultMessageClass.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase))
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Trace, $"Skipping unsupported DefaultMessageClass", tempFolderName);
                            continue;
                        }
                        // As in the folder walk, a null or empty ignore list skips no folder.
                        if ((ignore_folders != null) && ignore_folders.Any(w => tempFolderName.Contains(w.ToLower())))
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Trace, $"Skipping ignore_folder", tempFolderName);
                            continue;
                        }

                        // Matching is a case-insensitive substring test on the folder name: an
                        // entry "Junk" skips folders named "junk email" and "old junk", and an
                        // empty-string entry matches every name.
                        if ((blacklists_folders != null) && (blacklists_folders.Count > 0) && blacklists_folders.Any(w => tempFolderName.Contains(w.ToLower())))
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Trace, $"Skipping blacklist_folder", tempFolderName);
                            continue;
                        }
                        Logger.createLogEntry(_logger, LogEntryType.Trace, $"Getting items from folder " + rdoFolder.Name);
                        items = rdoFolder.Items;
                        mapiTable = items.MAPITable;


                        // searchKind is compared case-sensitively, so only "sql" and "restriction"
                        // select a query path.
                        if (searchKind == "sql")
                        {
                            entryIDListInner = GetEntryIDsPerFolderUsingSQL(mapiTable, userPropertyID, searchCriteria, outlookMode);
                        }

                        else if (searchKind == "restriction")
                        {
                            entryIDListInner = GetEntryIDsPerFolderUsingRestriction(mapiTable, userPropertyID, syncCount, onboardingStartDate, outlookMode);
                        }
                        else
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Error, "No valid MapiSearchMethod");
                        }
                        // When the SQL path returned null, Any() throws here and the folder is
                        // logged by the catch below instead of contributing entries.
                        if (entryIDListInner.Any())
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Trace, $"Found items in " + rdoFolder.Name, entryIDListInner.Count.ToString());
                        }
                        else
                        { Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Found items in " + rdoFolder.Name, entryIDListInner.Count.ToString()); }
                        if (entryIDListInner != null && entryIDListInner.Count > 0)
                        {
                            entryIDList.AddRange(entryIDListInner);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
                    }
                    finally
                    {
                        // Folder, table and items are released and nulled after every folder,
                        // whether it was scanned, skipped or failed.
                        if (rdoFolder != null)
                        {
                            Marshal.ReleaseComObject(rdoFolder);
                            rdoFolder = null;
                        }
                        if (mapiTable != null)
                        {
                            Marshal.ReleaseComObject(mapiTable);
                            mapiTable = null;
                        }
                        if (items != null)
                        {
                            Marshal.ReleaseComObject(items);
                            items = null;
                        }
                    }


                }
                if (rdoFolders != null)
                {
                    Marshal.ReleaseComObject(rdoFolders);
                    rdoFolders = null;
                }

            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                if (rdoFolders != null)
                {
                    Marshal.ReleaseComObject(rdoFolders);
                }
            }

            return entryIDList;
        }

        /// <summary>
        /// Walks the tree recursively, depth first: each child that passes the hidden,
        /// message-class, ignore and blacklist checks is recursed into, and the given folder's own
        /// entry ID is added last. A child that fails a check is skipped with its whole subtree,
        /// but the starting folder itself is never checked. Example: root holding Inbox, which
        /// holds Sub, gives [Sub, Inbox, root]; with recursively false it gives [root].
        /// </summary>
        public static List<string> GetFolderEntryIDIterative(RDOFolder rdoFolder, uint userPropertyID, List<string> ignore_folders, List<string> blacklists_folders, bool recursively = true, string outlookMode = null)
        {
            List<string> folderIDs = new List<string>();
            string psPSETID_CommonProp_IsHiddenUniqueURI = "http://schemas.microsoft.com/mapi/proptag/0x10F4000B";
            bool isHidden = false;
            RDOItems items = null;
            RDOFolders rdoFolders = null;
            RDOFolder childRdoFolder = null;
            MAPITable mapiTable = null;

            try
            {
                if (recursively)
                {
                    Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Folder name: {rdoFolder.Name}");
                    // The Folders collection is released right after the loop; the finally repeats
                    // the release only when that line was not reached.
                    rdoFolders = rdoFolder.Folders;
                    Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Subfolders:  " + rdoFolders.Count);
                    // Called once per folder visited, with 100 and the caller's mode, before its
                    // children are enumerated.
                    Helpers.ThrottleOnlineMode(100, outlookMode);
                    // RDO folder collections are indexed from 1, so the loop runs from 1 through
                    // Count.
                    for (var i = 1; i <= rdoFolders.Count; i++)
                    {
                        try
                        {
                            childRdoFolder = rdoFolders[i];
                            string tempFolderName = childRdoFolder.Name.ToLower();
                            try
                            {
                                isHidden = childRdoFolder.Fields[psPSETID_CommonProp_IsHiddenUniqueURI];
                            }
                            catch
                            {
                                // Skip if the property does not exists
                                isHidden = false;
                            }
                            if (isHidden)
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Skipping hidden", tempFolderName);
                                continue;
                            }
                            string defaultMessageClass = childRdoFolder.DefaultMessageClass;
                            if (!string.IsNullOrWhiteSpace(defaultMessageClass) && !defaultMessageClass.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) && !defaultMessageClass.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase))
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Skipping unsupported DefaultMessageClass", tempFolderName);
                                continue;
                            }
                            if ((ignore_folders != null) && (ignore_folders.Count > 0) && ignore_folders.Any(w => tempFolderName.Contains(w.ToLower())))
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Skipping ignore_folder", tempFolderName);
                                continue;
                            }

                            if ((blacklists_folders != null) && (blacklists_folders.Count > 0) && blacklists_folders.Any(w => tempFolderName.Contains(w.ToLower())))
                            {
                                Logger.createLogEntry(_logger, LogEntryType.Verbose, $"Skipping blacklist_folder", tempFolderName);
                                continue;
                            }
                            Logger.createLogEntry(_logger, LogEntryType.Info, $"Entering subfolder: " + childRdoFolder.Name);
                            // The child is released in finally only after this recursive call
                            // returns, so its subtree is read while the child wrapper is still
                            // held.
                            List<string> folders = GetFolderEntryIDIterative(childRdoFolder, userPropertyID, ignore_folders, blacklists_folders, recursively, outlookMode);
                            if (folders != null && folders.Count > 0)
                            {
                                folderIDs.AddRange(folders);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
                        }
                        finally
                        {
                            if (childRdoFolder != null)
                            {
                                Marshal.ReleaseComObject(childRdoFolder);
                                childRdoFolder = null;
                            }
                        }


                    }
                    if (rdoFolders != null)
                    {
                        Marshal.ReleaseComObject(rdoFolders);
                        rdoFolders = null;
                    }
                }

                // Added after the children, so parents follow their descendants; if reading the
                // child collection throws, the catch logs it and this folder's own ID is not
                // added.
                folderIDs.Add(rdoFolder.EntryID);
            }
            catch (Exception ex)
            {
                Logger.createLogEntry(_logger, LogEntryType.Error, $"general error", "", ex);
            }
            finally
            {
                // As you can see we are not releasing the rdoFolder object here
                if (items != null)
                {
                    Marshal.ReleaseComObject(items);
                }
                if (rdoFolders != null)
                {
                    Marshal.ReleaseComObject(rdoFolders);
                }
                if (childRdoFolder != null)
                {
                    Marshal.ReleaseComObject(childRdoFolder);
                }
                if (mapiTable != null)
                {
                    Marshal.ReleaseComObject(mapiTable);
                }
            }

            return folderIDs;
        }


        #endregion [ Class Public Methods ]

    }
}
