/*
 * Describes one group, keyed by group_id, with two string lists of additions and deletions that
 * start empty. GroupMember in UpdateAdGroups derives from it and inherits these keys.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.GetAdSync
{
    public class Group
    {
        [JsonProperty("group_id")]
        public int Id { get; set; }

        [JsonProperty("ad_address")]
        public string Address { get; set; }

        [JsonProperty("last_updated")]
        public DateTime LastUpdated { get; set; }

        [JsonProperty("additions")]
        public List<string> Additions { get; set; } = new List<string>();

        [JsonProperty("deletions")]
        public List<string> Deletions { get; set; } = new List<string>();
    }
}
