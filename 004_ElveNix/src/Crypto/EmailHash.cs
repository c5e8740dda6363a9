/*
 * Shared machinery for header-based email hashes. Each ComputeHash overload turns its input into a
 * case-insensitive map from header name to every value in arrival order, then passes that map to
 * the subclass's InternalComputeHash. Subclasses name the headers they use; SelectHeaders keeps
 * only those present, with cc and to addresses sorted, and BuildHeadersString joins the values
 * into the text to hash. Raw header text is parsed with MimeKit, and blank or unparsable text
 * yields an empty string.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MimeKit;
using System.Text.RegularExpressions;
using ElveNix.IO;

namespace ElveNix.Crypto
{
    public abstract class EmailHash : IEmailHash
    {
        private static string[] emailSeparator = new [] { ", " };
        /// <summary>
        /// The name is everything before the first colon and the value is the rest of that line, so
        /// "Subject: Hi" gives Subject and " Hi", which is trimmed later to Hi. Text without a
        /// colon does not match.
        /// </summary>
        private static string headerRegex = "^([^:]+):(.*)";

        public abstract string EmailHashName { get; }
        public abstract string InternalComputeHash(IDictionary<string, IList<string>> headers);
        public abstract List<string> Headers { get; }

        public List<string> HeadersToBeSorted => new List<string>{"cc", "to"};

        public string ComputeHash(string headers)
        {
            if (string.IsNullOrWhiteSpace(headers))
            {
                return string.Empty;
            }

            try
            {
                // The text is encoded with the platform default encoding and read from a pooled
                // stream so MimeKit can parse the header block.
                var bytes = Encoding.Default.GetBytes(headers);
                using var stream = StreamManagerSingleton.Instance.GetStream("EmailHashComputeHash", bytes, 0, bytes.Length);
                var msg = MimeMessage.Load(stream);
                return ComputeHash(msg.Headers);
            }
            catch
            {
                return string.Empty;
            }
        }

        public string ComputeHash(IEnumerable<string> headers)
        {
            IDictionary<string, IList<string>> extractedHeaders = ExtractHeaders(headers);
            return InternalComputeHash(extractedHeaders);
        }

        public string ComputeHash(IEnumerable<Header> headers)
        {
            IDictionary<string, IList<string>> extractedHeaders = ExtractMimeHeaders(headers);
            return InternalComputeHash(extractedHeaders);
        }

        protected string BuildHeadersString(IDictionary<string, IList<string>> headers)
        {
            StringBuilder builder = new StringBuilder();
            // Values are joined with no separators, within and across headers, and header names
            // are not included.
            foreach (var kv in headers)
            {
                builder.Append(string.Join(string.Empty, kv.Value));
            }

            return builder.ToString();
        }

        protected IList<string> SortValues(IList<string> values)
        {
            var newValues = new List<string>();
            foreach (var value in values)
            {
                // Splits only on a comma followed by a space, so "b@x, a@x" becomes "a@x, b@x",
                // ordered with the default string comparer.
                var emails = value.Split(emailSeparator, System.StringSplitOptions.RemoveEmptyEntries);
                newValues.Add(string.Join(emailSeparator.First(), emails.OrderBy(x => x)));
            }

            return newValues;
        }

        protected IDictionary<string, IList<string>> SelectHeaders(IDictionary<string, IList<string>> headers)
        {
            var requiredHeaders = new Dictionary<string, IList<string>>();
            // Walks the subclass list in its own order. The maps built here are case-insensitive,
            // so a "CC" header matches "cc".
            foreach (var header in this.Headers)
            {
                if (headers.ContainsKey(header))
                {
                    var headerValue = this.HeadersToBeSorted.Contains(header) ? SortValues(headers[header]) : headers[header];
                    requiredHeaders.Add(header, headerValue);
                }
            }
            return requiredHeaders;
        }

        private IDictionary<string, IList<string>> ExtractHeaders(IEnumerable<string> headers)
        {
            var headersDict = new Dictionary<string, IList<string>>(System.StringComparer.InvariantCultureIgnoreCase);
            foreach (var header in headers)
            {
                var match = Regex.Match(header, headerRegex);
                AddHeaders(match, headersDict);
            }
            return headersDict;
        }

        private IDictionary<string, IList<string>> ExtractMimeHeaders(IEnumerable<Header> headers)
        {
            var headersDict = new Dictionary<string, IList<string>>(System.StringComparer.InvariantCultureIgnoreCase);
            foreach (var header in headers)
            {
                if (headersDict.ContainsKey(header.Field) == false)
                {
                    headersDict.Add(header.Field, new List<string>{header.Value});
                }
                else
                {
                    headersDict[header.Field].Add(header.Value);
                }
            }
            return headersDict;
        }

        private void AddHeaders(Match match, Dictionary<string, IList<string>> headersDict)
        {
            // A failed match has length zero, so lines without a colon are skipped; a repeated
            // header name appends to the existing list.
            if (match.Length > 1)
            {
                var header = match.Groups[1].Value.Trim();
                var value = match.Groups[2].Value.Trim();
                if (!headersDict.ContainsKey(header))
                {
                    headersDict.Add(header, new List<string>{value});
                }
                else
                {
                    headersDict[header].Add(value);
                }
            }
        }
    }
}
