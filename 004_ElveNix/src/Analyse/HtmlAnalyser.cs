/*
 * Extracts link tags from an HTML body by posting it to a Sashimi service and mapping each
 * returned URL to an anchor HtmlTag with a single href attribute. GetHtmlTags builds a
 * SashimiClient for the given host and sends the HTML with an empty plain-text part. It passes
 * SashimiResponseValidator to check the HTTP status, then deserializes the raw JSON reply.
 * Failures are logged and swallowed, so the caller gets an empty list when the host is blank or
 * the call fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ElveNix.API;
using ElveNix.API.Model.Sashimi.V1;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface IHtmlAnalyser
    {
        List<HtmlTag> GetHtmlTags(ExtractorHtmlTag extractorHtml, string htmlBody, string sashimiHost);
    }

    public class HtmlAnalyser : IHtmlAnalyser
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public List<HtmlTag> GetHtmlTags(ExtractorHtmlTag extractorHtml, string htmlBody, string sashimiHost)
        {

            var htmlTags = new List<HtmlTag>();

            try
            {

                // A null, empty or whitespace host skips the call entirely and leaves the list
                // empty.
                if (!String.IsNullOrWhiteSpace(sashimiHost))
                {
                    var sashimiClient = new SashimiClient(sashimiHost);

                    var request = new PlainAndHtmlRequest
                    {
                        PlainTextBody = "",
                        HtmlBody = htmlBody
                    };

                    // The extractor's timeout in milliseconds becomes the call's TimeSpan, so 500
                    // gives half a second. The validator method is handed over as a callback to
                    // judge the HTTP response.
                    var response = sashimiClient.GetURLs(request, TimeSpan.FromMilliseconds(extractorHtml.TimeoutInMilliseconds), SashimiResponseValidator);
                    PlainAndHtmlResponse r = JsonConvert.DeserializeObject<PlainAndHtmlResponse>(response.RawResponse);
                    // Only a non-null deserialized reply replaces the empty list.
                    if (r != null)
                    {
                        // Each URL becomes an "a" tag that carries its visible text, all text and
                        // inner HTML, with the URL as its one href attribute.
                        htmlTags = r.SashimiURLs.Select(u =>
                            new HtmlTag
                            {
                                Identifier = "a",
                                VisibleText = u.VisibleText,
                                AllText = u.AllText,
                                InnerHtml = u.HtmlContent,
                                Attributes = new List<HtmlTagAttribute>
                                {
                                    new HtmlTagAttribute
                                    {
                                        Identifier = "href",
                                        Value = u.HRef
                                    }
                                }
                            }).ToList();
                    }
                }
            }
            catch (Exception ex) when (ex.InnerException is TimeoutException)
            {
                // Reached only when the thrown exception wraps a TimeoutException. The filters
                // test InnerException alone, so an exception that is itself a timeout falls
                // through to the last catch.
                logger.Warn(string.Format("Call to Sashimi exceeded timeout: {0} ms.",extractorHtml.TimeoutInMilliseconds));
            }
            catch (Exception ex) when (ex.InnerException is TaskCanceledException)
            {
                logger.Error("Call to Sashimi cancelled.");
            }
            catch (Exception ex) when (ex.InnerException is System.Net.Http.HttpRequestException)
            {
                logger.Error("Call to Sashimi failed.");
            }
            catch (Exception ex)
            {
                logger.Error(ex, "Method failed.");
            }

            // htmlTags is assigned only as the try's last step, so any failure returns the empty
            // list.
            return htmlTags;
        }

        /// <summary>
        /// Returns true for 2xx status codes. Otherwise it logs the status name and number, e.g.
        /// "NotFound (404)", and returns false.
        /// </summary>
        private bool SashimiResponseValidator(System.Net.Http.HttpResponseMessage message)
        {
            var valid = message.IsSuccessStatusCode;
            if (!valid)
            {
                logger.Error(String.Format("Call to Sashimi returned a {0} ({1}) response", message.StatusCode.ToString(), (int)message.StatusCode));
            }
            return valid;
        }

    }
}
