/*
 * Runs EmailParser and AttachmentParser over e-mails built in memory and checks the parsed result.
 * That covers the attachment tree with its types, regex matches and hashes, regex filters on the
 * new part of the body, and subject words. It also covers the e-mail hash, limits on archive depth
 * and entry count, and features fetched from the service at StandInService.Url.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using ElveNix;
using ElveNix.IO;
using Xunit;

namespace Zenbetra.Tests.ElveNixParts
{
    public class EmailParserTests
    {
        [Fact]
        public void Parse_builds_the_attachment_tree_texts_filters_and_hash()
        {
            var notes = Make.Utf8("code ABC-42");
            var email = new Email
            {
                MessageId = "<m1@corp.example>",
                Subject = "Quarterly report",
                Body = "Please pay INV-123 today.\nFrom: old@corp.example\nSent: Monday\nEarlier INV-999",
                HtmlBody = "<p>Please pay</p>",
                Headers = new[] { "From: a@corp.example", "To: c@corp.example, b@corp.example", "Subject: Quarterly report" },
                Recipients = new List<Contact> { new Contact { Address = "c@corp.example" } },
                Attachments = new[] { Make.File("notes.txt", notes), Make.File("pack.zip", Make.Zip(("docs/inner.txt", "code ABC-77"))) },
            };
            // Matches are expected in lower case, with Make.Sync setting LowercaseRegex. The codes
            // filter runs on attachment content, including files inside the zip.
            var sync = Make.Sync(Make.Regex("codes", LocationType.attachment_content, @"ABC-\d+"), Make.Regex("inv", LocationType.new_body, @"INV-\d+"));

            ParsedEmail parsed = new EmailParser(sync).Parse(email);

            // Only the two top-level attachments count, not the file inside the zip.
            // RecipientsCount follows the Recipients list, not the two addresses in the To header.
            Assert.Equal(2, parsed.AttachmentsCount);
            Assert.Equal(1, parsed.RecipientsCount);
            var txt = parsed.Attachments.Single(a => a.Name == "notes.txt");
            Assert.Equal(("txt", "txt"), (txt.SuggestedExtension, txt.IdentifiedExtension));
            Assert.Equal("abc-42", txt.ExtractedData.OfType<ExtractedDataRegex>().Single().Matches.Single().Match);
            // The SHA-256 metadata is lowercase hex of the attachment's raw bytes.
            string sha = BitConverter.ToString(SHA256.Create().ComputeHash(notes)).Replace("-", "").ToLowerInvariant();
            Assert.Equal(sha, txt.MetaData.Single(m => m.Name == "SHA-256").Value);
            var zip = parsed.Attachments.Single(a => a.Name == "pack.zip");
            Assert.Equal("zip", zip.IdentifiedExtension);
            var inner = Assert.Single(zip.Children);
            // The zip entry docs/inner.txt becomes a child named without its folder path.
            Assert.Equal("inner.txt", inner.Name);
            Assert.Equal("abc-77", inner.ExtractedData.OfType<ExtractedDataRegex>().Single().Matches.Single().Match);
            // Only the new part of the body, above the quoted reply, feeds the new_body filter.
            Assert.Equal(new[] { "inv-123" }, parsed.ReturnedRegexFilters["inv"]);
            // Subject words come back lowercased.
            Assert.Equal(new[] { "quarterly", "report" }, parsed.SubjectWords);
            Assert.NotNull(parsed.ParsedSubject);
            Assert.NotNull(parsed.ParsedHtmlBody);
            Assert.EndsWith("-EmailHash_V1", parsed.EmailHash.Hash);
        }

        [Fact]
        public void Attachment_tree_stops_at_compression_depth_and_archives_at_max_sub_files()
        {
            // With CompressionDepth 1, level1.zip is listed under nested.zip but nothing inside it
            // is. With MaxSubFiles 2, only two of full.zip's three entries become children, and
            // zip_limit_reached is set.
            var sync = Make.Sync(Make.MetaData("m"));
            sync.Options.CompressionDepth = 1;
            sync.Options.MaxSubFiles = 2;
            var level2 = Make.Zip(("deep.txt", "x"));
            var nested = Make.Zip(("level1.zip", Make.Zip(("level2.zip", level2))));
            var full = Make.Zip(("a.txt", "a"), ("b.txt", "b"), ("c.txt", "c"));

            var parsed = new AttachmentParser(sync).Parse(new[] { Make.File("nested.zip", nested), Make.File("full.zip", full) }).ToList();

            var level1 = Assert.Single(parsed[0].Children);
            Assert.Equal("level1.zip", level1.Name);
            Assert.Empty(level1.Children);
            Assert.Equal(2, parsed[1].Children.Count);
            Assert.Equal(FoundationCode.zip_limit_reached, parsed[1].FoundationCode);
        }

        [Fact]
        public void Sashimi_features_come_from_the_service_for_a_sashimi_extractor()
        {
            // Features listed in include mode come back in that order: two recipients and one URL
            // in the body.
            var sync = Make.Sync(new ExtractorSashimi { Id = "s", Method = MethodType.sashimi, Scopes = Make.At(LocationType.email), FeaturesMode = FeaturesModeType.include, Features = new List<string> { "recipient_count", "url_count" } });
            sync.SashimiHost = StandInService.Url;
            var email = new Email
            {
                Body = "see http://a.example/x",
                Sender = new Sender { Address = "me@corp.example" },
                Recipients = new List<Contact> { new Contact { Address = "x@corp.example" }, new Contact { Address = "y@other.example" } },
            };

            var parsed = new EmailParser(sync).Parse(email);

            var features = parsed.ExtractedData.OfType<ExtractedDataSashimi>().Single().Features;
            Assert.Equal(new[] { "recipient_count=2", "url_count=1" }, features.Select(f => f.Name + "=" + f.Value));
        }
    }
}
