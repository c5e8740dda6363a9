/*
 * Data shapes for the two Sashimi v1 endpoints that SashimiClient calls, with JsonProperty
 * attributes giving each property's JSON field name. The request types derive from BaseModel so
 * that RequestDataBuilder.Payload accepts them, and their null properties are left out of the
 * serialized body.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using ElveNix.IO;

namespace ElveNix.API.Model.Sashimi.V1
{
    public class PlainAndHtmlRequest : BaseModel
    {
        [JsonProperty("plain_text")]
        public string PlainTextBody { get; set; }

        [JsonProperty("html")]
        public string HtmlBody { get; set; }
    }

    public class PlainAndHtmlResponse
    {
        [JsonProperty("urls")]
        public List<SashimiURL> SashimiURLs { get; set; }
    }

    public class SashimiURL
    {
        [JsonProperty("visible_text")]
        public string VisibleText { get; set; }

        [JsonProperty("all_text")]
        public string AllText { get; set; }
        
        [JsonProperty("html_content")]
        public string HtmlContent { get; set; }

        [JsonProperty("href")]
        public string HRef { get; set; }
    }

    public class FullEmailRequest : BaseModel
    {
        [JsonProperty("email")]
        public Email Email { get; set; }
        /// <summary>
        /// Serialized through the named converter rather than Newtonsoft's default handling for
        /// this type.
        /// </summary>
        [JsonProperty("features_mode")]
        [JsonConverter(typeof(ExtractorSashimiFeaturesModeTypeConvertor))]
        public FeaturesModeType FeaturesMode { get; set; }
        /// <summary>
        /// Feature names are sent as a plain JSON string array.
        /// </summary>
        [JsonProperty("features")]
        public List<string> Features { get; set; }

    }

    public class FullEmailResponse 
    {
        [JsonProperty("features")]
        public List<Feature> Features { get; set; }

    }
}
