/*
 * Creates connections to the main or temporary data store.
 */
namespace Zenbetra.Outlook.DB
{
    public interface IDBConnectionFactory
    {
        IDBConnection Create();

        IDBConnection Create(IDBConnectionConfig config);

        IDBConnection CreateTemp(IDBConnectionConfig config);
    }
}
