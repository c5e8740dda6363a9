/*
 * Exposes one method per remote endpoint. Each method builds a RequestData with
 * RequestDataBuilder, setting the path, HTTP method, JSON payload, resiliency policy and response
 * validator, then passes it to the shared IRequestExecutor. The executor returns a Response whose
 * IsSuccessful and RawResponse carry the outcome. GetRequestExecutor builds the executor from an
 * HttpClientFactory taken from HttpClientFactoryPool, so ApiClient instances built from an equal
 * config share one factory and its proxy rotation. The async methods await the executor with
 * ConfigureAwait(false), while the two AD methods block on the synchronous GetResult. Where a
 * method passes its caller's response validator to GetRequestDataBuilder, that validator replaces
 * the default status-code check.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using App.Metrics;
using Zenbetra.API.Model;
using Zenbetra.API.Model.ApiExternal.CheckEmail;
using Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse;
using Zenbetra.API.Model.ApiExternal.GetAdSync;
using Zenbetra.API.Model.ApiExternal.GetLastSync;
using Zenbetra.API.Model.ApiExternal.SyncDownRules;
using Zenbetra.API.Model.ApiExternal.SyncProgress;
using Zenbetra.API.Model.ApiExternal.UpdateAdGroups;
using Zenbetra.API.Model.Core.V1.SyncedUserCheckin;
using Zenbetra.API.Model.Core.V1.UpdateEmail;
using Zenbetra.API.Model.Scribe.V1.Emails.Feedback;
using Zenbetra.API.Model.Scribe.V1.Emails.Status;
using Zenbetra.API.Model.Telemetry.V1;
using Zenbetra.API.Model.Telemetry.V1.Metrics;
using Zenbetra.API.RequestExecutorWorkers;
using Zenbetra.API.ResponseValidators;
using Zenbetra.Common.Logging.NLog;

namespace Zenbetra.API
{
    public class ApiClient
    {
        public const string CLIENT_OUTLOOK = "outlook";
        public const string CLIENT_GATEWAY = "gateway";
        public const string CLIENT_ADSYNC = "adsync";

        /// <summary>
        /// Not readonly because UpdateConfiguration replaces it. Each call reads it once, when it
        /// starts.
        /// </summary>
        private IRequestExecutor _requestExecutor;
        private readonly IMetrics metrics;

        /// <summary>
        /// A static constructor runs once, before the first instance is created or any static
        /// member is used, so logging is configured before any request writes a log line.
        /// </summary>
        static ApiClient()
        {
            ConfigurationManager.SetUpLogging();
        }
        /// <summary>
        /// Builds its own metrics root. The overload below lets the caller supply one instead.
        /// </summary>
        public ApiClient(TAPIConfig configuration)
        {
            _requestExecutor = GetRequestExecutor(configuration);
            //IDisposable cannot be exposed to the client applications, so we'll do this hack!
            metrics = new MetricsBuilder().Build();
        }

        public ApiClient(ITapiConfig configuration, IMetrics metrics)
        {
            _requestExecutor = GetRequestExecutor(configuration);
            this.metrics = metrics;
        }

        /// <summary>
        /// Swaps in a new executor, and with it the pooled factory for this config and a fresh
        /// ProxyHandler. Calls already awaiting keep the executor they read when they started.
        /// </summary>
        public void UpdateConfiguration(TAPIConfig configuration)
        {
            _requestExecutor = GetRequestExecutor(configuration);
        }

        /// <summary>
        /// Virtual so a subclass can substitute its own executor. The default wraps the pooled
        /// factory for this config, which is created on first use and reused afterwards.
        /// </summary>
        protected virtual IRequestExecutor GetRequestExecutor(ITapiConfig configuration)
        {
            return new RequestExecutor(HttpClientFactoryPool.GetHttpClientFactory(configuration));
        }

        #region Scribe Calls

        /// <summary>
        /// Sends one feedback item wrapped in a single-element list and retries with exponential
        /// backoff. A null responseValidator keeps the builder's default status-code validator.
        /// </summary>
        public async Task<Response> SubmitUserEmailFeedbackAsync(string address, string emailId, EmailUpdateType emailUpdateType,
            Func<HttpResponseMessage, bool> responseValidator = null)
        {
            var emailUpdate = new EmailUpdate()
            {
                Address = address,
                EmailId = emailId,
                Feedback = emailUpdateType
            };
            
            var payload = new EmailFeedbackRequest {EmailUpdates = new List<EmailUpdate> {emailUpdate}};
            var getResult = GetRequestDataBuilder(responseValidator)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Path("/scribe/v1/emails/feedback")
                .HttpMethod(HttpMethod.Post)
                .Payload(payload)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        /// <summary>
        /// Polls status for several emails in one GET. Each id becomes its own email_id parameter
        /// pair, so ids "a" and "b" give two email_id pairs, followed by a polling_type pair. An
        /// empty list sends only polling_type.
        /// </summary>
        public async Task<Response<ScribePollResponse>> GetEmailStatusAsync(List<string> emailIds, PollerType queueType,
            Func<HttpResponseMessage, bool> responseValidator = null)
        {
            var requestDataBuilder = GetRequestDataBuilder(responseValidator)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Path("/scribe/v1/emails/status")
                .HttpMethod(HttpMethod.Get);
            
            foreach (var emailId in emailIds)
                requestDataBuilder.AddParameter("email_id", emailId);
                
            // Enum.GetName gives the member's name rather than its number, so the server receives
            // the text form of queueType.
            requestDataBuilder.AddParameter("polling_type", Enum.GetName(queueType.GetType(), queueType));

            var getResult = requestDataBuilder.GetResult();
           
            // The typed overload wraps the same raw Response into a Response<ScribePollResponse>.
            return await _requestExecutor.GetResultAsync<ScribePollResponse>(getResult).ConfigureAwait(false);
        }

        /// <summary>
        /// Replays a web call described by the server. Only call_api actions are accepted; any
        /// other action throws NotSupportedException before anything is sent. One retry is allowed.
        /// </summary>
        public async Task<Response> ProcessTriggerWebRequestAsync(TriggerAction triggerAction,
            Func<HttpResponseMessage, bool> responseValidator = null)
        {
            if (triggerAction.Action == TriggerActionType.call_api)
            {
                var requestDataBuilder = GetRequestDataBuilder(responseValidator)
                    .ResiliancyPolicy(ResiliancyPolicy.RetryOnce)
                    .Path(triggerAction.Path);

                // A missing Body becomes an empty string, so POST and PUT still carry a body typed
                // as application/json.
                var payload = "";
                if (triggerAction.Body != null)
                    payload = triggerAction.Body.ToString();
                
                // Only POST and PUT attach the body; GET and DELETE send none. Any other Method
                // value leaves the HTTP method unset on the request.
                switch (triggerAction.Method)
                {
                    case HttpMethodType.POST:
                        requestDataBuilder.HttpMethod(HttpMethod.Post).Payload(payload, "application/json");
                        break;
                    case HttpMethodType.PUT:
                        requestDataBuilder.HttpMethod(HttpMethod.Put).Payload(payload, "application/json");
                        break;
                    case HttpMethodType.GET:
                        requestDataBuilder.HttpMethod(HttpMethod.Get);
                        break;
                    case HttpMethodType.DELETE:
                        requestDataBuilder.HttpMethod(HttpMethod.Delete);
                        break;
                }

                var getResult = requestDataBuilder.GetResult();
                return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
            }
            
            throw new NotSupportedException($"Action expected was {nameof(TriggerActionType.call_api)}, actual is {triggerAction.Action}");
        }

        #endregion

        #region Core Calls

        public async Task<Response> UploadEmailsAsync(EmailUpload emailUpload, Func<HttpResponseMessage, bool> responseValidator = null)
        {
            // The order of builder calls here does not matter, because only PayloadValidator
            // depends on an earlier call.
            var getResult = GetRequestDataBuilder(responseValidator)
                .Path("/core_api/v1/update_email")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(emailUpload)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        #endregion

        #region ApiExternal Calls

        /// <summary>
        /// The ApiExternal-style methods start from a bare RequestDataBuilder, so they keep the
        /// default status-code validator and take no custom validator.
        /// </summary>
        public async Task<Response> UserResponseAsync(CheckEmailUserResponseInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/user_response")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        /// <summary>
        /// With ResiliancyPolicy.None there is a single attempt, and a failure comes back as an
        /// unsuccessful Response.
        /// </summary>
        public async Task<Response> CheckEmailAsync(CheckEmailInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/check_email")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.None)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> SyncDownRulesAsync(RuleSyncInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/sync_down_rules")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> SyncedUserCheckinAsync(SettingsInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/core_api/v1/synced_user_checkin")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> GetLastSyncAsync(LastSyncDateInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/get_last_sync")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> SyncProgressAsync(SyncProgressInput input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/sync_progress")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> PostMetricsAsync(RootMetricModel metrics, Func<HttpResponseMessage, bool> responseValidator = null)
        {
            // The depth check runs while the request is being built. A payload that nests deeper
            // than two levels throws JsonException here, and nothing is sent.
            var getResult = GetRequestDataBuilder(null)
                .Path("/telemetry/v1/metrics")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.None)
                .Payload(metrics)
                //Restrict the level of nested JSON to 2
                .PayloadValidator(new JSONDepthValidator(2))
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        public async Task<Response> PostToAddinLogAsync<T>(T metrics) where T : LegacyRequestModel
        {
            // Works like PostMetricsAsync but with depth 1. A flat JSON object passes, and any
            // object or array nested inside it throws before sending.
            var getResult = GetRequestDataBuilder(null)
                .Path("/telemetry/v1/addin_log")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.None)
                .Payload(metrics)
                //Restrict the level of nested JSON to 1
                .PayloadValidator(new JSONDepthValidator(1))
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        /// <summary>
        /// Starts from the builder defaults and replaces the response validator only when one is
        /// given. Passing null keeps the HttpStatusCodeResponseValidator that the builder sets.
        /// </summary>
        private RequestDataBuilder GetRequestDataBuilder(Func<HttpResponseMessage, bool> responseValidator)
        {
            var requestDataBuilder = new RequestDataBuilder();
            if (responseValidator != null)
                requestDataBuilder.ResponseValidator(responseValidator);

            return requestDataBuilder;
        }

        /// <summary>
        /// Sends a GET with no path or payload of its own and waits only for the headers. The
        /// executor reads the body only for ResponseContentRead, so a passing check returns a
        /// successful Response with an empty RawResponse.
        /// </summary>
        public async Task<Response> CheckEndPointAsync(Func<HttpResponseMessage, bool> responseValidator = null)
        {
            // We are Building a Request - without any Request Data. Just to check an endpoint.
            var getResult = GetRequestDataBuilder(responseValidator)
                .HttpMethod(HttpMethod.Get)
                .HttpCompletionOption(HttpCompletionOption.ResponseHeadersRead)
                .ResiliancyPolicy(ResiliancyPolicy.None)
                .GetResult();

            return await _requestExecutor.GetResultAsync(getResult).ConfigureAwait(false);
        }

        #endregion

        #region AD Sync Calls

        /// <summary>
        /// Synchronous: blocks the calling thread until the executor's async chain, including
        /// backoff retries, has finished. An exception escaping that chain surfaces wrapped in an
        /// AggregateException from Task.Result.
        /// </summary>
        public Response GetADSync(RequestAdGroups input)
        {
            var getResult = new RequestDataBuilder()
                .Path("/api_external/get_ad_sync")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return _requestExecutor.GetResult(getResult);
        }
        
        /// <summary>
        /// Uses the same blocking pattern as GetADSync, but a supplied validator replaces the
        /// default status-code check.
        /// </summary>
        public Response UpdateADGroups(GroupsToUpdate input, Func<HttpResponseMessage, bool> responseValidator = null)
        {
            var getResult = GetRequestDataBuilder(responseValidator)
                .Path("/api_external/update_ad_groups")
                .HttpMethod(HttpMethod.Post)
                .ResiliancyPolicy(ResiliancyPolicy.ExponentialBackoff)
                .Payload(input)
                .GetResult();

            return _requestExecutor.GetResult(getResult);
        }

        #endregion
    }
}
