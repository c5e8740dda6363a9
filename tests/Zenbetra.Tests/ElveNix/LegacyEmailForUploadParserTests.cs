/*
 * Checks LegacyEmailForUploadParser, which gets attachment names and sizes rather than file bytes.
 * It verifies sizes, extensions, recipient and attachment counts, regex filters over body and file
 * names, and the hash.
 */
using System.Collections.Generic;
using System.Linq;
using ElveNix;
using ElveNix.IO;
using Xunit;

namespace Zenbetra.Tests.ElveNixParts
{
    public class LegacyEmailForUploadParserTests
    {
        [Fact]
        public void Parse_sizes_attachments_filters_and_hashes_the_upload()
        {
            var email = new LegacyEmailForUpload
            {
                MessageId = "<m2@corp.example>",
                Subject = "Claim",
                Body = "Claim CL-7 attached",
                HtmlBody = "<p>Claim</p>",
                Headers = new[] { "Subject: Claim" },
                Recipients = new List<Contact> { new Contact { Address = "a@corp.example" }, new Contact { Address = "b@corp.example" } },
                Attachments = new[] { new AttachmentForUpload { Id = "1", Name = "scan_CL-8.pdf", Size = 2500000 } },
            };
            var sync = Make.Sync(new ExtractorRegex
            {
                Id = "claims", Method = MethodType.regex, Scopes = Make.At(LocationType.body, LocationType.attachment_filename),
                Steps = new List<RegexStep> { new RegexStep { Regex = @"CL-\d+" } },
            });

            var parsed = new LegacyEmailForUploadParser(sync).Parse("up1", email);

            var attachment = parsed.Attachments.Single();
            // 2500000 bytes are expected as 2.5, a size in millions of bytes, and the extension
            // keeps its dot.
            Assert.Equal((2.5f, ".pdf"), (attachment.Size, attachment.Extension));
            Assert.Equal((2, 1), (parsed.RecipientsCount, parsed.AttachmentCount));
            // The filter reads both scopes: "CL-7" from the body, then "CL-8" from the attachment
            // file name, both lowercased.
            Assert.Equal(new[] { "cl-7", "cl-8" }, parsed.ReturnedRegexFilters["claims"]);
            Assert.EndsWith("-EmailHash_V1", parsed.EmailHash.Hash);
            Assert.Equal(0, parsed.ParsedHtmlBody.NumWords);
        }
    }
}
