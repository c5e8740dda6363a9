using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.UpdateAdGroups
{
    /// <summary>
    /// This class is named Address to match what Scribe expects,
    /// it should really be called AdGroupMember or Member.
    /// </summary>
    public class Address
    {
        /// <summary>
        /// The JSON keys fix the wire names, and the class name has no effect on serialization.
        /// </summary>
        [JsonProperty("email_address")]
        public string EmailAddress { get; set; }

        [JsonProperty("parent")]
        public string Parent { get; set; }

        /// <summary>
        /// Defaults to false when unset.
        /// </summary>
        [JsonProperty("is_parent")]
        public bool IsParent { get; set; }
    }
}
