using System;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Like RetryRequestExecutorWorker, with RETRIES retries that wait 2, 4, 8... seconds before
    /// each.
    /// </summary>
    public class ExponentialBackoffRequestExecutorWorker : RetryRequestExecutorWorker
    {
        public const int RETRIES = 3;

        public ExponentialBackoffRequestExecutorWorker(IRequestExecutorWorker inner, IResponseValidator responseValidator, IProxyHandler proxyHandler)
            : base(inner, responseValidator, proxyHandler, RETRIES, attempt => TimeSpan.FromSeconds(Math.Pow(2, attempt)))
        {
        }
    }
}
