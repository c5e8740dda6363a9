/*
 * Adds the rule-sync keys rb_username, user_domain and snapshot_timestamp to LegacyRequestModel;
 * RuleSyncInput carries the same keys on BaseModel.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.SyncDownRules
{
    public class RequestRuleDifference : LegacyRequestModel
    {
        [JsonProperty("rb_username")]
        public string RBUsername { get; set; }

        [JsonProperty("user_domain")]
        public string UserDomain { get; set; }

        [JsonProperty("snapshot_timestamp")]
        public DateTime SnapshotTimestamp { get; set; }
    }
}
