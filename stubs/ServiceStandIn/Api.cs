// Stand-in for the Zenbetra API service: the endpoints the add-in's ApiClient calls, each
// computing its answer from the request and from what the stand-in stored (Store.cs).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServiceStandIn
{
    partial class Server
    {
        private Lazy<Store> _store;

        private Store Store => LazyInitializer.EnsureInitialized(ref _store, () => new Lazy<Store>(() => new Store(DataFolder))).Value;

        partial void HandleApi(string method, string path, NameValueCollection query, NameValueCollection headers, string body, ref int status, ref string reply)
        {
            if (method == "GET" && path == "/")
            {
                status = 200;
                reply = "";
                return;
            }

            JObject request = method == "POST" ? JObject.Parse(body) : new JObject();
            // Legacy bodies carry api_token and username; the Scribe and telemetry calls only
            // carry the client's identity headers.
            string token = (string)request["api_token"] ?? headers["X-Api-Token"];
            string username = ((string)request["username"] ?? headers["X-Username"] ?? "").ToLowerInvariant();

            JObject answer;
            lock (Store.Lock)
            {
                if (token != (string)Store.Settings["api_token"])
                {
                    status = 401;
                    reply = Json(new JObject { ["synccode"] = 1, ["code"] = "INVALID_TOKEN", ["message"] = "The api token is not valid." });
                    return;
                }

                switch (method + " " + path)
                {
                    case "POST /core_api/v1/synced_user_checkin": answer = Checkin(username, request); break;
                    case "POST /api_external/get_last_sync": answer = LastSync(username); break;
                    case "POST /core_api/v1/update_email": answer = UpdateEmail(username, request); break;
                    case "POST /api_external/sync_progress": answer = SyncProgress(username, request); break;
                    case "POST /api_external/sync_down_rules": answer = SyncDownRules(username, request); break;
                    case "POST /api_external/user_response": answer = UserResponse(username, request); break;
                    case "POST /api_external/check_email": answer = CheckEmail(username, request); break;
                    case "GET /scribe/v1/emails/status": answer = EmailStatus(query.GetValues("email_id") ?? new string[0]); break;
                    case "POST /scribe/v1/emails/feedback": answer = Feedback(request, ref status); break;
                    case "POST /telemetry/v1/addin_log": answer = AddinLog(request); break;
                    case "POST /telemetry/v1/metrics": answer = Metrics(username, request); break;
                    case "POST /api_external/get_ad_sync": answer = AdSync(username); break;
                    case "POST /api_external/update_ad_groups": answer = UpdateAdGroups(username, request); break;
                    default: return;
                }
                Store.Save();
            }
            if (status == 404)
                status = 200;
            reply = Json(answer);
        }

        private static string Json(JToken token) => token.ToString(Formatting.None);

        /// <summary>The tenant's user settings, with the values that depend on this user.</summary>
        private JObject Checkin(string username, JObject request)
        {
            var settings = Store.Settings;
            var user = Store.User(username);
            user.LastCheckin = request;
            var answer = (JObject)settings["user_settings"].DeepClone();
            answer["synccode"] = 0;
            answer["internal_domains"] = new JArray(Store.InternalDomains(username));
            answer["has_finished_initial_syncing"] = user.FinishedInitialSyncing;
            // The user is onboarded at their first check-in.
            answer["onboarding_start_date"] = user.Onboarded ?? (user.Onboarded = DateTime.Now);
            // The Sashimi service is this same stand-in, unless the tenant's settings name another.
            answer["SashimiHost"] = answer["SashimiHost"] ?? _listener.Prefixes.First();
            // Mail older than the cached months and days is out of reach of the sync; with no
            // cache window the tenant's sync period applies.
            DateTime localTime = (DateTime?)request["local_time"] ?? DateTime.Now;
            int months = (int?)request["months_cached"] ?? 0, days = (int?)request["days_cached"] ?? 0;
            answer["sync_cutoff_date"] = months == 0 && days == 0
                ? localTime.AddDays(-((int?)answer["sync_period"] ?? 0))
                : localTime.AddMonths(-months).AddDays(-days);
            return answer;
        }

        private bool MustResync(string username) =>
            Store.Settings["force_resync_users"].Values<string>().Any(u => string.Equals(u, username, StringComparison.OrdinalIgnoreCase));

        /// <summary>The newest email of the user's last non-manual upload; none yet gives an old timestamp.</summary>
        private JObject LastSync(string username)
        {
            var user = Store.User(username);
            return new JObject
            {
                ["synccode"] = 0,
                ["timestamp"] = user.LastEmailTimestamp ?? new DateTime(2000, 1, 1),
                ["message_id"] = user.LastEmailMessageId ?? "",
                ["sync_cache"] = null,
                ["force_resync"] = MustResync(username),
            };
        }

        private static string Gunzip(string base64)
        {
            var output = new MemoryStream();
            using (var gzip = new GZipStream(new MemoryStream(Convert.FromBase64String(base64)), CompressionMode.Decompress))
            {
                try
                {
                    gzip.CopyTo(output);
                }
                catch (InvalidDataException) when (output.Length > 0)
                {
                    // The client pads the gzip data with zero bytes after its end.
                }
            }
            return Encoding.UTF8.GetString(output.ToArray());
        }

        /// <summary>
        /// Stores the uploaded emails by email_id, moves the user's last-sync point forward unless
        /// the upload is manual, and adds up the counts of emails left out.
        /// </summary>
        private JObject UpdateEmail(string username, JObject request)
        {
            var user = Store.User(username);
            var emails = string.IsNullOrEmpty((string)request["emails"])
                ? new JArray()
                : JArray.Parse(Gunzip((string)request["emails"]));
            int uploadCount = (int?)request["upload_count"] ?? 0;
            if (emails.Count != uploadCount)
                return new JObject { ["synccode"] = 2, ["message"] = $"upload_count {uploadCount} but {emails.Count} emails" };

            DateTime now = DateTime.Now;
            foreach (JObject email in emails)
            {
                string id = (string)email["email_id"] ?? (string)email["TS_tracking_ID"];
                if (string.IsNullOrEmpty(id))
                    continue;
                if (!Store.State.Emails.TryGetValue(id, out var stored))
                    Store.State.Emails[id] = stored = new StoredEmail { Number = ++Store.State.EmailCount, Created = now };
                stored.Owner = username;
                stored.Email = email;
                stored.Modified = now;
            }

            var lastEmail = request["last_email"] as JObject;
            if (!((bool?)request["is_manual_upload"] ?? false) && lastEmail != null)
            {
                var timestamp = (DateTime?)lastEmail["timestamp"];
                if (timestamp != null && (user.LastEmailTimestamp == null || timestamp >= user.LastEmailTimestamp))
                {
                    user.LastEmailTimestamp = timestamp;
                    user.LastEmailMessageId = (string)lastEmail["message_id"];
                }
            }
            if (request["last_search_timestamp"] != null)
                user.LastSearchTimestamp = (DateTime?)request["last_search_timestamp"];
            if (request["bad_emails"] is JObject bad)
                foreach (var count in bad.Properties())
                    user.BadEmails[count.Name] = (user.BadEmails.TryGetValue(count.Name, out int n) ? n : 0) + ((int?)count.Value ?? 0);
            if ((bool?)request["no_more_to_sync"] ?? false)
                user.FinishedInitialSyncing = true;

            int stored_ = Store.State.Emails.Values.Count(e => e.Owner == username);
            return new JObject
            {
                // 4 asks the client to start its sync again.
                ["synccode"] = MustResync(username) ? 4 : 0,
                // How much of the user's mail the service has seen: one point per stored email, at most 100.
                ["user_confidence"] = Math.Min(100, stored_),
                ["has_ai"] = (bool?)Store.Settings["user_settings"]["is_allowed_to_sync"] ?? false,
            };
        }

        private JObject SyncProgress(string username, JObject request)
        {
            Store.User(username).LastProgress = request;
            return new JObject { ["synccode"] = 0 };
        }

        /// <summary>
        /// The ids of the rules valid now for this user, and the rules changed since the client's
        /// snapshot. A rule in rules.json is an API rule plus "modified", "deleted" and "users"
        /// (addresses or domains it is for; none: everyone).
        /// </summary>
        private JObject SyncDownRules(string username, JObject request)
        {
            DateTime snapshot = (DateTime?)request["snapshot_timestamp"] ?? DateTime.MinValue;
            var valid = Store.Rules.OfType<JObject>()
                .Where(r => !((bool?)r["deleted"] ?? false))
                .Where(r => r["users"] == null || !r["users"].Any() || r["users"].Values<string>().Any(u =>
                    string.Equals(u, username, StringComparison.OrdinalIgnoreCase) || string.Equals(u, Store.Domain(username), StringComparison.OrdinalIgnoreCase)))
                .ToList();
            var updates = new JArray();
            foreach (var rule in valid.Where(r => (DateTime?)r["modified"] > snapshot))
            {
                var copy = (JObject)rule.DeepClone();
                copy.Remove("modified");
                copy.Remove("deleted");
                copy.Remove("users");
                updates.Add(copy);
            }
            return new JObject
            {
                ["synccode"] = 0,
                ["snapshot_timestamp"] = DateTime.Now,
                ["sync_period"] = Store.Settings["user_settings"]["sync_period"],
                ["rule_ids"] = new JArray(valid.Select(r => (int)r["rule_id"])),
                ["rule_updates"] = updates,
            };
        }

        /// <summary>Keeps each answer by its log id; addresses the user allowed go to the user's allow-lists.</summary>
        private JObject UserResponse(string username, JObject request)
        {
            var user = Store.User(username);
            foreach (JObject response in request["responses"] ?? new JArray())
                user.Responses[(string)response["log_id"]] = response;
            if (request["add_email"] is JObject addEmail)
                foreach (var list in addEmail.Properties())
                {
                    if (!user.AllowLists.TryGetValue(list.Name, out var addresses))
                        user.AllowLists[list.Name] = addresses = new List<string>();
                    addresses.AddRange(list.Value.Values<string>().Select(a => a.ToLowerInvariant()).Where(a => !addresses.Contains(a)));
                }
            foreach (var address in (request["yes_and_add_response"] ?? new JArray()).Values<string>())
                if (!user.YesAndAdd.Contains(address.ToLowerInvariant()))
                    user.YesAndAdd.Add(address.ToLowerInvariant());
            return new JObject { ["synccode"] = 0 };
        }

        /// <summary>
        /// Checks an email before it is sent (json_comp: the email as the add-in parsed it, gzipped).
        /// One response per finding, each under a new log id that user_response answers: each rule
        /// the add-in found met and whose recipients trigger the recipients meet (with the rule's "message" in rules.json, an
        /// empty one tracking the mail silently, and its "compliance_alert_data", the alerts the add-in sends: forward_to,
        /// forward_subject, email_on_no, only_email_on_request, initial_message_forward, final_message_forward), the recipients outside the internal domains and the allow-lists
        /// (which the user may add to them), attachments of a blocked type.
        /// </summary>
        private JObject CheckEmail(string username, JObject request)
        {
            var email = JObject.Parse(Gunzip((string)request["json_comp"]));
            var responses = new JArray();
            var rules = Store.Rules.OfType<JObject>().ToList();
            foreach (int id in (email["rules"] ?? new JArray()).Select(r => (int)r["rule_id"]))
            {
                var rule = rules.FirstOrDefault(r => (int)r["rule_id"] == id);
                if (rule != null && RecipientsMet(rule, email))
                {
                    var response = CheckResponse("rule_builder", "rule_builder", (string)rule["message"] ?? $"This email meets rule {id} of your organisation.");
                    response["compliance_alert_data"] = rule["compliance_alert_data"] ?? new JArray();
                    responses.Add(response);
                }
            }
            var external = Filters.External(Store, username, (email["recipients"] ?? new JArray()).Select(r => (string)r["address"]));
            if (external.Count > 0)
            {
                var response = CheckResponse("guardian", "warning", $"This email goes outside your organisation: {string.Join(", ", external)}. Send it anyway?");
                response["yes_and_add"] = new JArray(external);
                responses.Add(response);
            }
            var blocked = (email["attachments"] ?? new JArray()).Select(a => (string)a["name"] ?? "").Where(n => Filters.Blocked(Store, Path.GetExtension(n))).ToList();
            if (blocked.Count > 0)
                responses.Add(CheckResponse("enforcer", "Block", $"Attachments of a blocked type: {string.Join(", ", blocked)}"));
            return new JObject
            {
                ["synccode"] = 0,
                ["responses"] = responses,
                ["timings"] = new JObject { ["request_id"] = Guid.NewGuid().ToString("N") },
            };
        }

        /// <summary>
        /// The add-in leaves a rule's recipients trigger to the service: it is met when an address the add-in
        /// listed for the rules (rb_recipients, the members of the distribution lists it expanded among them) is
        /// one of the trigger's emails or in one of its domains.
        /// </summary>
        private static bool RecipientsMet(JObject rule, JObject email)
        {
            var trigger = rule["triggers"]?["recipients"];
            if (!((bool?)trigger?["activated"] ?? false))
                return true;
            var named = (trigger["recipients"] ?? new JArray()).SelectMany(r => (r["emails"] ?? new JArray()).Concat(r["domains"] ?? new JArray()))
                .Select(a => ((string)a).ToLowerInvariant()).ToList();
            return (email["rb_recipients"] ?? new JArray()).Values<string>().Any(a => named.Contains(a.ToLowerInvariant()) || named.Contains(Store.Domain(a)));
        }

        private JObject CheckResponse(string product, string action, string message) => new JObject
        {
            ["product"] = product,
            ["action"] = action,
            ["message"] = message,
            ["more_details"] = "",
            ["log_id"] = ++Store.State.LogCount,
        };

        private JObject EmailStatus(string[] ids)
        {
            var statuses = new JArray();
            foreach (string id in ids)
                statuses.Add(Store.State.Emails.TryGetValue(id, out var stored)
                    ? Filters.Status(id, stored, Store)
                    : new JObject { ["id"] = id, ["status"] = "not_found" });
            return new JObject { ["emails"] = statuses };
        }

        /// <summary>
        /// Records what the user did with each email; an expanded warning panel resolves the
        /// warnings. Any unknown email id refuses the whole request with EMAIL_NOT_FOUND.
        /// </summary>
        private JObject Feedback(JObject request, ref int status)
        {
            var updates = (request["email_updates"] ?? new JArray()).OfType<JObject>().ToList();
            if (updates.Count == 0)
            {
                status = 400;
                return new JObject { ["code"] = "NO_EMAIL_UPDATES", ["message"] = "The request names no email." };
            }
            foreach (var update in updates)
            {
                string id = (string)update["email_id"];
                if (id == null || !Store.State.Emails.ContainsKey(id))
                {
                    status = 400;
                    return new JObject { ["code"] = "EMAIL_NOT_FOUND", ["message"] = $"No email with id '{id}'." };
                }
            }
            foreach (var update in updates)
            {
                var stored = Store.State.Emails[(string)update["email_id"]];
                string feedback = (string)update["feedback"];
                stored.Feedback.Add(feedback);
                stored.Modified = DateTime.Now;
                if (feedback == "expanded")
                    stored.ResolvedFilters.Add(Filters.ExternalRecipients);
            }
            return new JObject();
        }

        private JObject AddinLog(JObject request)
        {
            request["received"] = DateTime.Now;
            Store.AppendLog("addin_log.jsonl", Json(request));
            return new JObject();
        }

        /// <summary>Keeps each metric tree the user posts; their number is the user's metric count.</summary>
        private JObject Metrics(string username, JObject request)
        {
            request["received"] = DateTime.Now;
            Store.User(username).Metrics.Add(request);
            return new JObject();
        }

        /// <summary>
        /// The directory groups stored for the user's domain: those known by address in ad_groups,
        /// those known by a wildcard name in ad_groups_by_name, each with the members that its last
        /// update added and removed.
        /// </summary>
        private JObject AdSync(string username)
        {
            var groups = Store.State.AdGroups.TryGetValue(Store.Domain(username), out var stored) ? stored : new List<JObject>();
            Func<JObject, JObject> entry = g => new JObject
            {
                ["group_id"] = g["group_id"],
                ["ad_address"] = (string)g["wildcard_name"] ?? g["ad_address"],
                ["last_updated"] = g["last_updated"],
                ["additions"] = g["additions"],
                ["deletions"] = g["deletions"],
            };
            return new JObject
            {
                ["synccode"] = 0,
                ["ad_groups"] = new JArray(groups.Where(g => (string)g["wildcard_name"] == null).Select(entry)),
                ["ad_groups_by_name"] = new JArray(groups.Where(g => (string)g["wildcard_name"] != null).Select(entry)),
            };
        }

        /// <summary>
        /// Stores the groups the client read from the directory for the user's domain, by group id
        /// (a new group gets the next id), with the members added and removed since the last update.
        /// </summary>
        private JObject UpdateAdGroups(string username, JObject request)
        {
            string domain = Store.Domain(username);
            if (!Store.State.AdGroups.TryGetValue(domain, out var groups))
                Store.State.AdGroups[domain] = groups = new List<JObject>();
            foreach (JObject update in request["ad_updates"] ?? new JArray())
            {
                var old = groups.FirstOrDefault(g => (int)g["group_id"] == ((int?)update["group_id"] ?? 0));
                var before = old?["emails"].Select(e => (string)e["email_address"]).ToList() ?? new List<string>();
                var after = (update["emails"] ?? new JArray()).Select(e => (string)e["email_address"]).ToList();
                var group = (JObject)update.DeepClone();
                group["group_id"] = old?["group_id"] ?? groups.Select(g => (int)g["group_id"]).DefaultIfEmpty(0).Max() + 1;
                group["last_updated"] = request["last_updated"] ?? DateTime.Now;
                group["additions"] = new JArray(after.Except(before, StringComparer.OrdinalIgnoreCase));
                group["deletions"] = new JArray(before.Except(after, StringComparer.OrdinalIgnoreCase));
                if (old != null)
                    groups.Remove(old);
                groups.Add(group);
            }
            return new JObject { ["synccode"] = 0 };
        }
    }
}
