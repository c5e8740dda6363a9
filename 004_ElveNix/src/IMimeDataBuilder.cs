/*
 * Accumulates the parts of an email through setters and then returns either an Email or a
 * LegacyEmailDataForUpload. Sender and recipients are taken from a whole MimeKit MimeMessage.
 * Headers can be set one by one or as a list, and attachments are added singly. SetIgnore takes no
 * argument and acts as a flag.
 */
using System;
using System.Collections.Generic;
using MimeKit;
using ElveNix.IO;

namespace ElveNix
{
    public interface IMimeDataBuilder
    {
        void SetMessageId(string messageId);

        void SetSender(MimeKit.MimeMessage mimeMessage);
        

        void SetRecipients(MimeKit.MimeMessage mimeMessage);

        void SetSubject(string subject);

        void SetTsEmailId(string tsEmailId);

        void SetTsTrackingId(string tsTrackingId);

        void SetReplyToId(string replyToId);

        void SetFolder(string folder);

        void SetTimestamp(DateTime timestamp);

        void SetRecallTime(DateTime recallTime);

        void SetBody(string body);

        void SetHTMLBody(string htmlBody);

        void SetIgnore();

        void SetAttachment(Attachment attachment);

        void SetHeader(string header);

        void SetHeaders(IEnumerable<string> headers);

        Email GetResult();

        LegacyEmailDataForUpload GetResultForUpload();
    }
}
