/*
 * Wraps an email upload on a LegacyRequestModel. It carries a count, the emails as one string, a
 * no-more-to-sync flag, the last search time, the last email and the bad emails.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    public class EmailUpload : LegacyRequestModel
    {
        [JsonProperty("upload_count")]
        public int UploadCount { get; set; }

        /// <summary>
        /// The emails key holds a single string rather than a list.
        /// </summary>
        [JsonProperty("emails")]
        public string CompressedEmails { get; set; }

        [JsonProperty("no_more_to_sync")]
        public bool NoMoreToSync { get; set; }

        [JsonProperty("addin_sync_method")]
        public string AddinSyncMethod { get; set; }

        [JsonProperty("last_search_timestamp")]
        public DateTime LastSearchTimestamp { get; set; }

        [JsonProperty("last_email")]
        public LastEmail LastEmail { get; set; }

        [JsonProperty("bad_emails")]
        public BadEmails BadEmails { get; set; }

        [JsonProperty("is_manual_upload")]
        public bool IsManualUpload { get; set; } = false;
    }
}
