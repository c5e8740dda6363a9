/*
 * Runs every configured extractor over an email subject and collects the extracted data into a
 * ParsedSubject. Extract overrides the Analyser base method. For each extractor it passes the
 * subject on to base extraction only for the first scope whose location is subject.
 * GetSearchString returns the subject cut to the scope's input limit, or an empty string for any
 * other location.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface ISubjectAnalyser
    {
        ParsedSubject Analyse(string id, string subject);
    }

    public class SubjectAnalyser : Analyser, ISubjectAnalyser
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        public SubjectAnalyser(SyncData syncData) : base(syncData) {}

        public ParsedSubject Analyse(string id, string subject)
        {
            var extractedDataList = new List<ExtractedDataBase>();

            // A null subject is treated as an empty string before any extractor sees it.
            var analysedSubject = new ParsedSubject
            {
                Id = id,
                ExtractedData = syncData.Extractors
                                        .SelectMany(e => Extract(e, subject ?? string.Empty))
                                        .ToList()
                                        .Concat(extractedDataList)
                                        .ToList()
            };            

            return analysedSubject;
        }


        protected override IEnumerable<ExtractedDataBase> Extract(Extractor extractor, string data)
        {
            // Only the first subject scope is used, and an extractor without one contributes an
            // empty list.
            foreach (var scope in extractor.Scopes)
            {
                if (scope.Location == LocationType.subject)
                {
                    return base.Extract(extractor, scope, data);
                }
            }

            return new List<ExtractedDataBase>();
        }

        public override string GetSearchString(string data, Scope scope)
        {
            if (scope.Location == LocationType.subject)
            {
                // An input limit of 0 means the whole subject. Otherwise the subject is cut, so
                // limit 10 on a 25-character subject keeps its first 10 characters.
                if (scope.InputCharacterLimit == 0)
                {
                    return data;
                } else
                {
                    return data.Substring(0, Math.Min(data.Length, scope.InputCharacterLimit));
                }
            }
            logger.Trace("Out of scope extractor. Returning empty string.");
            return "";
        }
    }
}
