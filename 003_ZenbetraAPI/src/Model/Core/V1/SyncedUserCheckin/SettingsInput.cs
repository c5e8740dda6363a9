/*
 * Sends a settings check-in as settable properties. Some C# names differ from their keys; for
 * example, Action is written as cr_action and Token as api_token.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.SyncedUserCheckin
{
    [JsonObject]
    public class SettingsInput : BaseModel
    {
        [JsonProperty("cr_action")]
        public string Action { get; set; }

        [JsonProperty("api_token")]
        public string Token { get; set; }

        [JsonProperty("username")]
        public string UserName { get; set; }

        [JsonProperty("version")]
        public string Version { get; set; }

        [JsonProperty("server_version")]
        public string ServerVersion { get; set; }

        [JsonProperty("machine_name")]
        public string MachineName { get; set; }

        [JsonProperty("local_time")]
        public DateTime LocalTime { get; set; }

        /// <summary>
        /// ConnectionType is an int code, and DaysCached and MonthsCached are separate ints; all
        /// three serialize as 0 if unset.
        /// </summary>
        [JsonProperty("connection_type")]
        public int ConnectionType { get; set; }

        [JsonProperty("days_cached")]
        public int DaysCached { get; set; }

        [JsonProperty("months_cached")]
        public int MonthsCached { get; set; }

        [JsonProperty("outlook_version")]
        public string OutlookVersion { get; set; }

        /// <summary>
        /// Peers starts empty, so an unset list goes out as [] rather than null.
        /// </summary>
        [JsonProperty("peers")]
        public List<string> Peers { get; set; } = new List<string>();
    }
}
