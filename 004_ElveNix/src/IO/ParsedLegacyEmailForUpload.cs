/*
 * Json.NET shape for an email in the upload form, extending BaseEmail. Unlike ParsedEmail, it has
 * no parsed plain text body or parsed subject, and its attachments use ParsedAttachmentForUpload.
 * Both counts are computed from the collections rather than stored.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace ElveNix.IO
{
    public class ParsedLegacyEmailForUpload : BaseEmail
    {
        /// <summary>
        /// Getter-only, so Json.NET writes it but never reads it back; the inherited Recipients
        /// must be set before this is read.
        /// </summary>
        [JsonProperty("recip_count")]
        public int RecipientsCount {
            get {
                return Recipients.Count;
            }
        }

        [JsonProperty("attachments")]
        public IEnumerable<ParsedAttachmentForUpload> Attachments { get; set; }

        /// <summary>
        /// Count() enumerates Attachments on every read and throws if Attachments is null, so set
        /// it before serializing.
        /// </summary>
        [JsonProperty("num_attachments")]
        public int AttachmentCount {
            get {
                return Attachments.Count();
            }
        }

        [JsonProperty("subject_words")]
        public IEnumerable<string> SubjectWords { get; set; }

        [JsonProperty("regex_filters_return")]
        public IDictionary<string, IList<string>> ReturnedRegexFilters { get; set; }

        [JsonProperty("ignore")]
        public bool Ignore { get; set; }

        [JsonProperty("spread")]
        public bool Spread { get; set; }

        [JsonProperty("plain_text_body_length")]
        public int PlainTextBodyLength { get; set; }

        [JsonProperty("parsed_html_body")]
        public ParsedBody ParsedHtmlBody { get; set; }

        [JsonProperty("extracted_data")]
        public IEnumerable<ExtractedDataBase> ExtractedData { get; set; }

        [JsonProperty("email_hash")]
        public ParsedEmailHash EmailHash { get; set; }
    }
}
