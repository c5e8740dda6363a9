using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of an Email for upload.
    /// </summary>
    public class LegacyEmailDataForUpload
    {
        /// <summary>
        /// Regex for validating email addresses.
        /// </summary>
        public const string EMAIL_ADDRESS_REGEX = @"^[a-zA-Z\d]+[\w\-\u2010\.'\+]*@[a-zA-Z\d\-]+(\.[a-zA-Z\d\-]+)*\.[a-zA-Z]+$";

        /// <summary>
        /// Initializes a new instance of the <see cref="LegacyEmailDataForUpload"/> class.
        /// </summary>
        public LegacyEmailDataForUpload()
        {
            // Both lists start empty so items can be added directly; a setter can still replace
            // either one with null.
            Attachments = new List<ParsedAttachmentForUpload>();
            Recipients = new List<Contact>();
        }

        /// <summary>
        /// Gets or sets the message id of this email.
        /// </summary>
        public string MessageId { get; set; }

        /// <summary>
        /// Gets or sets the sender of this email.
        /// </summary>
        public Sender Sender { get; set; }

        /// <summary>
        /// Gets or sets the recipients of this email.
        /// </summary>
        public List<Contact> Recipients { get; set; }

        /// <summary>
        /// Gets or sets the subject of this email.
        /// </summary>
        public string Subject { get; set; }

        /// <summary>
        /// Gets or sets the id of this email.
        /// </summary>
        public string TsEmailId { get; set; }

        /// <summary>
        /// Gets or sets the id of this email used internally for tracking
        /// </summary>
        public string TsTrackingId { get; set; }

        /// <summary>
        /// Gets or sets the reply to id of this email.
        /// </summary>
        public string ReplyToId { get; set; }

        /// <summary>
        /// Gets or sets the folder of this email.
        /// </summary>
        public string Folder { get; set; }

        /// <summary>
        /// Gets or sets the timestamp of this email.
        /// </summary>
        public DateTime Timestamp { get; set; }

        /// <summary>
        /// Gets or sets the recall time of this email.
        /// </summary>
        public DateTime RecallTime { get; set; }

        /// <summary>
        /// Gets or sets the content of an uploaded email.
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// Gets or sets an HTML string of Body.
        /// </summary>
        public string HTMLBody { get; set; }

        /// <summary>
        /// Gets the length of Body.
        /// </summary>
        public int BodyLength
        {
            get
            {
                // Counts the trimmed body, so whitespace-only text gives 0 and "  hi \n" gives 2.
                return string.IsNullOrEmpty(Body) ? 0 : Body.Trim().Length;
            }
        }

        /// <summary>
        /// Gets or sets MIME Headers.
        /// </summary>
        public string Header { get; set; }

        /// <summary>
        /// Gets or sets an IGNORE flag.
        /// </summary>
        public bool Ignore { get; set; }

        /// <summary>
        /// Gets or sets an EmailAttachment list.
        /// </summary>
        public List<ParsedAttachmentForUpload> Attachments { get; set; }

        /// <summary>
        /// Checks whether the sender address matches a valid email address.
        /// Marks the email as ignore is this is not found.
        /// </summary>
        public void ValidateSender()
        {
            // Only ever sets Ignore; a matching address leaves an earlier true in place. The
            // pattern needs a letter or digit first, a dot in the domain and a last label of
            // letters only, so a domain without a dot fails. Empty or null addresses also mark the
            // email ignored.
            if (string.IsNullOrEmpty(Sender.Address) || !Regex.IsMatch(Sender.Address, EMAIL_ADDRESS_REGEX))
            {
                Ignore = true;
            }
        }

        /// <summary>
        /// Gets the email headers.
        /// </summary>
        public IEnumerable<string> Headers { get; set; }
    }
}
