/*
 * Identifies an email by its timestamp and message_id, the same keys Email uses for these values.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    public class LastEmail
    {
        [JsonProperty("timestamp")]
        public DateTime Timestamp { get; set; }

        [JsonProperty("message_id")]
        public string MessageId { get; set; }
    }
}
