/*
 * Holds a sync code and two Group lists, keyed ad_groups and ad_groups_by_name.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.GetAdSync
{
    public class GroupsToSync
    {
        [JsonProperty("synccode")]
        public int SyncCode;

        /// <summary>
        /// Required.Default lets the key be absent, and then the list stays the empty one set here.
        /// </summary>
        [JsonProperty("ad_groups", Required = Required.Default)]
        public List<Group> GroupsByEmail { get; set; } = new List<Group>();

        [JsonProperty("ad_groups_by_name", Required = Required.Default)]
        public List<Group> GroupsByName { get; set; } = new List<Group>();
    }
}
