// Stand-in for the Sashimi service: the links of an HTML body, and features computed from a
// whole email, each worked out from what was sent.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace ServiceStandIn
{
    partial class Server
    {
        private static readonly Regex Anchor = new Regex(@"<a\b([^>]*)>(.*?)</a\s*>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex Href = new Regex(@"\bhref\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase);
        private static readonly Regex TextAttribute = new Regex(@"\b(?:title|alt)\s*=\s*(?:""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase);
        private static readonly Regex Tag = new Regex(@"<[^>]*>");
        private static readonly Regex Url = new Regex(@"https?://[^\s""'<>]+", RegexOptions.IgnoreCase);
        private static readonly Regex Word = new Regex(@"\w(?<!\d)[\w'-]*");

        partial void HandleSashimi(string path, string body, ref int status, ref string reply)
        {
            JObject request = JObject.Parse(body);
            switch (path)
            {
                case "/sashimi/v1/plain_and_html": reply = Json(new JObject { ["urls"] = Links((string)request["html"] ?? "") }); break;
                case "/sashimi/v1/full_email": reply = Json(new JObject { ["features"] = Features(request) }); break;
                default: return;
            }
            status = 200;
        }

        /// <summary>One entry per &lt;a&gt; with an href, in document order.</summary>
        private static JArray Links(string html)
        {
            var urls = new JArray();
            foreach (Match a in Anchor.Matches(html))
            {
                Match href = Href.Match(a.Groups[1].Value);
                if (!href.Success)
                    continue;
                string inner = a.Groups[2].Value;
                string visible = Text(inner);
                // all_text adds the title and alt texts of the tag and of what it holds.
                var extra = TextAttribute.Matches(a.Groups[1].Value + " " + inner).Cast<Match>()
                    .Select(m => WebUtility.HtmlDecode(m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value));
                urls.Add(new JObject
                {
                    ["visible_text"] = visible,
                    ["all_text"] = string.Join(" ", new[] { visible }.Concat(extra).Where(t => t.Length > 0)),
                    ["html_content"] = inner,
                    ["href"] = WebUtility.HtmlDecode(href.Groups[1].Success ? href.Groups[1].Value : href.Groups[2].Success ? href.Groups[2].Value : href.Groups[3].Value),
                });
            }
            return urls;
        }

        private static string Text(string html) =>
            Regex.Replace(WebUtility.HtmlDecode(Tag.Replace(html, " ")), @"\s+", " ").Trim();

        /// <summary>
        /// Counts taken from the email; features_mode "include" keeps only the named features,
        /// "exclude" drops them, anything else keeps all.
        /// </summary>
        private static JArray Features(JObject request)
        {
            var email = request["email"] as JObject ?? new JObject();
            string plain = (string)email["body"] ?? "";
            string html = (string)email["html_body"] ?? "";
            string senderDomain = Domain((string)email["sender"]?["address"]);
            var recipients = (email["recipients"] as JArray ?? new JArray()).Select(r => (string)r["address"]).ToList();

            var features = new Dictionary<string, object>
            {
                ["recipient_count"] = recipients.Count,
                ["external_recipient_count"] = recipients.Count(r => !string.Equals(Domain(r), senderDomain, StringComparison.OrdinalIgnoreCase)),
                ["attachment_count"] = (email["attachments"] as JArray)?.Count ?? 0,
                ["subject_length"] = ((string)email["subject"] ?? "").Length,
                ["body_word_count"] = Word.Matches(plain).Count,
                ["url_count"] = Url.Matches(plain).Cast<Match>().Select(m => m.Value)
                    .Union(Links(html).Select(l => (string)l["href"]).Where(h => Url.IsMatch(h))).Count(),
                ["sender_domain"] = senderDomain,
            };

            string mode = ((string)request["features_mode"] ?? "").ToLowerInvariant();
            var named = new HashSet<string>((request["features"] as JArray ?? new JArray()).Values<string>());
            var result = new JArray();
            foreach (var feature in features)
            {
                if ((mode == "include" && !named.Contains(feature.Key)) || (mode == "exclude" && named.Contains(feature.Key)))
                    continue;
                result.Add(new JObject { ["name"] = feature.Key, ["value"] = Convert.ToString(feature.Value) });
            }
            return result;
        }

        private static string Domain(string address)
        {
            int at = address?.LastIndexOf('@') ?? -1;
            return at < 0 ? "" : address.Substring(at + 1).ToLowerInvariant();
        }
    }
}
