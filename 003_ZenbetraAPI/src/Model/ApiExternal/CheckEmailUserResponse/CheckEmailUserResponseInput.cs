/*
 * Describes the user's answer to an email check: the request's identifying fields, a list of
 * per-product responses, a list of strings and a map of string lists. The three collections start
 * empty, so a fresh instance serializes them as [] and {} rather than null.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse
{
    [JsonObject]
    public class CheckEmailUserResponseInput : BaseModel
    {
        [JsonProperty("cr_action")]
        public string CrAction;
        [JsonProperty("username")]
        public string Username;
        [JsonProperty("rb_username")]
        public string RbUsername;
        [JsonProperty("user_domain")]
        public string UserDomain;
        [JsonProperty("api_token")]
        public string ApiToken;
        [JsonProperty("version")]
        public string Version;
        [JsonProperty("machine_name")]
        public string MachineName;
        [JsonProperty("local_time")]
        public DateTime LocalTime;
        [JsonProperty("TS_tracking_ID")]
        public string TsTrackingId;
        /// <summary>
        /// The field is named TsEmailId but maps to the plain email_id key.
        /// </summary>
        [JsonProperty("email_id")]
        public string TsEmailId;
        [JsonProperty("responses")]
        public List<CheckEmailUserResponseProduct> Responses = new List<CheckEmailUserResponseProduct>();
        [JsonProperty("yes_and_add_response")]
        public List<string> YesAndAddResponse = new List<string>();
        [JsonProperty("add_email")]
        public Dictionary<string, List<string>> AddEmail = new Dictionary<string, List<string>>();
    }

    /// <summary>
    /// One entry of Responses; its two bools serialize as false when never set.
    /// </summary>
    [JsonObject]
    public class CheckEmailUserResponseProduct
    {
        [JsonProperty("product")]
        public string Product;
        /// <summary>
        /// LogId is an int, so an unset value serializes as 0 rather than null.
        /// </summary>
        [JsonProperty("log_id")]
        public int LogId;
        [JsonProperty("response")]
        public string Response;
        [JsonProperty("user_shown_message")]
        public bool UserShownMessage;
        [JsonProperty("justification")]
        public string Justification;
        [JsonProperty("request_override")]
        public bool RequestOverride;
    }
}
