/*
 * Version 1 email hash: joins the values of eight headers, with cc and to addresses sorted, hashes
 * the text with SHA-256 over ASCII bytes and appends the version name. The result is 64 lowercase
 * hex digits plus "-EmailHash_V1". When none of the headers is present or all their values are
 * empty, the result is an empty string.
 */
using System.Collections.Generic;
using MimeKit;

namespace ElveNix.Crypto
{
    public class EmailHashV1 : EmailHash
    {
        public static string Name => "EmailHash_V1";

        public override string EmailHashName => Name;
        public override List<string> Headers => new List<string>
        {
            "cc",
            "date",
            "from",
            "message-id",
            "subject",
            "to",
            "x-originating-ip",
            "thread-index"
        };

        public override string InternalComputeHash(IDictionary<string, IList<string>> headers)
        {
            IDictionary<string, IList<string>> selectHeaders = this.SelectHeaders(headers);
            string headersStr = this.BuildHeadersString(selectHeaders);

            if (!string.IsNullOrEmpty(headersStr))
            {
                return this.CalculateHash(headersStr) + "-" + EmailHashName;
            }
            return string.Empty;
        }

        private string CalculateHash(string header)
        {
            IHash hash = new SHA256Hash();
            return hash.ComputeHash(header);
        }
    }
}
