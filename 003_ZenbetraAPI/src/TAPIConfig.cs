/*
 * Holds connection settings for the API client and gives them value equality. Equals and
 * GetHashCode both use only the address, tokens, user name and client fields. The three proxy
 * fields are left out of both, so configs that differ only in proxy settings compare equal. Tokens
 * compare case-sensitively, while the other fields ignore case.
 */
using System;

namespace Zenbetra.API {
    public class TAPIConfig : IEquatable<TAPIConfig>, ITapiConfig {
        public String BaseAddress { get; set; }

        public String ApiToken { get; set; }
        public String UserAuthToken { get; set; }
        public String Username { get; set; }
        public String Client { get; set; }
        public String ClientVersion { get; set; }
        public String ProxyURL { get; set; }
        public String ProxyUsername { get; set; }
        public String ProxyPwd { get; set; }

        public bool Equals(TAPIConfig other) {
            // If parameter is null, return false.
            if (other is null)
                return false;

            // TAPIConfig defines no == operator, so this is a reference check that cuts short
            // comparing an object with itself.
            if (this == other)
                return true;

            return string.Equals(BaseAddress, other.BaseAddress, StringComparison.InvariantCultureIgnoreCase) && string.Equals(ApiToken, other.ApiToken, StringComparison.InvariantCulture) && string.Equals(UserAuthToken, other.UserAuthToken, StringComparison.InvariantCulture) && string.Equals(Username, other.Username, StringComparison.InvariantCultureIgnoreCase) && string.Equals(Client, other.Client, StringComparison.InvariantCultureIgnoreCase) && string.Equals(ClientVersion, other.ClientVersion, StringComparison.InvariantCultureIgnoreCase);
        }

        public override bool Equals(object obj) {
            // If parameter is null, return false.
            // If run-time types are not exactly the same, return false.
            if (obj is null)
                return false;

            if (this == obj)
                return true;

            // Requiring exact run-time types keeps a subclass instance from equaling a base
            // instance through this override.
            if (obj.GetType() != GetType())
                return false;

            return Equals((TAPIConfig)obj);
        }

        public override int GetHashCode() {
            unchecked // Overflow is fine, just wrap
            {
                int hash = 0;
                // Each step multiplies the running hash by 397 and XORs in the next field's hash,
                // with null giving 0. If only BaseAddress is set, with hash h, the result is h
                // times 397 to the fifth power, wrapping on overflow.
                hash = (hash * 397) ^ (BaseAddress != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(BaseAddress) : 0);
                hash = (hash * 397) ^ (ApiToken != null ? ApiToken.GetHashCode() : 0);
                hash = (hash * 397) ^ (UserAuthToken != null ? UserAuthToken.GetHashCode() : 0);
                hash = (hash * 397) ^ (Username != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(Username) : 0);
                hash = (hash * 397) ^ (Client != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(Client) : 0);
                hash = (hash * 397) ^ (ClientVersion != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(ClientVersion) : 0);
                return hash;
            }
        }
    }
}
