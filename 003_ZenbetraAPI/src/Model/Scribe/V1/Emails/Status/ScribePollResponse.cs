using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    /// <summary>
    /// Answer of the status poll: one status per email id asked for.
    /// </summary>
    public class ScribePollResponse
    {
        [JsonProperty("emails")]
        public List<EmailStatus> Emails { get; set; } = new List<EmailStatus>();
    }
}
