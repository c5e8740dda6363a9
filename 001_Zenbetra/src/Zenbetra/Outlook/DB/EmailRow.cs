/*
 * sqlite-net mapping of one email table row; the Table and Column attributes take their names from
 * DBConnection's constants, so Insert and Query match columns by those names.
 */
using NLog;
using SQLite;

namespace Zenbetra.Outlook.DB
{
    [Table(DBConnection.SQL_EMAIL_TABLE)]
    public class EmailRow
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// No PrimaryKey attribute is set here; search_key's uniqueness comes from the table
        /// definition in DBConnection.
        /// </summary>
        [Column(DBConnection.SQL_EMAIL_SEARCH_KEY_COLUMN)]
        public string SearchKey { get; set; }

        [Column(DBConnection.SQL_EMAIL_ENTRY_ID_COLUMN)]
        public string EntryId { get; set; }

        [Column(DBConnection.SQL_EMAIL_MESSAGE_ID_COLUMN)]
        public string MessageId { get; set; }

        [Column(DBConnection.SQL_EMAIL_TS_EMAIL_ID_COLUMN)]
        public string TsEmailId { get; set; }

        [Column(DBConnection.SQL_EMAIL_TS_STATUS_TYPE_COLUMN)]
        public int TsStatusType { get; set; }

        [Column(DBConnection.SQL_EMAIL_TS_STATUS_COLUMN)]
        public string TsStatus { get; set; }

        [Column(DBConnection.SQL_EMAIL_EMAIL_HASH_COLUMN)]
        public string EmailHash { get; set; }

        [Column(DBConnection.SQL_EMAIL_EMAIL_HASH_VERSION_COLUMN)]
        public string EmailHashVersion { get; set; }

        public EmailRow()
        {

        }
    }
}
