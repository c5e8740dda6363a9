using System;
using System.Runtime.InteropServices;

namespace Zenbetra.Outlook.DB
{

    /// <summary>
    /// Single shared instance; the private constructor means Instance is the only way to get one.
    /// </summary>
    public class DBConnectionFactory : IDBConnectionFactory
    {

        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);
        
        public static IDBConnectionFactory Instance { get; } = new DBConnectionFactory();

        private DBConnectionFactory()
        {

        }

        /// <summary>
        /// Builds a DBConnection instance with the default connection configuraiton.
        /// The resulting connection should be ref counted and disposed of properly.
        /// </summary>
        /// <returns>Connection to the local store cache</returns>
        public IDBConnection Create()
        {
            return Create(DBConnectionConfig.GetDefaultConfig());
        }

        /// <summary>
        /// Requests a DBConnection instance with the provided connection configuration
        /// The resulting connection should be ref counted and disposed of properly
        /// </summary>
        /// <param name="config">Database connection configuration</param>
        /// <returns>Connection to the local store cache</returns>
        public IDBConnection Create(IDBConnectionConfig config)
        {
            // Loads the native sqlite3 library before the first connection opens, so this copy is
            // the one used rather than another found on the search path.
            DBLoader(config.GetSQLitePath());

            return new DBConnection(config.GetDataStorePath());
        }

        /// <summary>
        /// Requests a temp DBConnection instance with the provided connection configuration
        /// The resulting connection should be ref counted and disposed of properly
        /// </summary>
        /// <param name="config">Database connection configuration</param>
        /// <returns>Connection to the local store cache</returns>
        public IDBConnection CreateTemp(IDBConnectionConfig config)
        {
            // Skips the library preload, so it relies on Create having already run in this
            // process.
            return new DBConnection(config.GetTempDataStorePath());
        }

        /// <summary>
        /// LoadLibrary reports failure through a null handle and not an exception, and the result
        /// is ignored; a failed load leaves the normal library search to find sqlite3.
        /// </summary>
        public static void DBLoader(string path)
        {
            try
            {
                //Use load library to prioritize the sqlite dll location
                LoadLibrary(path);
            }
            catch
            {
            }
        }
    }
}
