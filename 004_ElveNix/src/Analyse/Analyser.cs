/*
 * Shared base for the analysers: it holds the sync data and one analyser per extraction method,
 * and turns an extractor plus text into extracted-data records. Each extractor is dispatched on
 * its Method and must also be the matching concrete class, or it yields nothing. Subclasses supply
 * GetSearchString, which picks and trims the text for a scope, and may swap any analyser by
 * overriding its Get...Analyser factory. Both Extract overloads are lazy iterators, so no analyser
 * runs until a caller enumerates the result.
 */
using NLog;
using System;
using System.Collections.Generic;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public abstract class Analyser
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Holds settings read during extraction, such as the regex lowercase flag and the host
        /// passed to the HTML analyser; it is never null after construction.
        /// </summary>
        protected SyncData syncData;
        /// <summary>
        /// One analyser per extraction method, set once by the constructor from the factory methods
        /// below.
        /// </summary>
        protected IKeywordAnalyser keywordAnalyser;
        protected ITextAnalyser textAnalyser;
        protected IRegexAnalyser regexAnalyser;
        protected IHtmlAnalyser htmlAnalyser;

        /// <summary>
        /// The factories are virtual calls made from this constructor, so an override runs before
        /// the subclass constructor body and must not rely on fields that body sets.
        /// </summary>
        protected Analyser(SyncData syncData)
        {
            this.syncData = syncData ?? throw new ArgumentNullException("syncData");
            keywordAnalyser = GetKeywordAnalyser();
            textAnalyser = GetTextAnalyser();
            regexAnalyser = GetRegexAnalyser();
            htmlAnalyser = GetHtmlAnalyser();
        }

        /// <summary>
        /// Override to substitute another keyword analyser; the three factories below follow the
        /// same pattern.
        /// </summary>
        protected virtual IKeywordAnalyser GetKeywordAnalyser()
        {
            return new KeywordAnalyser();
        }

        protected virtual ITextAnalyser GetTextAnalyser()
        {
            return new TextAnalyser();
        }

        protected virtual IRegexAnalyser GetRegexAnalyser()
        {
            return new RegexAnalyser();
        }

        protected virtual IHtmlAnalyser GetHtmlAnalyser()
        {
            return new HtmlAnalyser();
        }

        /// <summary>
        /// Yields at most one record per scope of the extractor, each built from that scope's
        /// search string; Method selects a single branch, so a scope never produces two records.
        /// </summary>
        protected virtual IEnumerable<ExtractedDataBase> Extract(Extractor extractor, string data)
        {
            foreach (Scope scope in extractor.Scopes)
            {
                if (extractor.Method == MethodType.regex)
                {
                    // The type test skips, without throwing, a scope whose extractor has a Method
                    // that disagrees with its class.
                    if (extractor is ExtractorRegex regexExtractor)
                    {
                        logger.Debug(string.Format("Analysing {0} using regex extractor {1}", scope.Location, extractor.Id));

                        // Matches are computed only when the enumerator reaches this record.
                        yield return new ExtractedDataRegex
                        {
                            ExtractorId = extractor.Id,
                            Matches = regexAnalyser.GetRegexMatches(regexExtractor.Steps, GetSearchString(data, scope),
                                scope.Location.ToString(), syncData.LowercaseRegex, extractor.Id, scope.OutputCharacterLimit)
                        };
                    }
                }

                if (extractor.Method == MethodType.keyword)
                {
                    if (extractor is ExtractorKeyword keywordExtractor)
                    {
                        logger.Debug(string.Format("Analysing {0} using keyword extractor {1}", scope.Location, extractor.Id));

                        yield return new ExtractedDataKeywords
                        {
                            ExtractorId = extractor.Id,
                            Keywords = keywordAnalyser.GetKeywords(keywordExtractor, GetSearchString(data, scope), scope.Location.ToString())
                        };
                    }
                }

                if (extractor.Method == MethodType.text)
                {
                    if (extractor is ExtractorText textExtractor)
                    {
                        logger.Debug(string.Format("Analysing {0} using text extractor {1}", scope.Location, extractor.Id));

                        yield return new ExtractedDataTexts
                        {
                            ExtractorId = extractor.Id,
                            Texts = textAnalyser.GetKeywords(textExtractor, GetSearchString(data, scope), scope.Location.ToString())
                        };
                    }
                }

                // Unlike the other methods, the HTML analyser receives the sashimi host from the
                // sync data instead of the scope location.
                if (extractor.Method == MethodType.html_tag)
                {
                    if (extractor is ExtractorHtmlTag htmlTagExtractor)
                    {
                        logger.Debug(string.Format("Analysing {0} using html_tag extractor {1}", scope.Location, extractor.Id));

                        yield return new ExtractedDataHtmlTag
                        {
                            ExtractorId = extractor.Id,
                            Tags = htmlAnalyser.GetHtmlTags(htmlTagExtractor, GetSearchString(data, scope), syncData.SashimiHost)
                        };
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same dispatch to one chosen scope and yields zero or one record; subclasses
        /// call it after deciding which scope applies to their input.
        /// </summary>
        protected virtual IEnumerable<ExtractedDataBase> Extract(Extractor extractor, Scope scope, string data)
        {
            if (extractor.Method == MethodType.regex)
            {
                if (extractor is ExtractorRegex regexExtractor)
                {
                    logger.Debug(string.Format("Analysing {0} using regex extractor {1}", scope.Location, extractor.Id));

                    yield return new ExtractedDataRegex
                    {
                        ExtractorId = extractor.Id,
                        Matches = regexAnalyser.GetRegexMatches(regexExtractor.Steps, GetSearchString(data, scope),
                            scope.Location.ToString(), syncData.LowercaseRegex, extractor.Id, scope.OutputCharacterLimit)
                    };
                }
            }

            if (extractor.Method == MethodType.keyword)
            {
                if (extractor is ExtractorKeyword keywordExtractor)
                {
                    logger.Debug(string.Format("Analysing {0} using keyword extractor {1}", scope.Location, extractor.Id));

                    yield return new ExtractedDataKeywords
                    {
                        ExtractorId = extractor.Id,
                        Keywords = keywordAnalyser.GetKeywords(keywordExtractor, GetSearchString(data, scope), scope.Location.ToString())
                    };
                }
            }

            if (extractor.Method == MethodType.text)
            {
                if (extractor is ExtractorText textExtractor)
                {
                    logger.Debug(string.Format("Analysing {0} using text extractor {1}", scope.Location, extractor.Id));

                    yield return new ExtractedDataTexts
                    {
                        ExtractorId = extractor.Id,
                        Texts = textAnalyser.GetKeywords(textExtractor, GetSearchString(data, scope), scope.Location.ToString())
                    };
                }
            }

            if (extractor.Method == MethodType.html_tag)
            {
                if (extractor is ExtractorHtmlTag htmlTagExtractor)
                {
                    logger.Debug(string.Format("Analysing {0} using html_tag extractor {1}", scope.Location, extractor.Id));

                    yield return new ExtractedDataHtmlTag
                    {
                        ExtractorId = extractor.Id,
                        Tags = htmlAnalyser.GetHtmlTags(htmlTagExtractor, GetSearchString(data, scope), syncData.SashimiHost)
                    };
                }
            }
        }

        /// <summary>
        /// Returns the part of the input a scope should search, already cut to the scope's input
        /// limit; each subclass decides how location and limit apply.
        /// </summary>
        public abstract string GetSearchString(string data, Scope scope);
    }
}
