/*
 * Supplies the file name, folders and platform used to build the store, temp, corrupt and native
 * library paths.
 */
namespace Zenbetra.Outlook.DB
{
    public interface IDBConnectionConfig
    {

        string DataStoreFilename { get; }
        string DataStoreFolder { get; set; }
        string SQLiteFolder { get; set; }
        string Platform { get; }
        string GetDataStorePath();
        string GetTempDataStorePath();
        string GetCorruptDataStorePath();
        string GetSQLitePath();
    }
}
