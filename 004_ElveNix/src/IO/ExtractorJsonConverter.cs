/*
 * Deserializes extractor JSON in two stages: JsonCreationConverter loads the whole object, asks a
 * subclass for an empty instance of the right concrete type, then fills its properties through the
 * serializer. ExtractorJsonConverter, attached to Extractor, picks that subclass from the "method"
 * value. The three string-to-enum converters parse text into an enum value, ignoring case, and
 * fall back to that enum's unknown member.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System;

namespace ElveNix.IO
{
    /// <summary>
    ///  A class representation of json converter for extractor object.
    /// </summary>
    /// <typeparam name="T">Represent the extractor object type.</typeparam>
    public abstract class JsonCreationConverter<T> : JsonConverter
    {
        /// <summary>
        /// Only the concrete type matters here, because ReadJson fills every property afterwards
        /// with Populate.
        /// </summary>
        protected abstract T Create(Type objectType, JObject jObject);

        /// <summary>
        /// Returning false leaves writing to Json.NET's default serializer, so WriteJson is not
        /// reached through it.
        /// </summary>
        public override bool CanWrite
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Accepts T and any subtype, so ExtractorRegex is handled when T is Extractor.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return typeof(T).IsAssignableFrom(objectType);
        }

        /// <summary>
        /// The object is buffered as a JObject so Create can inspect it before any instance exists.
        /// Populate then needs a fresh reader over that JObject, because the original reader has
        /// already consumed those tokens.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader == null)
            {
                throw new ArgumentNullException(nameof(reader));
            }

            if (serializer == null)
            {
                throw new ArgumentNullException(nameof(serializer));
            }

            // A JSON null becomes a null reference and no instance is created.
            if (reader.TokenType == JsonToken.Null)
            {
                return null;
            }

            // Load JObject  from stream
            JObject jObject = JObject.Load(reader);

            // Create target object based on JObject using base class
            T target = Create(objectType, jObject);

            // Populate the object properties
            serializer.Populate(jObject.CreateReader(), target);

            return target;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// A class representation of the json conversion from an extractor type to object.
    /// </summary>
    public class ExtractorJsonConverter : JsonCreationConverter<Extractor>
    {
        /// <summary>
        /// Each check reads "method" as a string and compares it exactly, with case, while
        /// ExtractorMethodTypeConverter ignores case. For example, "Regex" skips every branch and
        /// yields ExtractorUnknown, although its Method property still parses to a MethodType
        /// value.
        /// </summary>
        protected override Extractor Create(Type objectType, JObject jObject)
        {
            if (jObject == null)
            {
                throw new ArgumentNullException(nameof(jObject));
            }

            // The first matching branch returns, so the order of the checks decides nothing
            // between distinct exact strings.
            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "keyword")
            {
                return new ExtractorKeyword();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "text")
            {
                return new ExtractorText();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "regex")
            {
                return new ExtractorRegex();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "metadata")
            {
                return new ExtractorMetaData();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "mapi_property")
            {
                return new ExtractorMapiProperty();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "html_tag")
            {
                return new ExtractorHtmlTag();
            }

            if (jObject["method"].Type == JTokenType.String && jObject["method"].ToString() == "sashimi")
            {
                return new ExtractorSashimi();
            }

            // Any other text, or a non-string method value, yields ExtractorUnknown, which still
            // receives Id, Scopes and Method from Populate.
            return new ExtractorUnknown();
        }
    }

    /// <summary>
    /// A class representation of string to enum type convertor.
    /// </summary>
    public class ExtractorLocationTypeConverter : StringEnumConverter
    {
        /// <summary>
        /// Scope locations go through this converter, so a location name in any casing parses and
        /// unmatched or null text becomes LocationType.unknown.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (Enum.TryParse((string)reader.Value, true, out LocationType locationType))
            {
                return locationType;
            }
            else
            {
                return LocationType.unknown;
            }
        }
    }

    /// <summary>
    /// A class representation of string to enum type convertor.
    /// </summary>
    public class ExtractorMethodTypeConverter : StringEnumConverter
    {
        /// <summary>
        /// Used on Extractor.Method, so method text that names no MethodType member becomes
        /// MethodType.unknown instead of failing deserialization.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (Enum.TryParse((string)reader.Value, true, out MethodType methodType))
            {
                return methodType;
            }
            else
            {
                return MethodType.unknown;
            }
        }
    }

    /// <summary>
    /// A class representation of string to enum type convertor.
    /// </summary>
    public class ExtractorSashimiFeaturesModeTypeConvertor : StringEnumConverter
    {
        /// <summary>
        /// Unrecognised features mode text becomes FeaturesModeType.unknown.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (Enum.TryParse((string)reader.Value, true, out FeaturesModeType featuresModeType))
            {
                return featuresModeType;
            }
            else
            {
                return FeaturesModeType.unknown;
            }
        }
    }
}
