/*
 * Holds one email-check request as public fields, each serialized under its JsonProperty key
 * rather than its field name, so renaming a field is harmless but changing a key string changes
 * the JSON.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.CheckEmail
{
    [JsonObject]
    public class CheckEmailInput : BaseModel
    {
        [JsonProperty("cr_action")]
        public string CrAction;
        [JsonProperty("api_token")]
        public string ApiToken;
        [JsonProperty("username")]
        public string Username;
        [JsonProperty("version")]
        public string Version;
        [JsonProperty("json_comp")]
        public string JsonCompressed;
        [JsonProperty("machine_name")]
        public string MachineName;
        [JsonProperty("local_time")]
        public DateTime LocalTime;
        /// <summary>
        /// Uses the same mixed-case key as Email.ZenbetraTrackingId, so keep the two spelled alike.
        /// </summary>
        [JsonProperty("TS_tracking_ID")]
        public string TsTrackingId;
        /// <summary>
        /// email_id is the same key used by Email.ZenbetraEmailId and
        /// CheckEmailUserResponseInput.TsEmailId.
        /// </summary>
        [JsonProperty("email_id")]
        public string EmailId;
    }
}
