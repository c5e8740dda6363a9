using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of an email.
    /// </summary>
    public class Email : BaseEmail
    {
        /// <summary>
        /// Gets or sets the time this email was sent.
        /// </summary>
        [JsonProperty("sent_time")]
        public DateTime SentTime { get; set; }

        /// <summary>
        /// Gets or sets the time this email was received.
        /// </summary>
        [JsonProperty("received_time")]
        public DateTime ReceivedTime { get; set; }

        /// <summary>
        /// Gets or sets the plain text body of this email.
        /// </summary>
        [JsonProperty("body")]
        public string Body { get; set; }

        /// <summary>
        /// Gets or sets the HTML body of this email.
        /// </summary>
        [JsonProperty("html_body")]
        public string HtmlBody { get; set; }

        /// <summary>
        /// Gets or sets the email headers.
        /// </summary>
        [JsonProperty("headers")]
        public IEnumerable<string> Headers { get; set; }

        /// <summary>
        /// Gets or sets the attachments to this email.
        /// </summary>
        [JsonProperty("attachments")]
        public IEnumerable<Attachment> Attachments { get; set; }
    }
}
