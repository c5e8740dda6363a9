/*
 * Decides when a request executor's HttpClientFactory should rotate to its next proxy strategy. In
 * aggressive mode, each failed verification advances the strategy and the first success ends the
 * mode. For example, fail, fail, success leaves the factory two steps on, and later hints no
 * longer move it. ForceProxyChange always advances the strategy and turns aggressive mode back on;
 * both paths share one lock.
 */
using NLog;

namespace Zenbetra.API
{
    public class ProxyHandler : IProxyHandler
    {
        private IHttpClientFactory httpClientFactory;

        private readonly object proxyLock = new object();
        private bool agressiveChangingMode = true;
        private static readonly ILogger logger = LogManager.GetCurrentClassLogger();

        public ProxyHandler(IHttpClientFactory httpClientFactory)
        {
            this.httpClientFactory = httpClientFactory;
        }

        public void HintProxyChange(bool resultValid)
        {
            lock (proxyLock)
            {
                //Change proxy when in aggressive mode and the latest result was not successful.
                if (agressiveChangingMode)
                {
                    if (!resultValid)
                    {
                        httpClientFactory.MoveToNextClient();
                        logger.Info("Proxy changed in agressive mode.");
                    }
                    else
                        //the first result was successful, staying with this proxy is better
                        agressiveChangingMode = false;
                }
            }
        }

        public void ForceProxyChange()
        {
            lock (proxyLock)
            {
                httpClientFactory.MoveToNextClient();
                logger.Info("Proxy changed.");
                agressiveChangingMode = true;
            }
        }
    }
}
