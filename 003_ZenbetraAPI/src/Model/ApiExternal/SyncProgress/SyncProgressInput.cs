/*
 * Reports sync progress as public fields: folder and email totals with how many remain in the
 * loop, offline retention in days and months, and a start and end date.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.SyncProgress
{
    [JsonObject]
    public class SyncProgressInput: BaseModel
    {
        [JsonProperty("cr_action")]
        public string CrAction;
        [JsonProperty("api_token")]
        public string ApiToken;
        [JsonProperty("username")]
        public string Username;
        [JsonProperty("version")]
        public string Version;
        [JsonProperty("account_type")]
        public string AccountType;
        [JsonProperty("exchange_connection_mode")]
        public string ExchangeConnectionMode;
        [JsonProperty("days_to_keep_offline")]
        public int DaysToKeepOffline;
        [JsonProperty("months_to_keep_offline")]
        public int MonthsToKeepOffline;
        [JsonProperty("sync_type")]
        public string SyncType;
        [JsonProperty("folder_count")]
        public int FolderCount;
        [JsonProperty("folders_remaining_in_loop")]
        public int FoldersRemainingInLoop;
        /// <summary>
        /// has_rules is sent as an int rather than a bool, so a number goes here.
        /// </summary>
        [JsonProperty("has_rules")]
        public int HasRules;
        [JsonProperty("email_count")]
        public int EmailCount;
        /// <summary>
        /// Nothing relates a remaining count to its total, and each int is written as set; for
        /// example, EmailCount 40 with EmailsRemainingInLoop 55 serializes unchanged.
        /// </summary>
        [JsonProperty("emails_remaining_in_loop")]
        public int EmailsRemainingInLoop;
        [JsonProperty("local_time")]
        public DateTime LocalTime;
        [JsonProperty("machine_name")]
        public string MachineName;
        [JsonProperty("start_date")]
        public DateTime StartDate;
        [JsonProperty("end_date")]
        public DateTime EndDate;
    }
}
