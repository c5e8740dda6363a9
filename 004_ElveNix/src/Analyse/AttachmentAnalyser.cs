/*
 * Turns one scanned attachment into a ParsedAttachment: it copies the scan's identity, size,
 * extensions, encryption flag and metadata, then runs each configured extractor over the
 * attachment's plain text. Only scopes at attachment_content apply here, and the records already
 * carried by the scan are appended after the new ones.
 */
namespace ElveNix.Analyse
{
    using NLog;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using ElveNix.IO;

    public class AttachmentAnalyser : Analyser, IAttachmentAnalyser
    {

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public AttachmentAnalyser(SyncData syncData) : base(syncData) { }

        public ParsedAttachment Analyse(ScannedData data)
        {
            if (data == null)
            {
                throw new ArgumentNullException("data");
            }

            logger.Debug("Analysing attachment {attachment_id}.", data.OriginalAttachment.Id);

            // The first ToList forces the lazy extractor results before the scan's own records are
            // concatenated, so every extractor runs inside this call.
            ParsedAttachment result = new ParsedAttachment
            {
                Id = data.OriginalAttachment.Id,

                Name = data.OriginalAttachment.Name,
                SizeInBytes = data.OriginalAttachment.Bytes.Length,

                SuggestedExtension = data.SuggestedExtension.ToString(),
                IdentifiedExtension = data.IdentifiedExtension.ToString(),

                IsEncrypted = data.IsEncrypted,
                FoundationCode = data.FoundationCode,

                MetaData = data.MetaData.ToList(),

                ExtractedData = syncData.Extractors.SelectMany(e => Extract(e, data.PlainText)).ToList()
                    .Concat(data.ExtractedData).ToList(),
            };

            return result;
        }

        /// <summary>
        /// Uses only the first attachment_content scope of an extractor; an extractor without one
        /// contributes an empty list.
        /// </summary>
        protected override IEnumerable<ExtractedDataBase> Extract(Extractor extractor, string data)
        {
            foreach (Scope scope in extractor.Scopes)
            {
                if (scope.Location == LocationType.attachment_content)
                {
                    return base.Extract(extractor, scope, data);
                }
            }

            return new List<ExtractedDataBase>();
        }

        public override string GetSearchString(string data, Scope scope)
        {
            if (scope.Location == LocationType.attachment_content)
            {
                // A limit of 0 means no limit; with limit 100, a 40-character text is kept whole
                // and a 500-character text is cut to its first 100.
                if (scope.InputCharacterLimit != 0)
                {
                    return data.Substring(0, Math.Min(data.Length, scope.InputCharacterLimit));
                }

                return data;
            }
            else
            {
                logger.Trace("Out of scope extractor. Returning empty string.");
                return "";
            }
        }

    }
}
