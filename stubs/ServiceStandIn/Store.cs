// Stand-in for the remote service's storage: what the stand-in was sent, kept per user in
// memory and in <data folder>/state.json, plus the tenant files it reads (settings.json,
// rules.json), written with defaults when missing.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ServiceStandIn
{
    class UserState
    {
        public DateTime? LastEmailTimestamp;
        public string LastEmailMessageId;
        public DateTime? LastSearchTimestamp;
        public bool FinishedInitialSyncing;
        public DateTime? Onboarded;
        public Dictionary<string, int> BadEmails = new Dictionary<string, int>();
        public JObject LastCheckin;
        public JObject LastProgress;
        public Dictionary<string, JObject> Responses = new Dictionary<string, JObject>();
        public Dictionary<string, List<string>> AllowLists = new Dictionary<string, List<string>>();
        public List<string> YesAndAdd = new List<string>();
        public List<JObject> Metrics = new List<JObject>();
    }

    class StoredEmail
    {
        public int Number;
        public string Owner;
        public JObject Email;
        public DateTime Created;
        public DateTime Modified;
        public List<string> Feedback = new List<string>();
        public HashSet<int> ResolvedFilters = new HashSet<int>();
    }

    class State
    {
        public Dictionary<string, UserState> Users = new Dictionary<string, UserState>();
        public Dictionary<string, StoredEmail> Emails = new Dictionary<string, StoredEmail>();
        public int EmailCount;
        public int LogCount;
        public Dictionary<string, List<JObject>> AdGroups = new Dictionary<string, List<JObject>>();
    }

    class Store
    {
        public const string DefaultToken = "local-token";

        private readonly string _folder;
        public readonly object Lock = new object();
        public State State;

        public Store(string folder)
        {
            _folder = folder;
            string path = Path.Combine(folder, "state.json");
            State = File.Exists(path) ? JsonConvert.DeserializeObject<State>(File.ReadAllText(path)) : new State();
            WriteIfMissing("settings.json", new JObject
            {
                ["api_token"] = DefaultToken,
                ["internal_domains"] = new JArray(),
                ["blocked_extensions"] = new JArray("exe", "js", "vbs", "bat", "scr"),
                ["force_resync_users"] = new JArray(),
                // Per trigger action: the subject keywords that set it off (see Filters.cs).
                ["email_actions"] = new JObject
                {
                    ["send_compliance_alert"] = new JObject { ["keywords"] = new JArray(), ["forward_to"] = new JArray(), ["forward_subject"] = "Compliance alert" },
                    ["delete_email"] = new JObject { ["keywords"] = new JArray(), ["delete_method"] = "trash" },
                    ["report_phishing"] = new JObject { ["keywords"] = new JArray() },
                    ["block_all_external"] = new JObject { ["keywords"] = new JArray() },
                    ["label_alert"] = new JObject { ["keywords"] = new JArray() },
                },
                ["user_settings"] = new JObject
                {
                    ["has_guardian"] = true,
                    ["has_rb"] = true,
                    ["has_enforcer"] = false,
                    ["has_inbound_check"] = true,
                    ["has_defender_ribbon"] = true,
                    ["check_timeout"] = 5000,
                    ["is_allowed_to_sync"] = true,
                    ["sync_period"] = 90,
                    // The add-in's intervals: its settings check (which restarts the rules sync) every three hours,
                    // so the rules' sync_period (minutes) sets the rules sync in between; statistics hourly (ms); the
                    // auto-complete sync hourly (s); an offline spell of 5 minutes asks for a sync; the first status
                    // poll's error report after 30 s.
                    ["clean_up_interval"] = 10800000,
                    ["stats_log_interval"] = 3600000,
                    ["addin_auto_complete_synchronization_interval_in_seconds"] = 3600,
                    ["min_offline_period"] = 5,
                    ["first_poll_error_report_threshold_sec"] = 30,
                    ["status_poll_interval"] = 5000,
                    ["status_poller_threshold_base_size"] = 50,
                    ["status_poller_threshold_ratio"] = 2,
                    ["status_poll_item_lifetime"] = 600000,
                    ["ribbon_item_delete_method"] = "trash",
                    ["use_new_upload_queuing"] = true,
                    ["addin_sync_method"] = "auto",
                    ["attachment_options"] = new JObject { ["compression_depth"] = 2, ["folder_depth"] = 10, ["max_sub_files"] = 100, ["timeout"] = 5000 },
                    ["extractors"] = new JArray(new JObject { ["id"] = "sashimi", ["method"] = "sashimi", ["scopes"] = new JArray(), ["timeout_in_milliseconds"] = 5000 }),
                },
            });
            WriteIfMissing("rules.json", new JArray());
        }

        private void WriteIfMissing(string name, JToken content)
        {
            string path = Path.Combine(_folder, name);
            if (!File.Exists(path))
                File.WriteAllText(path, content.ToString());
        }

        /// <summary>The tenant's settings file, read on every use so it can be edited while running.</summary>
        public JObject Settings => JObject.Parse(File.ReadAllText(Path.Combine(_folder, "settings.json")));

        public JArray Rules => JArray.Parse(File.ReadAllText(Path.Combine(_folder, "rules.json")));

        public static string Domain(string address)
        {
            int at = (address ?? "").LastIndexOf('@');
            return at < 0 ? "" : address.Substring(at + 1).ToLowerInvariant();
        }

        /// <summary>The tenant's internal domains and the user's own.</summary>
        public List<string> InternalDomains(string username)
        {
            var domains = Settings["internal_domains"].Values<string>().Select(d => d.ToLowerInvariant()).ToList();
            string own = Domain(username);
            if (own != "" && !domains.Contains(own))
                domains.Add(own);
            return domains;
        }

        public UserState User(string username)
        {
            string key = (username ?? "").ToLowerInvariant();
            if (!State.Users.TryGetValue(key, out var user))
                State.Users[key] = user = new UserState();
            return user;
        }

        public void Save()
        {
            string path = Path.Combine(_folder, "state.json");
            File.WriteAllText(path + ".tmp", JsonConvert.SerializeObject(State));
            if (File.Exists(path))
                File.Delete(path);
            File.Move(path + ".tmp", path);
        }

        public void AppendLog(string name, string line)
        {
            File.AppendAllText(Path.Combine(_folder, name), line + "\n");
        }
    }
}
