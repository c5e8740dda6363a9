/*
 * Turns a stored MIME message into builder calls. The base64 MimeText is decoded and parsed by
 * MimeKit, header and body fields are copied into the IMimeDataBuilder, and then attachments are
 * walked, with TNEF containers unpacked into their inner entities. A message that cannot be
 * decoded or parsed is logged and reported as InvalidOperationException. The protected virtual
 * steps let a subclass change parsing or field copying.
 */
using System;
using MimeKit;
using NLog;
using ElveNix.IO;
using System.Linq;
using MimeKit.Tnef;
using System.Collections.Generic;
using System.IO;
using Microsoft.IO;

namespace ElveNix.Extraction.Extractors.Mime
{
    public class MimeExtractor : IMimeExtractor
    {
        /// <summary>
        /// Custom header names, copied into the builder when present.
        /// </summary>
        public const string TS_EMAIL_ID = "X-TS-Email-ID";
        public const string TS_TRACKING_ID = "X-TS-Tracking-ID";
        public const string IN_REPLY_TO = "In-Reply-To";

        private readonly SyncData syncData;

        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public MimeExtractor(SyncData syncData)
        {
            this.syncData = syncData;
        }

        public void Extract(IMimeDataBuilder dataBuilder, ElveNix.IO.Mime mime)
        {
            MimeMessage mimeMessage = GetMimeMessage(mime);
            if (mimeMessage == null)
            {
                logger.Error("Can't build mime message {mime_id}", mime.Id);
                throw new InvalidOperationException("Can't build mime message.");
            }
            Extract(dataBuilder, mimeMessage, mime.Id);
        }

        /// <summary>
        /// Each optional field is set only when present. Header names are checked with exact-case
        /// Equals, and a Date equal to DateTimeOffset.MinValue is treated as absent. Folder is
        /// always set to an empty string.
        /// </summary>
        protected virtual void Extract(IMimeDataBuilder builder, MimeMessage mimeMessage, string id)
        {
            logger.Debug("Extracting mime data for upload {mime_id}", id);
            if (mimeMessage.Headers.Any(x => x.Field.Equals(TS_TRACKING_ID)))
            {
                builder.SetTsTrackingId(mimeMessage.Headers[TS_TRACKING_ID]);
            }
            if (!string.IsNullOrEmpty(mimeMessage.MessageId))
            {
                builder.SetMessageId(mimeMessage.MessageId);
            }
            if (mimeMessage.Headers.Any(x => x.Field.Equals(TS_EMAIL_ID)))
            {
                builder.SetTsEmailId(mimeMessage.Headers[TS_EMAIL_ID]);
            }
            if (mimeMessage.Date != DateTimeOffset.MinValue)
            {
                builder.SetTimestamp(mimeMessage.Date.UtcDateTime);
            }
            builder.SetSender(mimeMessage);
            if (!string.IsNullOrEmpty(mimeMessage.Subject))
            {
                builder.SetSubject(mimeMessage.Subject);
            }
            if (mimeMessage.Headers.Any(x => x.Field.Equals(IN_REPLY_TO)))
            {
                builder.SetReplyToId(mimeMessage.Headers[IN_REPLY_TO]);
            }
            builder.SetFolder(string.Empty);
            builder.SetRecipients(mimeMessage);
            if (!string.IsNullOrEmpty(mimeMessage.TextBody))
            {
                builder.SetBody(mimeMessage.TextBody);
            }
            if (!string.IsNullOrEmpty(mimeMessage.HtmlBody))
            {
                builder.SetHTMLBody(mimeMessage.HtmlBody);
            }
            if (mimeMessage.Headers.Any())
            {
                // SetHeader gets all headers concatenated with no separator, while SetHeaders gets
                // one "Name: value " line per header, the form that EmailHash's header regex
                // splits.
                builder.SetHeader(string.Join(string.Empty, mimeMessage.Headers));
                builder.SetHeaders(mimeMessage.Headers.Select(h => h.Field + ": " + h.Value + " ").ToList());
            }
            ProcessMimeParts(builder, mimeMessage.BodyParts);
        }

        private void ProcessMimeParts(IMimeDataBuilder builder, IEnumerable<MimeEntity> parts)
        {
            foreach (MimeEntity entity in parts)
            {
                // Parts that are not attachments, such as the text and HTML bodies read above, are
                // skipped.
                if (entity.IsAttachment)
                {
                    //Dissect Tnef 
                    if (entity is TnefPart t)
                    {
                        // The extracted entities pass back through this loop, so only those marked
                        // as attachments are kept and a nested TNEF part is unpacked in turn.
                        IEnumerable<MimeEntity> attachments = t.ExtractAttachments();
                        ProcessMimeParts(builder, attachments);
                    }
                    else
                    {
                        ProcessAttachment(builder, entity);
                    }

                }
            }

        }

        private void ProcessAttachment(IMimeDataBuilder builder, MimeEntity mimeAttachment)
        {
            Attachment attachment = new Attachment();
            using (var stream = StreamManagerSingleton.Instance.GetStream("MimeExtractor") as RecyclableMemoryStream)
            {
                // A MimePart's content is decoded from its transfer encoding. Anything else is
                // cast to MessagePart and the whole embedded message is written, so any other
                // entity type would throw InvalidCastException.
                if (mimeAttachment is MimePart mp)
                {
                    mp.Content.DecodeTo(stream);
                    attachment.Name = mp.FileName;
                }
                else
                {
                    ((MessagePart)mimeAttachment).Message.WriteTo(stream);
                    attachment.Name = mimeAttachment.ContentDisposition?.FileName;
                }
                // GetBuffer can return more bytes than were written, so only stream.Length bytes
                // are copied out before the pooled stream is returned.
                byte[] bytes = stream.GetBuffer();
                attachment.Bytes = new byte[stream.Length];
                Buffer.BlockCopy(bytes, 0, attachment.Bytes, 0, attachment.Bytes.Length);
            }

            attachment.Name = attachment.Name ?? string.Empty;   // Attachment with no name
            builder.SetAttachment(attachment);
        }

        protected virtual MimeMessage GetMimeMessage(ElveNix.IO.Mime mime)
        {
            try
            {
                //Convert base 64 string to bytes
                byte[] mimeBytes = Convert.FromBase64String(mime.MimeText);
                // The decoded bytes are written into a pooled stream and rewound so MimeKit parses
                // from the start.
                using (MemoryStream stream = StreamManagerSingleton.Instance.GetStream("MimeParser"))
                {
                    stream.Write(mimeBytes, 0, mimeBytes.Length);
                    stream.Position = 0;
                    return MimeMessage.Load(stream);
                }
            }
            catch (Exception ex)
            {
                // Invalid base64 or unparsable MIME lands here, and the null return makes Extract
                // throw.
                logger.Error(ex, mime.Id);
                return null;
            }

        }
    }

}
