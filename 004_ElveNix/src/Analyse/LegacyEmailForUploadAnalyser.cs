/*
 * Turns a LegacyEmailDataForUpload into a ParsedLegacyEmailForUpload, mostly by copying fields
 * across. It adds regex filter results, an HTML body analysis and an optional header hash. It
 * reuses the EmailAnalyser base, which supplies syncData and GetRegexFilters. Each call builds a
 * fresh BodyAnalyser and EmailHashParser.
 */
using System;
using System.Collections.Generic;
using ElveNix.Crypto;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface ILegacyEmailForUploadAnalyser
    {
        ParsedLegacyEmailForUpload Analyse(string id, LegacyEmailDataForUpload dataForUpload);
    }

    public class LegacyEmailForUploadAnalyser : EmailAnalyser, ILegacyEmailForUploadAnalyser
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public LegacyEmailForUploadAnalyser(SyncData syncData) : base(syncData) { }

        private IBodyAnalyser GetBodyAnalyser()
        {
            return new BodyAnalyser(syncData);
        }

        private EmailHashParser GetEmailHash()
        {
            return new EmailHashParser();
        }

        public ParsedLegacyEmailForUpload Analyse(string id, LegacyEmailDataForUpload dataForUpload)
        {
            // A null input throws before anything is logged or analysed.
            if (dataForUpload == null)
            {
                throw new ArgumentNullException(nameof(dataForUpload));
            }

            logger.Info("Analysing email for upload {email_id}.", id);

            var returnedRegexFilters = GetRegexFilters(dataForUpload);

            // Spread is always false and SubjectWords always empty here. Only the HTML body is
            // analysed, the plain-text body contributes just its length, and EmailHash is null
            // when no headers were supplied.
            var analysedEmail = new ParsedLegacyEmailForUpload
            {
                // passthroughs
                MessageId = dataForUpload.MessageId,
                Attachments = dataForUpload.Attachments,
                Folder = dataForUpload.Folder,
                Ignore = dataForUpload.Ignore,
                PlainTextBodyLength = dataForUpload.BodyLength,
                RecallTime = dataForUpload.RecallTime,
                Recipients = dataForUpload.Recipients,
                ReturnedRegexFilters = returnedRegexFilters,
                ReplyTo = dataForUpload.ReplyToId,
                Sender = dataForUpload.Sender,
                Spread = false,
                Subject = dataForUpload.Subject,
                SubjectWords = new List<string>(),
                Timestamp = dataForUpload.Timestamp,
                TsEmailId = dataForUpload.TsEmailId,
                TsTrackingId = dataForUpload.TsTrackingId,
                // analysed items
                ParsedHtmlBody = GetBodyAnalyser().Analyse(id, dataForUpload.HTMLBody, BodyType.html),
                EmailHash = dataForUpload.Headers != null ? GetEmailHash().Parse(dataForUpload.Headers) : null
            };

            return analysedEmail;
        }
    }
}
