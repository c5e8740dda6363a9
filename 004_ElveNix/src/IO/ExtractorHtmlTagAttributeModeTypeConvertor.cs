/*
 * Reads the JSON token's text and parses it, ignoring case, into an HtmlTagAttributeModeType,
 * using unknown whenever it doesn't parse.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of string to enum type convertor.
    /// </summary>
    public class ExtractorHtmlTagAttributeModeTypeConvertor : StringEnumConverter
    {
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Null or unmatched text makes TryParse return false, so it yields unknown rather than
            // throwing.
            if (Enum.TryParse((string)reader.Value, true, out HtmlTagAttributeModeType atribbuteModeType))
            {
                return atribbuteModeType;
            }
            else
            {
                return HtmlTagAttributeModeType.unknown;
            }
        }
    }
}
