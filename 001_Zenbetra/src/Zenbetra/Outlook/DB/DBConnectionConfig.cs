/*
 * Builds file paths for the local store, its temp and corrupt copies, and the native sqlite3.dll,
 * from two configurable folders and the process bitness. GetDefaultConfig puts the store in the
 * current directory and the library under the application's SQLite folder.
 */
using System;
using System.IO;

namespace Zenbetra.Outlook.DB
{
    public class DBConnectionConfig : IDBConnectionConfig
    {
        public string DataStoreFilename { get; } = "Zenbetra.LocalStore.dat";
        private const string TEMP_DATASTORE_FILENAME = "Zenbetra.LocalStore.000.dat";
        private const string CORRUPT_DATASTORE_FILENAME = "Zenbetra.LocalStore.corrupt.dat";

        public string DataStoreFolder { get; set; }

        public string SQLiteFolder { get; set; }
        
        /// <summary>
        /// Fixed at construction from the process bitness; it picks the library subfolder.
        /// </summary>
        public string Platform { get; } = Environment.Is64BitProcess ? "x64" : "x86";
        
        public virtual string GetDataStorePath()
        {
            return GetDataStorePath(DataStoreFilename);
        }

        public virtual string GetDataStorePath(string fileName)
        {
            // Empty or "." yields the bare file name, resolved against the current directory;
            // otherwise folder "Store" gives Store\Zenbetra.LocalStore.dat on Windows.
            if (String.IsNullOrEmpty(DataStoreFolder) || DataStoreFolder == ".")
            {
                return fileName;
            } else
            {
                return Path.Combine(DataStoreFolder, fileName);
            }
        }

        public string GetTempDataStorePath()
        {
            return GetDataStorePath(TEMP_DATASTORE_FILENAME);
        }

        public string GetCorruptDataStorePath()
        {
            return GetDataStorePath(CORRUPT_DATASTORE_FILENAME);
        }

        public string GetSQLitePath()
        {
            // With the default "SQLite" folder in a 64-bit process this gives the application base
            // directory, then SQLite\x64\sqlite3.dll.
            if (String.IsNullOrEmpty(SQLiteFolder) || SQLiteFolder == ".")
            {
                return "sqlite3.dll";
            } else
            {
                return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SQLiteFolder, Platform, "sqlite3.dll");
            }
        }


        /// <summary>
        /// Static factory method to build a default configuration
        /// </summary>
        /// <returns>DBConnectionConfig instance with default folder definitions</returns>
        public static IDBConnectionConfig GetDefaultConfig()
        {
            return new DBConnectionConfig()
            {
                DataStoreFolder = ".",
                SQLiteFolder = "SQLite"
            };
        }
    }
}
