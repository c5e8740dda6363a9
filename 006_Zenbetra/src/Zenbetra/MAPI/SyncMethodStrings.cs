namespace Zenbetra.MAPI
{
    /// <summary>
    /// Possible values for sync flags passed to our library.
    /// </summary>
    public static class SyncMethodStrings
    {
        /// <summary>
        /// Outlook.MAPITable.
        /// </summary>
        public const string MAPITABLE = "mapitable";

        /// <summary>
        /// MAPI ICS Downloader.
        /// </summary>
        public const string ICS = "ics";

        /// <summary>
        /// Search-based syncing.
        /// </summary>
        public const string SEARCH = "search";

        /// <summary>
        /// Any one working method from the above 3 choices.
        /// </summary>
        public const string AUTO = "auto";

        /// <summary>
        /// Search method first, with MAPITable as the fallback.
        /// </summary>
        public const string AUTO_SEARCH = "auto_search";

        /// <summary>
        /// MAPITable method first, with Search as the fallback.
        /// </summary>
        public const string AUTO_MAPITABLE = "auto_mapitable";

        /// <summary>
        /// New syncing method.
        /// </summary>
        public const string NEW_SYNC = "new_syncing";

        /// <summary>
        /// Reupload method.
        /// </summary>
        public const string REUPLOAD = "reupload";

        /// <summary>
        /// Email check.
        /// </summary>
        public const string EMAIL_CHECK = "email_check";
    }
}
