/*
 * Extends LegacyRequestModel with a server_name key; GroupsToUpdate builds on it.
 */
using Newtonsoft.Json;

namespace Zenbetra.API.Model.ApiExternal.GetAdSync
{
    public class RequestAdGroups : LegacyRequestModel
    {
        [JsonProperty("server_name")]
        public string ServerName { get; set; }
    }
}
