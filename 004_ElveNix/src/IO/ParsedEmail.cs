/*
 * Json.NET shape for a fully parsed email that extends BaseEmail. It adds recipient and attachment
 * counts, subject words, regex filter results, two flags, separately parsed plain text and HTML
 * bodies, the parsed subject, extracted data and a hash record. Both counts are plain settable
 * values.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedEmail : BaseEmail
    {
        [JsonProperty("recip_count")]
        public int RecipientsCount { get; set; }

        /// <summary>
        /// AttachmentsCount is set independently of this sequence, and nothing in the class keeps
        /// the two in step, unlike the computed count on ParsedLegacyEmailForUpload.
        /// </summary>
        [JsonProperty("attachments")]
        public IEnumerable<ParsedAttachment> Attachments { get; set; }

        /// <summary>
        /// Number of attachments.
        /// </summary>
        [JsonProperty("num_attachments")]
        public int AttachmentsCount { get; set; }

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

        [JsonProperty("parsed_plain_text_body")]
        public ParsedBody ParsedPlainTextBody { get; set; }

        [JsonProperty("parsed_html_body")]
        public ParsedBody ParsedHtmlBody { get; set; }

        [JsonProperty("parsed_subject")]
        public ParsedSubject ParsedSubject { get; set; }

        [JsonProperty("extracted_data")]
        public IEnumerable<ExtractedDataBase> ExtractedData { get; set; }

        [JsonProperty("email_hash")]
        public ParsedEmailHash EmailHash { get; set; }
    }
}
