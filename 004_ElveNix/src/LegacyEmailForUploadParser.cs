/*
 * Prepares a legacy email for upload. Parse copies the email's fields into a
 * LegacyEmailDataForUpload, reducing attachments to name, scaled size and extension and joining
 * the headers into one string. It hands that to the legacy analyser, then attaches data extracted
 * by a separate EmailAnalyser. The collection overload applies the same id to every email it
 * parses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using NLog;
using ElveNix.Analyse;
using ElveNix.IO;

namespace ElveNix
{
    public class LegacyEmailForUploadParser : ParserBase
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        protected virtual ILegacyEmailForUploadAnalyser GetAnalyser()
        {
            return new LegacyEmailForUploadAnalyser(syncData);
        }

        protected virtual EmailAnalyser GetEmailAnalyser()
        {
            return new EmailAnalyser(syncData);
        }

        public LegacyEmailForUploadParser(SyncData syncData) : base(syncData)
        {

        }

        public LegacyEmailForUploadParser(SyncData syncData, App.Metrics.IMetrics metrics) : base(syncData, metrics)
        {
        }

        public IEnumerable<ParsedLegacyEmailForUpload> Parse(String id, IEnumerable<LegacyEmailForUpload> emailsForUpload)
        {
            // Every email in the collection receives the same id argument; if it is null or empty,
            // each email gets its own new GUID instead.
            return emailsForUpload.Select(e=>Parse(id, e)).ToList();
        }

        public ParsedLegacyEmailForUpload Parse(String id, LegacyEmailForUpload emailForUpload)
        {
            if(emailForUpload == null)
            {
                logger.Error("Parameter email is null");
                throw new ArgumentNullException(nameof(emailForUpload), $"Parameter {nameof(emailForUpload)} is null.");
            }

            if(string.IsNullOrEmpty(id))
            {
                id = Guid.NewGuid().ToString();
            }

            logger.Debug("Extracting email data for upload {email_id}", id);

            var emailDataForUpload = new LegacyEmailDataForUpload()
            {
                TsTrackingId = emailForUpload.TsTrackingId,
                MessageId = emailForUpload.MessageId,
                TsEmailId = emailForUpload.TsEmailId,
                Timestamp = emailForUpload.Timestamp,
                Sender = emailForUpload.Sender,
                Subject = emailForUpload.Subject,
                ReplyToId = emailForUpload.ReplyTo,
                RecallTime = emailForUpload.RecallTime,
                Folder = emailForUpload.Folder,
                Attachments = GetAttachments(emailForUpload.Attachments),
                Recipients = emailForUpload.Recipients,
                Body = emailForUpload.Body,
                HTMLBody = emailForUpload.HtmlBody,
                Header = GetHeaders(emailForUpload.Headers),
                Headers = emailForUpload.Headers
            };

            // ExtractedData is set after the analyser returns, so it replaces any value the
            // analyser put there.
            var parsed = this.Analyse(id, emailDataForUpload);

            parsed.ExtractedData = GetEmailAnalyser().Analyse(emailForUpload);

            logger.Info("Parsing email {email_id} completed", id);
            return parsed;
        }

        protected virtual string GetHeaders(IEnumerable<string> headers)
        {
            // Joins with CRLF, so ['A: 1', 'B: 2'] becomes 'A: 1\r\nB: 2'; a null header list
            // throws from string.Join.
            return string.Join("\r\n", headers);
        }

        protected ParsedLegacyEmailForUpload Analyse(String id, LegacyEmailDataForUpload dataForUpload)
        {
            return GetAnalyser().Analyse(id, dataForUpload);
        }

        private List<ParsedAttachmentForUpload> GetAttachments(IEnumerable<AttachmentForUpload> attachments)
        {
            var result = new List<ParsedAttachmentForUpload>();
            // Attachments must not be null, since the loop enumerates them directly; an empty list
            // yields an empty result.
            foreach(var attachmentForUpload in attachments)
            {
                // Size is divided by 1,000,000, so 2,500,000 becomes 2.5; Path.GetExtension keeps
                // the leading dot, giving '.txt' for 'notes.txt' and an empty string for a name
                // without an extension.
                var parsedAttachmentForUpload = new ParsedAttachmentForUpload()
                {
                    Name = attachmentForUpload.Name,
                    Size = attachmentForUpload.Size / 1000000.0f,
                    Extension = Path.GetExtension(attachmentForUpload.Name)
                };
                result.Add(parsedAttachmentForUpload);
            }
            return result;
        }
    }
}
