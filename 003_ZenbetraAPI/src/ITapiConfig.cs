namespace Zenbetra.API
{
    /// <summary>
    /// Mandatory request parameters for the Zenbetra servers.
    /// </summary>
    public interface ITapiConfig
    {
        /// <summary>
        /// Every member is a read-write string with no checks in this contract, so a null or empty
        /// value reaches request building unchanged. This includes the proxy credentials.
        /// </summary>
        string BaseAddress { get; set; }
        /// <summary>
        /// The API authentication token.
        /// </summary>
        string ApiToken { get; set; }

        /// <summary>
        /// The Zenbetra User Authentication token.
        /// </summary>
        string UserAuthToken { get; set; }

        /// <summary>
        /// The unique identifier for the logged in user on the TAPI server.
        /// </summary>
        string Username { get; set; }

        /// <summary>
        /// The client setting defines which environment is being targeted.
        /// </summary>
        string Client { get; set; }

        /// <summary>
        /// The version of the calling library.
        /// </summary>
        string ClientVersion { get; set; }

        /// <summary>
        /// The URL of a pre-defined proxy
        /// </summary>
        string ProxyURL { get; set; }

        /// <summary>
        /// The username to be used through a pre-defined proxy
        /// </summary>
        string ProxyUsername { get; set; }

        /// <summary>
        /// The password to be used through a pre-defined proxy
        /// </summary>
        string ProxyPwd { get; set; }
    }
}
