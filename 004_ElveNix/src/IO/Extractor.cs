using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of a data extractor.
    /// </summary>
    [JsonConverter(typeof(ExtractorJsonConverter))]
    public abstract class Extractor : IEquatable<Extractor>
    {
        /// <summary>
        /// ID of an entity for data to be extracted from.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Scopes detailing which parts of an email to extract data from.
        /// </summary>
        [JsonProperty("scopes")]
        public List<Scope> Scopes { get; set; }

        /// <summary>
        /// Gets or sets the type of method.
        /// </summary>
        [JsonProperty("method")]
        [JsonConverter(typeof(ExtractorMethodTypeConverter))]
        public MethodType Method { get; set; }

        /// <summary>
        /// Equality covers Id, Method and Scopes only; subclass fields such as Keywords or Steps
        /// are not compared here. A null argument throws instead of returning false.
        /// </summary>
        public virtual bool Equals(Extractor other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            // SequenceEqual uses Scope.Equals through IEquatable, so the scopes must match one by
            // one and in the same order.
            return string.Equals(Id, other.Id) && Method.Equals(other.Method) && Scopes.SequenceEqual(other.Scopes);
        }
    }

    /// <summary>
    /// A class representation of a scope.
    /// </summary>
    public class Scope : IEquatable<Scope>
    {
        /// <summary>
        /// Gets or sets the location of a scope.
        /// </summary>
        [JsonProperty("location")]
        [JsonConverter(typeof(ExtractorLocationTypeConverter))]
        public LocationType Location { get; set; }

        /// <summary>
        /// Gets or sets the character limit of a scope.
        /// </summary>
        [JsonProperty("char_limit")]
        public int InputCharacterLimit { get; set; }

        /// <summary>
        /// Gets or sets the output character limit of a scope.
        /// </summary>
        [JsonProperty("output_char_limit")]
        [System.ComponentModel.DefaultValue(0)]
        public int OutputCharacterLimit { get; set; }

        /// <summary>
        /// A null argument throws instead of returning false.
        /// </summary>
        public virtual bool Equals(Scope other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            // OutputCharacterLimit is left out, so two scopes that differ only in output limit,
            // say 0 and 500, are equal.
            return InputCharacterLimit.Equals(other.InputCharacterLimit) && Location.Equals(other.Location);
        }
    }

    /// <summary>
    /// A class representation of a keyword extractor.
    /// </summary>
    public class ExtractorKeyword : Extractor
    {
        /// <summary>
        /// Gets or sets a list of potential keywords that can be extracted.
        /// </summary>
        [JsonProperty("keywords")]
        public List<string> Keywords { get; set; }

        /// <summary>
        /// Gets or sets a value whether to search substring or not.
        /// </summary>
        [JsonProperty("search_substring")]
        public bool SearchSubstring { get; set; }
    }

    /// <summary>
    /// A class representation of a text extractor.
    /// </summary>
    public class ExtractorText : Extractor
    {
        /// <summary>
        /// Gets or sets a list of potential texts that can be extracted.
        /// </summary>
        [JsonProperty("keywords")]
        public List<string> Keywords { get; set; }

        /// <summary>
        /// Gets or sets whether to search for the substring of the keyword.
        /// </summary>
        [JsonProperty("search_substring")]
        public bool SearchSubstring { get; set; }
    }

    /// <summary>
    /// A class representation of a metadata extractor.
    /// </summary>
    public class ExtractorMetaData : Extractor
    {
    }

    /// <summary>
    /// A class representation of a regex extractor.
    /// </summary>
    public class ExtractorRegex : Extractor, IEquatable<ExtractorRegex>, IComparable
    {
        /// <summary>
        /// Gets or sets a list of a steps required for extraction of a regular expression.
        /// </summary>
        [JsonProperty("steps")]
        public List<RegexStep> Steps { get; set; }

        /// <summary>
        /// Scopes and steps are compared by count and by presence, with order ignored in this part;
        /// a null argument throws.
        /// </summary>
        public virtual bool Equals(ExtractorRegex other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            if (Scopes.Count == other.Scopes.Count)
            {
                foreach (var scope in Scopes)
                {
                    // Presence, not multiplicity: scopes [A, A, B] and [A, B, B] pass this loop,
                    // because the counts match and every A and B is found somewhere.
                    if (!other.Scopes.Any(x => x.InputCharacterLimit.Equals(scope.InputCharacterLimit) && x.Location.Equals(scope.Location)))
                    {
                        return false;
                    }
                }
            }
            else
            {
                return false;
            }

            if (Steps.Count == other.Steps.Count)
            {
                foreach (var step in Steps)
                {
                    // Each step needs some step in other with the same Regex and Remove, at any
                    // position.
                    if (!other.Steps.Any(x => string.Equals(x.Regex, step.Regex) && x.Remove.Equals(step.Remove)))
                    {
                        return false;
                    }
                }
            }
            else
            {
                return false;
            }

            // The base check adds Id and Method, and compares Scopes again, this time in order.
            return base.Equals(other);
        }

        /// <summary>
        /// Returns 0 when scopes and steps match as in Equals; Id and Method are not considered.
        /// Nonzero results do not depend on which side is larger, so only zero carries meaning.
        /// </summary>
        public int CompareTo(object other)
        {
            // Null sorts after any instance.
            if (other == null)
            {
                return -1;
            }

            // An argument that is not an ExtractorRegex throws InvalidCastException here.
            var otherExtractor = (ExtractorRegex)other;
            if (Scopes.Count == otherExtractor.Scopes.Count)
            {
                foreach (var scope in Scopes)
                {
                    if (!otherExtractor.Scopes.Any(x => x.InputCharacterLimit.Equals(scope.InputCharacterLimit) && x.Location.Equals(scope.Location)))
                    {
                        // A scope missing from other gives 1, while a count mismatch gives -1.
                        return 1;
                    }
                }
            }
            else
            {
                return -1;
            }

            if (Steps.Count == otherExtractor.Steps.Count)
            {
                foreach (var step in Steps)
                {
                    if (!otherExtractor.Steps.Any(x => string.Equals(x.Regex, step.Regex) && x.Remove.Equals(step.Remove)))
                    {
                        return 1;
                    }
                }
            }
            else
            {
                return -1;
            }

            return 0;
        }
    }

    /// <summary>
    /// A class representation of subsequent regular expressions.
    /// </summary>
    public class RegexStep : IEquatable<RegexStep>
    {
        /// <summary>
        /// Gets or sets the regular expression.
        /// </summary>
        [JsonProperty("regex")]
        public string Regex { get; set; }

        /// <summary>
        /// Gets or sets whether the subsequent regular expression removes matches from input text or not.
        /// </summary>
        [JsonProperty("remove")]
        public bool Remove { get; set; }

        public virtual bool Equals(RegexStep other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            // Regex text is compared ordinally and case-sensitively, so patterns that differ only
            // in case count as different steps.
            return string.Equals(Regex, other.Regex) && Remove.Equals(other.Remove);
        }
    }

    /// <summary>
    /// A class representation of an mapi property extractor.
    /// </summary>
    public class ExtractorMapiProperty : Extractor
    {
        /// <summary>
        /// Gets or sets a list of potential mapi property names
        /// </summary>
        [JsonProperty("names")]
        public List<string> Names { get; set; }
    }

    /// <summary>
    /// A class representation of an HTML tag extractor.
    /// </summary>
    public class ExtractorHtmlTag : Extractor
    {
        /// <summary>
        /// Gets or sets a list of an identifier for an HTML tag.
        /// </summary>
        [JsonProperty("tags")]
        public List<HtmlTagIdentifier> Tags { get; set; }

        /// <summary>
        /// Gets or sets the timeout in milliseconds for extraction.
        /// </summary>
        [JsonProperty("timeout_in_milliseconds")]
        public int TimeoutInMilliseconds { get; set; } = Convert.ToInt32(TimeSpan.FromSeconds(10).TotalMilliseconds);
    }

    /// <summary>
    /// A class representation of an identifier for an HTML tag.
    /// </summary>
    public class HtmlTagIdentifier
    {
        /// <summary>
        /// Gets or sets the identifier string, like a query selectors in CSS.
        /// </summary>
        [JsonProperty("identifier")]
        public string Identifier { get; set; }

        /// <summary>
        /// Gets or sets the attribute mode type.
        /// </summary>
        [JsonProperty("attribute_mode")]
        [JsonConverter(typeof(ExtractorHtmlTagAttributeModeTypeConvertor))]
        public HtmlTagAttributeModeType AttributeMode { get; set; }

        /// <summary>
        /// Gets or sets a list of HTML tag attribute identifiers
        /// </summary>
        [JsonProperty("attributes")]
        public List<string> Attributes { get; set; }
    }

    /// <summary>
    /// A class representation of a Sashimi (+script) extractor.
    /// </summary>
    public class ExtractorSashimi : Extractor
    {
        /// <summary>
        /// Gets or sets the features mode type.
        /// </summary>
        [JsonProperty("features_mode")]
        [JsonConverter(typeof(ExtractorSashimiFeaturesModeTypeConvertor))]
        public FeaturesModeType FeaturesMode { get; set; }

        /// <summary>
        /// Gets or sets a list of Sashimi +script tag names.
        /// </summary>
        [JsonProperty("features")]
        public List<string> Features { get; set; }

        /// <summary>
        /// Gets or sets the timeout in milliseconds for extraction.
        /// </summary>
        [JsonProperty("timeout_in_milliseconds")]
        public int TimeoutInMilliseconds { get; set; } = Convert.ToInt32(TimeSpan.FromSeconds(10).TotalMilliseconds);
    }

    /// <summary>
    /// A class representation of an unknown extractor.
    /// </summary>
    public class ExtractorUnknown : Extractor
    {
    }
}
