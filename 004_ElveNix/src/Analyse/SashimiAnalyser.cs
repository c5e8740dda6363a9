/*
 * Asks a Sashimi service for feature values of a whole email, passing along the extractor's
 * feature mode and feature list. It returns the Features list from the JSON reply. GetFeatures
 * times the call with an instance Stopwatch restarted on each call, and every failure branch logs
 * the elapsed milliseconds before its error message. SashimiResponseValidator, passed to the
 * client as a callback, reads the same Stopwatch when the status is not a success. All exceptions
 * are caught, so the result is an empty list when the host is blank, the reply has no features, or
 * the call fails.
 */
using System;
using System.Collections.Generic;
using ElveNix.IO;
using System.Linq;
using Newtonsoft.Json;
using ElveNix.API;
using ElveNix.API.Model.Sashimi.V1;
using System.Net.Http;
using System.Threading.Tasks;
using System.Diagnostics;

namespace ElveNix.Analyse
{
    public interface ISashimiAnalyser
    {
        IEnumerable<Feature> GetFeatures(ExtractorSashimi extractor, Email data, string sashimiHost);
    }

    public class SashimiAnalyser : ISashimiAnalyser
    {
        private Stopwatch watch;
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public SashimiAnalyser()
        {
            watch = new Stopwatch();
        }

        public IEnumerable<Feature> GetFeatures(ExtractorSashimi extractor, Email data, string sashimiHost)
        {
            var features = new List<Feature>();

            try
            {
                if (watch == null)
                {
                    watch = new Stopwatch();
                }

                // Restarted before the host check, so the elapsed time covers client creation, the
                // request and deserialization.
                watch.Restart();

                if (!String.IsNullOrWhiteSpace(sashimiHost))
                {
                    var sashimiClient = new SashimiClient(sashimiHost);

                    // The whole Email object is sent, together with the extractor's mode and
                    // feature names.
                    var request = new FullEmailRequest
                    {
                        Email = data,
                        FeaturesMode = extractor.FeaturesMode,
                        Features = extractor.Features
                    };

                    // The timeout in milliseconds becomes the client's TimeSpan, and the validator
                    // method serves as the callback for the HTTP response.
                    var response = sashimiClient.GetFeatures(request, TimeSpan.FromMilliseconds(extractor.TimeoutInMilliseconds), SashimiResponseValidator);
                    FullEmailResponse r = JsonConvert.DeserializeObject<FullEmailResponse>(response.RawResponse);
                    // A null reply or a null Features list keeps the empty list.
                    if (r != null && r.Features != null)
                    {
                        features = r.Features;
                    }
                }
            }
            catch (Exception ex) when (ex.InnerException is TimeoutException)
            {
                // As in the other branches, the filter checks only InnerException, so an exception
                // that is itself a timeout reaches the last catch.
                logger.Warn("Timeout - Call to sashimi took: {sashimi_getfeatures_timeout_elapsed} ms", watch.ElapsedMilliseconds);
                logger.Warn(string.Format("Call to Sashimi exceeded timeout: {0} ms.", extractor.TimeoutInMilliseconds));
            }
            catch (Exception ex) when (ex.InnerException is TaskCanceledException)
            {
                logger.Warn("Cancelled - Call to sashimi took: {sashimi_getfeatures_timeout_elapsed} ms", watch.ElapsedMilliseconds);
                logger.Error("Call to Sashimi cancelled.");
            }
            catch (Exception ex) when (ex.InnerException is System.Net.Http.HttpRequestException)
            {
                logger.Warn("Failed - Call to sashimi took: {sashimi_getfeatures_timeout_elapsed} ms", watch.ElapsedMilliseconds);
                logger.Error("Call to Sashimi failed.");
            }
            catch (Exception ex)
            {
                logger.Warn("Exception - Call to sashimi took: {sashimi_getfeatures_timeout_elapsed} ms", watch.ElapsedMilliseconds);
                logger.Error(ex, "Method failed.");
            }

            // features is assigned only as the try's last step, so any failure returns the empty
            // list.
            return features;
        }
        /// <summary>
        /// Returns true for 2xx status codes. Otherwise it logs the elapsed time and the status
        /// name and number, e.g. "ServiceUnavailable (503)", and returns false.
        /// </summary>
        private bool SashimiResponseValidator(System.Net.Http.HttpResponseMessage message)
        {
            var valid = message.IsSuccessStatusCode;
            if (!valid)
            {
                logger.Warn("Call from sashimi validator took: {sashimi_getfeatures_validator_elapsed} ms", watch.ElapsedMilliseconds);
                logger.Error(String.Format("Call to Sashimi returned a {0} ({1}) response", message.StatusCode.ToString(), (int)message.StatusCode));
            }
            return valid;
        }
    }
}
