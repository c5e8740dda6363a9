/*
 * Converts an Email into a ParsedEmail by running the attachment, body, subject and header-hash
 * parsers on whichever parts are present and an email analyser over the whole message, then
 * copying the remaining fields across. Parts that are missing stay null in the result while their
 * counts fall back to 0. Sub-parsers come from virtual getters that build a new instance on each
 * use, and only the attachment parser is handed the metrics.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using ElveNix.Analyse;
using ElveNix.IO;

namespace ElveNix
{
    public class EmailParser : ParserBase, IEmailParser
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        protected virtual BodyParser GetBodyParser()
        {
            return new BodyParser(syncData);
        }

        protected virtual SubjectParser GetSubjectParser()
        {
            return new SubjectParser(syncData);
        }

        protected virtual AttachmentParser GetAttachmentParser()
        {
            return new AttachmentParser(syncData, metrics);
        }

        protected virtual EmailHashParser GetEmailHash()
        {
            return new EmailHashParser();
        }

        public EmailParser(SyncData syncData) : base(syncData)
        {

        }

        public EmailParser(SyncData syncData, App.Metrics.IMetrics metrics) : base(syncData, metrics)
        {
        }

        public IEnumerable<ParsedEmail> Parse(IEnumerable<Email> emails)
        {
            // ToList parses every email immediately; a null entry throws ArgumentNullException
            // from the single-email overload.
            return emails.Select(e=>Parse(e)).ToList();
        }

        public ParsedEmail Parse(Email email)
        {
            // The null-conditional lets this log line run before the null check below.
            logger.Debug("Parsing of email started. Id: " + email?.MessageId);

            if(email == null)
                throw new ArgumentNullException(nameof(email));

            ParsedBody parsedBody = null;
            ParsedBody parsedHtmlBody = null;
            ParsedSubject parsedSubject = null;
            IList<ParsedAttachment> parsedAttachments = null;
            IList<string> subjectWords = null;
            ParsedEmailHash emailHash = null;
                      
            // One analyser instance serves both the regex filter lookup and the data extraction
            // below.
            var emailAnalyser = new EmailAnalyser(syncData);

            // An empty attachment collection is treated like null: Attachments stays null in the
            // result while AttachmentsCount is 0.
            if (email.Attachments != null && email.Attachments.Any())
            {
                parsedAttachments = GetAttachmentParser().Parse(email.Attachments).ToList();
            }

            if (email.Body != null)
            {
                // Plain-text and HTML bodies are parsed separately, each wrapped in a Body with
                // its own new GUID.
                var body = new Body { BodyText = email.Body, BodyType = BodyType.plain_text, Id = Guid.NewGuid().ToString() };
                parsedBody = GetBodyParser().Parse(body);
            }

            if (email.HtmlBody != null)
            {
                var body = new Body { BodyText = email.HtmlBody, BodyType = BodyType.html, Id = Guid.NewGuid().ToString() };
                parsedHtmlBody = GetBodyParser().Parse(body);
            }

            var filterResult = emailAnalyser.GetRegexFilters(email);
            var extractedData = emailAnalyser.Analyse(email);
            // A subject made only of whitespace is skipped, leaving SubjectWords and ParsedSubject
            // null.
            if (!string.IsNullOrWhiteSpace(email.Subject))
            {
                subjectWords = AnalyseUtils.ExtractWords(email.Subject);
                parsedSubject = GetSubjectParser().Parse(new Subject() { SubjectText = email.Subject, Id = Guid.NewGuid().ToString() });
            }

            if(email.Headers != null)
            {
                emailHash = GetEmailHash().Parse(email.Headers);
            }

            // Recipients is always a new list, empty when the input is null or empty, so the
            // result does not share the Email's collection; the counts default to 0 for missing
            // parts.
            var parsed = new ParsedEmail
            {
                MessageId = email.MessageId,
                RecallTime = email.RecallTime,
                Attachments = parsedAttachments,
                AttachmentsCount = email?.Attachments?.Count() ?? default(int),
                Folder = email.Folder,
                ParsedPlainTextBody = parsedBody,
                PlainTextBodyLength = email?.Body?.Length ?? default(int),
                Recipients = (email.Recipients == null || !email.Recipients.Any() ? new List<Contact>() : new List<Contact>(email.Recipients)),
                RecipientsCount = email?.Recipients?.Count ?? default(int),
                ReplyTo = email.ReplyTo,
                Sender = email.Sender,
                Subject = email.Subject,
                SubjectWords = subjectWords,
                Timestamp = email.Timestamp,
                TsEmailId = email.TsEmailId,
                TsTrackingId = email.TsTrackingId,
                ReturnedRegexFilters = filterResult,
                ParsedHtmlBody = parsedHtmlBody,
                ExtractedData = extractedData,
                ParsedSubject = parsedSubject,
                EmailHash = emailHash
            };
            logger.Debug("Parsing of email ended. Id: " + email.MessageId);

            return parsed;
        }
    }
}
