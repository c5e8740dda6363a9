using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// The fields every email shape shares: ids, sender, recipients, subject and times.
    /// </summary>
    public class BaseEmail
    {
        [JsonProperty("message_id")]
        public string MessageId { get; set; }

        [JsonProperty("sender")]
        public Sender Sender { get; set; }

        [JsonProperty("recipients")]
        public List<Contact> Recipients { get; set; }

        [JsonProperty("subject")]
        public string Subject { get; set; }

        [JsonProperty("ts_email_id")]
        public string TsEmailId { get; set; }

        [JsonProperty("ts_tracking_id")]
        public string TsTrackingId { get; set; }

        [JsonProperty("reply_to")]
        public string ReplyTo { get; set; }

        [JsonProperty("folder")]
        public string Folder { get; set; }

        [JsonProperty("timestamp")]
        public DateTime Timestamp { get; set; }

        [JsonProperty("recall_time")]
        public DateTime RecallTime { get; set; }
    }
}
