using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Telemetry.V1.Metrics
{
    /// <summary>
    /// A flat metric for the add-in log: the identification plus free keys, each written as a
    /// top-level JSON key.
    /// </summary>
    public class GenericMetric : LegacyRequestModel
    {
        [JsonExtensionData]
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public GenericMetric(string apiToken, string username, string version)
        {
            ApiToken = apiToken;
            Username = username;
            Version = version;
        }

        public object this[string key]
        {
            set => _values[key] = value;
        }

        public void Add(string key, object value)
        {
            _values.Add(key, value);
        }
    }
}
