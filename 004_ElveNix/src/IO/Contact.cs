using Newtonsoft.Json;
using System;

namespace ElveNix.IO
{
    /// <summary>
    /// A recipient or sender address. Two contacts are equal when their recipient types match and
    /// their addresses match ignoring case.
    /// </summary>
    public class Contact : IEquatable<Contact>
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("email_name")]
        public string EmailName { get; set; }

        [JsonProperty("email_domain")]
        public string EmailDomain { get; set; }

        [JsonProperty("recipient_type")]
        public int RecipientType { get; set; }

        public bool Equals(Contact other)
        {
            if (other == null)
            {
                return false;
            }

            return RecipientType == other.RecipientType && string.Equals(Address, other.Address, StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
