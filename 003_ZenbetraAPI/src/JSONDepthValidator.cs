/*
 * Checks that a serialized payload nests no deeper than MaxDepth by reading every token with a
 * depth-limited JsonTextReader. A depth failure is rethrown as a JsonException that names the
 * validator's limit. Any other reader error, such as malformed JSON, propagates unchanged.
 */
using System;
using System.IO;
using Newtonsoft.Json;

namespace Zenbetra.API
{
    public class JSONDepthValidator: IPayloadValidator
    {
        public int MaxDepth { get; set; }
        public JSONDepthValidator(int depth)
        {
            MaxDepth = depth;
        }
        public void ValidatePayload(string serializedPayload)
        {
            var jsonReader = new JsonTextReader(new StringReader(serializedPayload)) { MaxDepth = MaxDepth };

            try
            {
                while (jsonReader.Read())
                {
                    //Do nothing, the reader checks the max depth
                }
            }
            catch (JsonReaderException  e)
            {
                // The depth case is recognised by the reader's message prefix, so this branch
                // depends on Newtonsoft's wording.
                if (e.Message.StartsWith($"The reader's MaxDepth of {MaxDepth} has been exceeded."))
                {
                    throw new JsonException($"JSON maximum depth of {MaxDepth} set on PayloadValidator exceeded");
                }
                else
                    throw;
            }
        }
    }
}
