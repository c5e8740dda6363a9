/*
 * Plain holder for what GetDBStats reads: table row count, page size and counts, and schema
 * version.
 */
namespace Zenbetra.Outlook.DB
{
    public class DBStats
    {
        public int RowCount { get; set; }
        public int PageSize { get; set; }
        public int PageCount { get; set; }
        public int FreePageCount { get; set; }
        public int Version { get; set; }
        public DBStats()
        {

        }
    }
}
