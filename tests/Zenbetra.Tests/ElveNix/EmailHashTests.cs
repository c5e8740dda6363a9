/*
 * Checks EmailHashParser. The hash is SHA-256 over the From value, the Subject value and the
 * recipients sorted and joined with ", ", written as lowercase hex plus "-EmailHash_V1". The
 * header order does not matter, and blank text or text with no listed header gives an empty hash.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using ElveNix;
using Xunit;

namespace Zenbetra.Tests.ElveNixParts
{
    public class EmailHashTests
    {
        private static readonly string Expected =
            BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes("a@x.example" + "Hi" + "b@x.example, c@x.example")))
                .Replace("-", "").ToLowerInvariant() + "-EmailHash_V1";

        [Fact]
        public void Hash_of_header_lines_takes_the_listed_headers_in_order_with_sorted_recipients()
        {
            // To comes first and X-Other is ignored, yet the expected input begins with From, and
            // the recipients c, b come out as b, c.
            var hash = new EmailHashParser().Parse(new[] { "To: c@x.example, b@x.example", "X-Other: z", "Subject: Hi", "From: a@x.example" });

            Assert.Equal(Expected, hash.Hash);
            Assert.Equal("EmailHash_V1", hash.Version);
        }

        [Fact]
        public void Hash_of_raw_header_text_matches_the_hash_of_its_lines()
        {
            var hash = new EmailHashParser().Parse("From: a@x.example\r\nTo: c@x.example, b@x.example\r\nSubject: Hi\r\nX-Other: z\r\n\r\n");

            Assert.Equal(Expected, hash.Hash);
        }

        [Theory]
        [InlineData("X-Other: z\r\n\r\n")]
        [InlineData("  ")]
        public void No_listed_header_or_blank_text_gives_no_hash(string headers)
        {
            Assert.Equal("", new EmailHashParser().Parse(headers).Hash);
        }
    }
}
