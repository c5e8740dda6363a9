/*
 * Carries a rule sync request as public fields on BaseModel; its rb_username, user_domain and
 * snapshot_timestamp keys match those of RequestRuleDifference.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.SyncDownRules
{
    [JsonObject]
    public class RuleSyncInput : BaseModel
    {
        [JsonProperty("cr_action")]
        public string CrAction;
        [JsonProperty("api_token")]
        public string ApiToken;
        [JsonProperty("username")]
        public string Username;
        [JsonProperty("rb_username")]
        public string RbUsername;
        [JsonProperty("user_domain")]
        public string UserDomain;
        /// <summary>
        /// DateTime is a value type, so a timestamp that is never set serializes as
        /// DateTime.MinValue, not null.
        /// </summary>
        [JsonProperty("snapshot_timestamp")]
        public DateTime SnapshotTimestamp;
        [JsonProperty("version")]
        public string Version;
        [JsonProperty("addin_version")]
        public string AddinVersion;
        [JsonProperty("machine_name")]
        public string MachineName;
        [JsonProperty("local_time")]
        public DateTime LocalTime;
    }
}
