/*
 * Describes one email for upload: recipients, sender, timestamp, identifiers, subject words,
 * attachments, filter results and flags. No collection is initialized, so any list or map left
 * unset is null.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    public class Email
    {
        [JsonProperty("recipients")]
        public List<Contact> Recipients { get; set; }

        /// <summary>
        /// RecipientCount is stored apart from Recipients, and AttachmentCount apart from
        /// Attachments; nothing here keeps a count equal to its list's length.
        /// </summary>
        [JsonProperty("recip_count")]
        public int RecipientCount { get; set; }

        [JsonProperty("sender")]
        public Sender Sender { get; set; }

        [JsonProperty("timestamp")]
        public DateTime Timestamp { get; set; }

        [JsonProperty("message_id")]
        public string MessageId { get; set; }

        [JsonProperty("reply_to")]
        public string ReplyTo { get; set; }

        [JsonProperty("num_attachments")]
        public int AttachmentCount { get; set; }

        [JsonProperty("subject")]
        public string Subject { get; set; }

        [JsonProperty("folder")]
        public string Folder { get; set; }

        [JsonProperty("recall")]
        public bool Recalled { get; set; }

        [JsonProperty("subject_words")]
        public List<string> SubjectWords { get; set; }

        [JsonProperty("attachments")]
        public List<Attachment> Attachments { get; set; }

        [JsonProperty("regex_filters_return")]
        public Dictionary<string, List<string>> RegexFiltersReturn { get; set; }

        [JsonProperty("ignore")]
        public bool Ignored { get; set; }

        [JsonProperty("spread")]
        public bool Spreading { get; set; }

        /// <summary>
        /// ZenbetraTrackingId and ZenbetraEmailId use the TS_tracking_ID and email_id keys that
        /// CheckEmailInput also uses.
        /// </summary>
        [JsonProperty("TS_tracking_ID")]
        public string ZenbetraTrackingId { get; set; }

        [JsonProperty("email_id")]
        public string ZenbetraEmailId { get; set; }
    }
}
