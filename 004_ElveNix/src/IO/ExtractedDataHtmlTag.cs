using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of results extracted by an HTML tag extractor during the data pull phase.
    /// </summary>
    public class ExtractedDataHtmlTag : ExtractedDataBase
    {
        /// <summary>
        /// Gets or sets a list of HTML tags.
        /// </summary>
        [JsonProperty("tags")]
        public List<HtmlTag> Tags { get; set; }
    }

    /// <summary>
    /// A class representation of an HTML tag.
    /// </summary>
    public class HtmlTag
    {
        /// <summary>
        /// Gets or sets the identifier of the HTML tag.
        /// </summary>
        [JsonProperty("identifier")]
        public string Identifier { get; set; }

        /// <summary>
        /// Gets or sets the visible text of the HTML tag.
        /// </summary>
        [JsonProperty("visible_text")]
        public string VisibleText { get; set; }

        /// <summary>
        /// Gets or sets the all text of the HTML tag.
        /// </summary>
        [JsonProperty("all_text")]
        public string AllText { get; set; }

        /// <summary>
        /// Gets or sets inner HTML of the HTML tag.
        /// </summary>
        [JsonProperty("inner_html")]
        public string InnerHtml { get; set; }

        /// <summary>
        /// Gets or sets a list of attributes of the HTML tag.
        /// </summary>
        [JsonProperty("attributes")]
        public List<HtmlTagAttribute> Attributes { get; set; }
    }

    /// <summary>
    /// A class representation of the HTML tag attribute.
    /// </summary>
    public class HtmlTagAttribute
    {
        /// <summary>
        /// Gets or sets the identifier of the HTML tag attribute.
        /// </summary>
        [JsonProperty("identifier")]
        public string Identifier { get; set; }

        /// <summary>
        /// Gets or sets the value of the HTML tag attribute.
        /// </summary>
        [JsonProperty("value")]
        public string Value { get; set; }
    }


}
