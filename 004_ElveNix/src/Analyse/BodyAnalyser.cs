/*
 * Analyses one message body: it counts the body's words when it is plain text and runs each
 * configured extractor on it. The body type decides which scope location applies, body for plain
 * text and html_body for HTML, and only the first such scope of each extractor is used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public class BodyAnalyser : Analyser, IBodyAnalyser
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public BodyAnalyser(SyncData syncData) : base(syncData) { }

        public ParsedBody Analyse(string id, string body, BodyType bodyType)
        {
            int numWords = 0;
            // HTML bodies are not counted, so NumWords stays 0 for them.
            if (bodyType == BodyType.plain_text)
            {
                numWords = AnalyseUtils.ExtractWords(body).Count;
            }
            List<ExtractedDataBase> ead = new List<ExtractedDataBase>();

            ParsedBody result = new ParsedBody
            {
                Id = id,
                ExtractedData = syncData.Extractors.SelectMany(e => Extract(e, body, bodyType)).ToList().
                Concat(ead).ToList(),
                NumWords = numWords
            };

            return result;
        }

        /// <summary>
        /// This private overload is picked by the three-argument call in Analyse; the inner
        /// Extract(extractor, scope, data) calls resolve to the base class's single-scope overload.
        /// </summary>
        private IEnumerable<ExtractedDataBase> Extract(Extractor extractor, string data, BodyType bodyType)
        {
            foreach (Scope scope in extractor.Scopes)
            {
                if (scope.Location == LocationType.body && bodyType == BodyType.plain_text)
                {
                    return Extract(extractor, scope, data);
                }
                else if (scope.Location == LocationType.html_body && bodyType == BodyType.html)
                {
                    return Extract(extractor, scope, data);
                }
            }

            return new List<ExtractedDataBase>();
        }

        public override string GetSearchString(string data, Scope scope)
        {
            if (scope.Location == LocationType.body || scope.Location == LocationType.html_body)
            {
                // Limit 0 keeps the whole body; any other limit keeps at most that many leading
                // characters.
                if (scope.InputCharacterLimit != 0)
                {
                    return data.Substring(0, Math.Min(data.Length, scope.InputCharacterLimit));
                }

                return data;
            }
            else
            {
                logger.Trace("Out of scope extractor. Returning empty string.");
                return "";
            }
        }
    }
}
