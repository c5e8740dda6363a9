/*
 * Holds the request for the last sync date as settable properties, each written under its
 * JsonProperty key.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.GetLastSync
{
    [JsonObject]
    public class LastSyncDateInput: BaseModel
    {
        [JsonProperty("cr_action")]
        public string CrAction { get; set; }

        [JsonProperty("api_token")]
        public string ApiToken { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("user_domain")]
        public string UserDomain { get; set; }

        [JsonProperty("version")]
        public string Version { get; set; }

        /// <summary>
        /// version and addin_version are separate keys with separate values, and both are sent.
        /// </summary>
        [JsonProperty("addin_version")]
        public string AddinVersion { get; set; }

        /// <summary>
        /// JustOpened and ShowSignature are plain bools, so leaving them unset serializes as false.
        /// </summary>
        [JsonProperty("just_opened")]
        public bool JustOpened { get; set; }

        [JsonProperty("show_signature")]
        public bool ShowSignature { get; set; }

        [JsonProperty("machine_name")]
        public string MachineName { get; set; }

        [JsonProperty("local_time")]
        public DateTime LocalTime { get; set; }
    }
}
