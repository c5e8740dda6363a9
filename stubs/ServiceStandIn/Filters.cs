// Stand-in for the remote service's email filters: computes an email's status from the email
// stored by update_email, the tenant's settings and the user's allow-lists.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace ServiceStandIn
{
    static class Filters
    {
        /// <summary>Filter 1: recipients outside the internal domains; shows a warning panel.</summary>
        public const int ExternalRecipients = 1;

        /// <summary>Filter 2: an attachment with an extension the tenant blocks; blocks the email.</summary>
        public const int BlockedAttachment = 2;

        // Filters 3 to 7: a keyword of the tenant's setting for the action (settings.json,
        // "email_actions") in the subject, as a word in any case.

        /// <summary>Filter 3: forwards the email to the tenant's compliance recipients.</summary>
        public const int ComplianceAlert = 3;

        /// <summary>Filter 4: deletes the prohibited email (the tenant's delete method).</summary>
        public const int Prohibited = 4;

        /// <summary>Filter 5: reports the email as phishing.</summary>
        public const int Phishing = 5;

        /// <summary>Filter 6: blocks the email when it goes outside the organisation.</summary>
        public const int BlockExternal = 6;

        /// <summary>Filter 7: labels the email.</summary>
        public const int Label = 7;

        /// <summary>
        /// "ignore" for an email the client marked ignored; "processed" when no filter fires;
        /// "resolved" when every trigger is resolved; else "failed" with the triggers.
        /// </summary>
        public static JObject Status(string id, StoredEmail stored, Store store)
        {
            var email = stored.Email;
            var triggers = new JArray();
            var external = External(store, stored.Owner ?? "", (email["recipients"] ?? new JArray()).Select(r => (string)r["address"]));
            if (external.Count > 0)
                triggers.Add(Trigger(stored, ExternalRecipients, string.Join(";", external), new JObject
                {
                    ["action"] = "show_warning_panel",
                    ["message"] = $"This email goes outside your organisation: {string.Join(", ", external)}",
                    ["warning_panel"] = new JObject
                    {
                        ["template_name"] = "external_recipients",
                        ["icon"] = new JObject { ["name"] = "warning" },
                        ["message_box"] = new JObject
                        {
                            ["title"] = "External recipients",
                            ["text"] = $"{external.Count} recipient(s) outside your organisation",
                            ["body"] = string.Join("\n", external),
                        },
                        ["buttons"] = new JArray(new JObject { ["caption"] = "OK", ["callback"] = "resolve", ["actions"] = new JArray() }),
                    },
                }));

            var attachments = (email["attachments"] ?? new JArray()).OfType<JObject>()
                .Where(a => Blocked(store, (string)a["extension"]))
                .Select(a => (string)a["name"])
                .ToList();
            if (attachments.Count > 0)
                triggers.Add(Trigger(stored, BlockedAttachment, (string)email["sender"]?["address"], new JObject
                {
                    ["action"] = "block",
                    ["message"] = $"Attachments of a blocked type: {string.Join(", ", attachments)}",
                }));

            string subject = (string)email["subject"] ?? "", sender = (string)email["sender"]?["address"];
            var actions = store.Settings["email_actions"] as JObject ?? new JObject();
            if (Setting(actions, "send_compliance_alert", subject) is JObject compliance)
                triggers.Add(Trigger(stored, ComplianceAlert, sender, new JObject
                {
                    ["action"] = "send_compliance_alert",
                    ["compliance"] = new JObject
                    {
                        ["forward_to"] = compliance["forward_to"] ?? new JArray(),
                        ["forward_subject"] = $"{(string)compliance["forward_subject"] ?? "Compliance alert"}: {subject}",
                        ["initial_message_forward"] = $"<p>The attached email from {sender} meets your organisation's compliance setting.</p>",
                        ["final_message_forward"] = "",
                    },
                }));
            if (Setting(actions, "delete_email", subject) is JObject prohibition)
                triggers.Add(Trigger(stored, Prohibited, sender, new JObject
                {
                    ["action"] = "delete_email",
                    ["delete_method"] = prohibition["delete_method"] ?? "trash",
                }));
            if (Setting(actions, "report_phishing", subject) != null)
                triggers.Add(Trigger(stored, Phishing, sender, new JObject { ["action"] = "report_phishing" }));
            if (external.Count > 0 && Setting(actions, "block_all_external", subject) != null)
                triggers.Add(Trigger(stored, BlockExternal, string.Join(";", external), new JObject { ["action"] = "block_all_external" }));
            if (Setting(actions, "label_alert", subject) != null)
                triggers.Add(Trigger(stored, Label, sender, new JObject { ["action"] = "label_alert" }));

            string status = (bool?)email["ignore"] == true ? "ignore"
                : triggers.Count == 0 ? "processed"
                : triggers.All(t => (bool)t["resolved"]) ? "resolved"
                : "failed";
            return new JObject
            {
                ["id"] = id,
                ["status"] = status,
                ["triggers"] = triggers,
                ["date_created"] = new DateTimeOffset(stored.Created),
                ["date_modified"] = new DateTimeOffset(stored.Modified),
            };
        }

        /// <summary>The addresses, in lower case, outside the owner's internal domains and allow-lists.</summary>
        public static List<string> External(Store store, string owner, IEnumerable<string> addresses)
        {
            var internalDomains = new HashSet<string>(store.InternalDomains(owner));
            var user = store.User(owner);
            var allowed = new HashSet<string>(user.AllowLists.Values.SelectMany(l => l).Concat(user.YesAndAdd));
            return addresses.Select(a => (a ?? "").ToLowerInvariant())
                .Where(a => a.Contains("@") && !internalDomains.Contains(a.Substring(a.LastIndexOf('@') + 1)) && !allowed.Contains(a))
                .ToList();
        }

        /// <summary>Whether the tenant blocks attachments of this extension (given with or without its dot).</summary>
        public static bool Blocked(Store store, string extension) =>
            store.Settings["blocked_extensions"].Values<string>().Any(e => string.Equals(e.TrimStart('.'), (extension ?? "").TrimStart('.'), StringComparison.OrdinalIgnoreCase));

        /// <summary>The tenant's setting for the action when the subject holds one of its keywords, else null.</summary>
        private static JObject Setting(JObject actions, string action, string subject) =>
            actions[action] is JObject setting && (setting["keywords"] ?? new JArray()).Values<string>()
                .Any(k => Regex.IsMatch(subject, $@"\b{Regex.Escape(k)}\b", RegexOptions.IgnoreCase)) ? setting : null;

        private static JObject Trigger(StoredEmail stored, int filterId, string address, JObject action) => new JObject
        {
            ["address"] = address,
            ["filter_id"] = filterId,
            // One log id per email and filter.
            ["log_id"] = stored.Number * 100 + filterId,
            ["resolved"] = stored.ResolvedFilters.Contains(filterId),
            ["actions"] = new JArray(action),
        };
    }
}
