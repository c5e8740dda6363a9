using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.UpdateAdGroups
{
    /// <summary>
    /// This class is name GroupMember to match what Scribe expects for naming,
    /// it should really just be called Member.
    /// This class inherits GetAdSync.Group which has wrong naming,
    /// as group really does mean group in this context, so the Group class omits
    /// the params that are not referenced in context of the group.
    /// </summary>
    public class GroupMember : GetAdSync.Group
    {
        /// <summary>
        /// Per-group error code, sent alongside OverallErrorCode on GroupsToUpdate.
        /// </summary>
        [JsonProperty("ad_group_error_code")]
        public int GroupErrorCode { get; set; }

        [JsonProperty("wildcard_name")]
        public string WildcardName { get; set; }

        /// <summary>
        /// Starts empty, so a group with no members is sent as an empty array. Additions and
        /// Deletions are inherited from Group.
        /// </summary>
        [JsonProperty("emails")]
        public List<Address> Emails { get; set; } = new List<Address>();
    }
}
