namespace Zenbetra.MAPI
{
    /// <summary>
    /// Possible search kinds.
    /// </summary>
    public static class SearchKind
    {
        /// <summary>
        /// Content search: for now we use Restriction strings which are similar in nature to SQL query.
        /// </summary>
        public const string RESTRICTION = "restriction";

        /// <summary>
        /// SQL-based queries.
        /// </summary>
        public const string SQL = "sql";
    }
}
