using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.UpdateAdGroups
{
    /// <summary>
    /// Carries the updates twice, as the ad_updates list and as the escaped JSON in ad_updates_str.
    /// Nothing here keeps them consistent, so build both from the same list.
    /// </summary>
    public class GroupsToUpdate : GetAdSync.RequestAdGroups
    {
        [JsonProperty("last_updated")]
        public DateTime LastUpdated { get; set; }

        [JsonProperty("ad_overall_error_code")]
        public int OverallErrorCode { get; set; }

        /// <summary>
        /// This is a JSONified string for this payload. This is the order of steps -
        /// 
        /// 1 Take a List{GroupMember} as per {ad_updates}
        /// 2 Convert the List to it's equivalent JSON as an entry for {ad_updates_str}
        /// 3 Escape the value of {ad_updates_str} as a JSON compliant string.
        /// </summary>
        [JsonProperty("ad_updates_str")]
        public string UpdatesString { get; set; }

        /// <summary>
        /// Starts empty, so an unset list is sent as an empty array rather than null.
        /// </summary>
        [JsonProperty("ad_updates")]
        public List<GroupMember> Updates { get; set; } = new List<GroupMember>();
    }
}
