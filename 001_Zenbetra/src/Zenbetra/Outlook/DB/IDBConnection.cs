/*
 * Contract for the local email cache: inserting rows, looking them up by search key or hash,
 * updating status by one of three keys, trimming old rows, reading stats, reporting the path and
 * closing.
 */
namespace Zenbetra.Outlook.DB
{
    public interface IDBConnection
    {
        int InsertEmail(EmailRow email);
        int DeleteOldRecords(int rowThreshold);
        int InsertEmail(string searchkey, string entryId, string messageId, string tsEmailId, string tsStatus, int tsStatusId, string emailHash, string emailHashVersion);
        EmailRow SelectEmailBySearchKey(string searchKey);
        EmailRow SelectEmailByEmailHash(string emailHash, string emailHashVersion);
        int UpdateTsStatusBySearchKey(string tsStatus, int tsStatusId, string searchKey);
        int UpdateTsStatusByTsEmailId(string tsStatus, int tsStatusId, string tsEmailId);
        int UpdateTsStatusByEmailHash(string tsStatus, int tsStatusId, string emailHash, string emailHashVersion);
        DBStats GetDBStats();
        void CloseConnection();
        string ConnectionPath();
    }
}
