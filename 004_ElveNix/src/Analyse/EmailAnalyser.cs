/*
 * Works on whole emails in two ways. Analyse runs only sashimi extractors, which see the full
 * Email, and accepts the legacy upload shape by copying it into an Email first. GetRegexFilters
 * runs every regex extractor over the email: the plain body is split once into the newest text and
 * the quoted older thread, each scope picks one part of the email, and the distinct matches are
 * gathered under the extractor's id. Unlike the other analysers, GetSearchString here ignores the
 * scope location and only trims, since the caller has already chosen the text.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public class EmailAnalyser : Analyser
    {
        /// <summary>
        /// Built in this class's constructor, after the base constructor has filled the other four
        /// analysers.
        /// </summary>
        protected ISashimiAnalyser sashimiAnalyser;
        /// <summary>
        /// Marks the start of a quoted Outlook reply: a line beginning "From: " followed by a line
        /// starting with a capitalised header name and a colon, such as "Sent: ".
        /// </summary>
        private const string OLD_BODY_SPLIT_OUTLOOK = "(\n|^)From: .+\n([A-Z][a-z]+: )";
        /// <summary>
        /// Marks a quoted reply written as "On ... &lt;address&gt; wrote:" within one line, since .
        /// does not cross line breaks.
        /// </summary>
        private const string OLD_BODY_SPLIT_MOBILE = @"On.*<.+> wrote:";
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public EmailAnalyser(SyncData syncData) : base(syncData)
        {
            sashimiAnalyser = GetSashimiAnalyser();
        }

        protected virtual ISashimiAnalyser GetSashimiAnalyser()
        {
            return new SashimiAnalyser();
        }

        /// <summary>
        /// ToList runs every sashimi extractor now rather than on later enumeration; extractors
        /// with other methods add nothing.
        /// </summary>
        public IEnumerable<ExtractedDataBase> Analyse(Email data)
        {
            return syncData.Extractors.SelectMany(e => ExtractEmail(e, data)).ToList();
        }

        /// <summary>
        /// Fields are copied one to one; attachments keep only their id and name and get empty byte
        /// arrays.
        /// </summary>
        public IEnumerable<ExtractedDataBase> Analyse(LegacyEmailForUpload data)
        {
            Email email = new Email
            {
                MessageId = data.MessageId,
                Sender = data.Sender,
                Recipients = data.Recipients,
                Subject = data.Subject,
                TsEmailId = data.TsEmailId,
                TsTrackingId = data.TsTrackingId,
                ReplyTo = data.ReplyTo,
                Folder = data.Folder,
                Timestamp = data.Timestamp,
                RecallTime = data.RecallTime,
                SentTime = data.SentTime,
                ReceivedTime = data.ReceivedTime,
                Body = data.Body,
                HtmlBody = data.HtmlBody,
                Headers = data.Headers,
                Attachments = GetAttachments(data.Attachments)
            };

            return this.Analyse(email);
        }

        private IEnumerable<Attachment> GetAttachments(IEnumerable<AttachmentForUpload> attachments)
        {
            List<Attachment> attachmentList = new List<Attachment>();
            // A null attachment list becomes an empty list, so later code can enumerate it.
            if (attachments != null)
            {
                attachmentList = attachments.Select(a=>new Attachment
                {
                    Id = a.Id,
                    Name = a.Name,
                    Bytes = new byte[0]
                }).ToList(); 
            }

            return attachmentList;
            
        }

        /// <summary>
        /// Yields one sashimi record when both Method and class say sashimi, otherwise nothing; the
        /// features are materialised with ToList.
        /// </summary>
        protected IEnumerable<ExtractedDataBase> ExtractEmail(Extractor extractor, Email data)
        {
            if (extractor.Method == MethodType.sashimi)
            {
                if (extractor is ExtractorSashimi sashimiExtractor)
                {
                    logger.Debug("Analysing email using sashimi extractor " + extractor.Id);

                    yield return new ExtractedDataSashimi
                    {
                        ExtractorId = extractor.Id,
                        Features = sashimiAnalyser.GetFeatures(sashimiExtractor, data, syncData.SashimiHost).ToList()
                    };
                }
            }
        }
        /// <summary>
        /// Returns one entry per extractor id; when two regex extractors share an id, the first
        /// keeps the entry. Any exception is logged and the entries gathered so far are returned,
        /// so a failure yields a partial or empty map rather than an error.
        /// </summary>
        public IDictionary<string, IList<string>> GetRegexFilters(Email data)
        {
            Dictionary<string, IList<string>> regexFilters = new Dictionary<string, IList<string>>();
            try
            {
                // The body is split once, and the same new and old parts are reused for every
                // extractor.
                Tuple<string, string> bodyTuple = SplitEmailBody(data.Body);

                IEnumerable<ExtractorRegex> extractorRegexes = syncData.Extractors.OfType<ExtractorRegex>();
                foreach (var extractor in extractorRegexes)
                {
                    List<string> text = CheckAIRegex(extractor, data, bodyTuple.Item1, bodyTuple.Item2);
                    if (!regexFilters.ContainsKey(extractor.Id))
                    {
                        regexFilters.Add(extractor.Id, text);
                    }
                }

                return regexFilters;
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Regex filter return failed.");
                return regexFilters;
            }
        }

        [Obsolete]
        protected IDictionary<string, IList<string>> GetRegexFilters(LegacyEmailDataForUpload dataForUpload)
        {
            Dictionary<string, IList<string>> regexFilters = new Dictionary<string, IList<string>>();
            try
            {
                Tuple<string, string> bodyTuple = SplitEmailBody(dataForUpload.Body);

                IEnumerable<ExtractorRegex> extractorRegexes = syncData.Extractors.OfType<ExtractorRegex>();
                foreach (var extractor in extractorRegexes)
                {
                    IList<string> text = CheckAIRegex(extractor, dataForUpload, bodyTuple.Item1, bodyTuple.Item2);
                    if (!regexFilters.ContainsKey(extractor.Id))
                    {
                        regexFilters.Add(extractor.Id, text);
                    }
                }

                return regexFilters;
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Regex filter return failed.");
                return regexFilters;
            }
        }

        /// <summary>
        /// Returns (new part, quoted older part) of a body by cutting at the earlier of the two
        /// reply markers. A marker found at index 0 counts as no marker, so a body that starts with
        /// a quote stays wholly new.
        /// </summary>
        protected Tuple<string, string> SplitEmailBody(string emailBody)
        {
            if (emailBody == null)
            {
                emailBody = string.Empty;
            }

            string newBody = string.Empty;
            string oldBody = string.Empty;

            int outlookI = -1;
            int mobileI = -1;
            int split = -1;

            // Regex.Match returns an unsuccessful Match with Index 0 when nothing matches, so a
            // missing marker reads as 0 and the checks below treat it like a match at the start.
            Match m = Regex.Match(emailBody, OLD_BODY_SPLIT_OUTLOOK);
            if (m != null)
            {
                outlookI = m.Index;
            }

            Match g = Regex.Match(emailBody, OLD_BODY_SPLIT_MOBILE);
            if (g != null)
            {
                mobileI = g.Index;
            }

            // Example: "Thanks\nFrom: X\nSent: Monday" gives outlookI 6 and mobileI 0, so split is
            // 6, the new part is "Thanks" and the old part starts at the newline before From.
            if (outlookI < 1)
            {
                split = mobileI;
            }
            else if (mobileI < 1)
            {
                split = outlookI;
            }
            else
            {
                split = Math.Min(mobileI, outlookI);
            }

            // With no usable marker, the whole body is new and the old part is empty.
            if (split < 1)
            {
                newBody = emailBody;
                oldBody = string.Empty;

            }
            else
            {

                newBody = emailBody.Substring(0, split);
                oldBody = emailBody.Substring(split);
            }

            Tuple<string, string> tuple = new Tuple<string, string>(newBody, oldBody);

            return tuple;
        }

        /// <summary>
        /// Collects matches for each scope of one regex extractor, drawing the text from the email
        /// part the scope names, and keeps the list free of repeats.
        /// </summary>
        protected List<string> CheckAIRegex(ExtractorRegex extractor, Email data, string newBody, string oldBody)
        {
            List<string> result = new List<string>();

            string searchString = string.Empty;

            foreach (var scope in extractor.Scopes)
            {
                switch (scope.Location)
                {
                    // This case chooses no new text; attachment content is searched by
                    // AttachmentAnalyser.
                    case LocationType.attachment_content:
                        break;


                    case LocationType.body:
                        searchString = GetSearchString(data.Body, scope);
                        break;

                    case LocationType.html_body:
                        searchString = GetSearchString(data.HtmlBody, scope);
                        break;


                    case LocationType.subject:
                        searchString = GetSearchString(data.Subject, scope);
                        break;

                    case LocationType.new_body:
                        searchString = GetSearchString(newBody, scope);
                        break;

                    case LocationType.old_body:
                        searchString = GetSearchString(oldBody, scope);
                        break;

                    case LocationType.headers:
                        searchString = GetSearchString(data.Headers, scope);
                        break;

                    // Each attachment name loses its extension and has underscores turned into
                    // spaces before being appended after a space, so "q1_report.pdf" adds " q1
                    // report".
                    case LocationType.attachment_filename:
                        if (data.Attachments.Any())
                        {
                            foreach (var attachment in data.Attachments)
                            {
                                string filename = Path.GetFileNameWithoutExtension(attachment.Name)?.Replace("_", " ");
                                searchString = searchString + " " + filename;
                            }
                        }

                        break;

                    // Other locations choose no new text and are only logged.
                    default:
                        logger.Info("Search string can't be calculated. Returning empty string.");
                        break;
                }

                // Matches run with the extractor's steps, the run's lowercase setting and the
                // scope's output limit.
                foreach (var match in regexAnalyser.GetRegexMatches(extractor.Steps, searchString, scope.Location.ToString(), syncData.LowercaseRegex, extractor.Id, scope.OutputCharacterLimit))
                {
                    // A match is skipped when a kept entry, lowercased, equals it exactly: a kept
                    // "Invoice" blocks a later "invoice", and identical repeats are dropped.
                    if (!result.Any(x => x.ToLowerInvariant().Equals(match.Match)))
                    {
                        result.Add(match.Match);
                    }
                }
            }

            return result;
        }

        [Obsolete]
        protected IList<string> CheckAIRegex(ExtractorRegex extractor, LegacyEmailDataForUpload dataForUpload, string newBody, string oldBody)
        {
            List<string> result = new List<string>();

            string searchString = string.Empty;

            foreach (var scope in extractor.Scopes)
            {
                switch (scope.Location)
                {
                    case LocationType.attachment_content:
                        break;


                    case LocationType.body:
                        searchString = GetSearchString(dataForUpload.Body, scope);
                        break;

                    case LocationType.html_body:
                        searchString = GetSearchString(dataForUpload.HTMLBody, scope);
                        break;


                    case LocationType.subject:
                        searchString = GetSearchString(dataForUpload.Subject, scope);
                        break;

                    case LocationType.new_body:
                        searchString = GetSearchString(newBody, scope);
                        break;

                    case LocationType.old_body:
                        searchString = GetSearchString(oldBody, scope);
                        break;

                    case LocationType.headers:
                        searchString = GetSearchString(dataForUpload.Header, scope);
                        break;

                    case LocationType.attachment_filename:
                        if (dataForUpload.Attachments.Any())
                        {
                            foreach (var attachment in dataForUpload.Attachments)
                            {
                                string filename = Path.GetFileNameWithoutExtension(attachment.Name)?.Replace("_", " ");
                                searchString = searchString + " " + filename;
                            }
                        }

                        break;

                    default:
                        logger.Info("Search string can't be calculated. Returning empty string.");
                        break;
                }

                foreach (var match in regexAnalyser.GetRegexMatches(extractor.Steps, searchString, scope.Location.ToString(), syncData.LowercaseRegex, extractor.Id, scope.OutputCharacterLimit))
                {
                    if (!result.Any(x => x.ToLowerInvariant().Equals(match.Match)))
                    {
                        result.Add(match.Match);
                    }
                }
            }

            return result;
        }

        public override string GetSearchString(string data, Scope scope)
        {
            // Null text, such as a missing subject or HTML body, is logged and searched as an
            // empty string.
            if (data == null)
            {
                logger.Info(string.Format("Search string for {0} is null. Returning empty string.", scope.Location));
                return string.Empty;
            }
            else if (scope.InputCharacterLimit != 0)
            {
                return data.Substring(0, Math.Min(data.Length, scope.InputCharacterLimit));
            }

            return data;
        }

        /// <summary>
        /// Joins lines with CRLF before trimming, so ["A: 1", "B: 2"] becomes "A: 1\r\nB: 2".
        /// </summary>
        public string GetSearchString(IEnumerable<String> data, Scope scope)
        {
            return GetSearchString(String.Join("\r\n", data), scope);
        }

    }
}
