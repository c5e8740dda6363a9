// Stand-in for the remote service's email filters: computes an email's status from the email
// stored by update_email, the tenant's settings and the user's allow-lists.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace ServiceStandIn
{
    static class Filters
    {
        /// <summary>Filter 1: recipients outside the internal domains; shows a warning panel.</summary>
        public const int ExternalRecipients = 1;

        /// <summary>Filter 2: an attachment with an extension the tenant blocks; blocks the email.</summary>
        public const int BlockedAttachment = 2;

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
