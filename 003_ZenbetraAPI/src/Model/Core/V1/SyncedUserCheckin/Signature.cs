/*
 * Holds a signature position, a sign-on-check-fail flag and a map of string content, all set by
 * the only constructor.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.SyncedUserCheckin
{
    public class Signature
    {
        public Signature(Dictionary<string, string> content, string position, bool signOnCheckFailed)
        {
            // The property initializer runs first and this assignment then replaces it, so passing
            // null leaves Content null.
            Content = content;
            Position = position;
            SignOnCheckFailed = signOnCheckFailed;
        }

        [JsonProperty("position")]
        public string Position { get; set; }

        [JsonProperty("sign_on_check_fail")]
        public bool SignOnCheckFailed { get; set; }

        [JsonProperty("content")]
        public Dictionary<string, string> Content { get; set; } = new Dictionary<string, string>();
    }
}
