/*
 * Turns attachments into a tree of parsed results. Each attachment is scanned, the scan is
 * analysed, and the sub-attachments found by the scan are parsed the same way one level deeper
 * until the configured compression depth is passed. The public Parse starts this walk at depth 0
 * and logs a shared id around it, while the two private overloads recurse through each other. When
 * metrics are supplied, the time spent on each attachment and the size of each result are
 * recorded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using App.Metrics.Timer;
using App.Metrics.Histogram;
using NLog;
using App.Metrics;
using App.Metrics.ReservoirSampling;
using App.Metrics.ReservoirSampling.Uniform;
using ElveNix.Analyse;
using ElveNix.IO;

namespace ElveNix
{
    public class AttachmentParser : ParserBase
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Records the SizeInBytes of each parsed result, updated after that attachment's timer
        /// scope has closed.
        /// </summary>
        private static readonly HistogramOptions AttachmentSizeHistgram = new HistogramOptions
        {
            Name = "Attachment Size Bytes",
            MeasurementUnit = Unit.Bytes,
            Reservoir = () => new DefaultAlgorithmRReservoir(2056)
        };
        private static readonly TimerOptions AttachmentScanningTimer = new TimerOptions
        {
            Name = "Attachment Scanning Timer",
            MeasurementUnit = Unit.Items,
            DurationUnit = TimeUnit.Seconds,
            RateUnit = TimeUnit.Seconds
        };

        /// <summary>
        /// Both factories build a fresh instance on each call, so Parse creates a new scanner and a
        /// new analyser for every attachment; override them to substitute either one.
        /// </summary>
        protected virtual IAttachmentAnalyser GetAnalyser()
        {
            return new AttachmentAnalyser(syncData);
        }

        protected virtual IAttachmentScanner GetAttachmentScanner()
        {
            return new AttachmentScanner(syncData);
        }

        public AttachmentParser(SyncData syncData) : base(syncData)
        {
        }

        public AttachmentParser(SyncData syncData, IMetrics metrics) : base(syncData, metrics)
        {
        }

        public IEnumerable<ParsedAttachment> Parse(IEnumerable<Attachment> attachments)
        {
            var id = Guid.NewGuid();
            logger.Debug("Parsing of attachments started. Id: {id}", id);

            // The private overload materialises its list, so every attachment has been parsed, or
            // has thrown, before the end message is logged.
            var results = Parse(attachments, 0);

            logger.Debug("Parsing of attachments ended. Id: {id}", id);

            return results;
        }

        private IEnumerable<ParsedAttachment> Parse(IEnumerable<Attachment> attachments, int depth)
        {
            // ToList forces the lazy per-attachment iterators to run now, so validation errors
            // surface here rather than later when a caller enumerates the result.
            return attachments.SelectMany(a => Parse(a, depth)).ToList();
        }

        private IEnumerable<ParsedAttachment> Parse(Attachment attachment, int depth)
        {
            if (attachment == null)
            {
                logger.Error("Parse called with null");
                throw new ArgumentNullException(nameof(attachment));
            }

            if (syncData.Options == null)
            {
                logger.Error("Parse called with no options specified");
                throw new InvalidOperationException($"{nameof(AttachmentParser)}.{nameof(Parse)}() called with null options.");
            }

            // Depth counts from 0, so with CompressionDepth 2 attachments at depths 0, 1 and 2 are
            // parsed and anything at depth 3 yields nothing, leaving its parent with an empty
            // Children list.
            if (depth > syncData.Options.CompressionDepth)
            {
                logger.Info("Depth limit reached");
                yield break;
            }

            // The caller's attachment is given a generated id so that the log lines below can be
            // correlated; Bytes must be non-null for the size log that follows.
            if (attachment.Id == null)
            {
                attachment.Id = Guid.NewGuid().ToString();
            }

            logger.Debug("Parsing of single attachment started. Id: {attachment_id}", attachment.Id);
            logger.Debug("Attachment {attachment_id} size in bytes: {size_bytes}", attachment.Id, attachment.Bytes.Length);
            logger.Debug("Attachment depth: {depth}", depth);
            
            ParsedAttachment result;
            // With no metrics the using statement receives null and skips timing; the timed span
            // includes the recursive parse of the children, so a parent's time contains theirs.
            using (metrics?.Measure.Timer.Time(AttachmentScanningTimer))
            {
                var scannedData = GetAttachmentScanner().Scan(attachment);
                result = GetAnalyser().Analyse(scannedData);

                logger.Debug("Parsing of single attachment ended. Id: {attachment_id}", attachment.Id);

                result.Children = Parse(scannedData.SubAttachments, depth + 1).ToList();
            }
            metrics?.Measure.Histogram.Update(AttachmentSizeHistgram, result.SizeInBytes);
            yield return result;
        }
    }
}
