using System.Linq;
using Polly;

namespace Zenbetra.API
{
    /// <summary>
    /// Defines the contact for a proxy handler. These methods are required to collaborate successfully with
    /// Polly.
    /// </summary>
    public interface IProxyHandler
    {
        /// <summary>
        /// Hints whether the proxy should change, based on whether the response from the server was valid.
        /// </summary>
        void HintProxyChange(bool resultValid);
        /// <summary>
        /// Unlike HintProxyChange, takes no validity flag, so the change does not depend on the
        /// last response.
        /// </summary>
        void ForceProxyChange();
    }
}
