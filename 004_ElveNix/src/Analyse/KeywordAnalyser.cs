/*
 * Finds which configured keywords occur in a search string and reports each hit with its location
 * and whether substring matching was used. GetKeywords runs every keyword through GetKeyword,
 * which builds a case-insensitive regex via GetRegex. GetKeyword yields at most one result per
 * keyword, however many times the keyword occurs.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ElveNix.Crypto;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface IKeywordAnalyser
    {
        List<ExtractedDataKeyword> GetKeywords(ExtractorKeyword keywordExtractor, string searchString, string location);
    }

    public class KeywordAnalyser : IKeywordAnalyser
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public List<ExtractedDataKeyword> GetKeywords(ExtractorKeyword keywordExtractor, string searchString, string location)
        {
            var keywords = new List<ExtractedDataKeyword>();

            foreach (var keyword in keywordExtractor.Keywords)
            {
                // Keyword order is kept, and a duplicated keyword produces its own duplicate
                // result.
                keywords.AddRange(GetKeyword(keyword, keywordExtractor.SearchSubstring, searchString, location));
            }

            return keywords;
        }

        IEnumerable<ExtractedDataKeyword> GetKeyword(string keyword, bool searchSubstring, string searchString, string location)
        {

            // A keyword with the regex_ prefix is logged and skipped, yielding nothing, rather
            // than being searched as literal text.
            if (keyword.StartsWith("regex_"))
            {
                logger.Warn("Regex search is not supported for keywords");
                yield break;
            }

            if (GetRegex(keyword, searchSubstring).IsMatch(searchString))
            {
                yield return new ExtractedDataKeyword
                {
                    IsSubstring = searchSubstring,
                    Keyword = keyword,
                    Location = location
                };
            }
        }

        /// <summary>
        /// Keywords are always escaped, so regex characters match literally. In whole-word mode a
        /// digit or underscore also counts as a boundary, and each * matches one or more non-space
        /// characters. For example, "inv*" matches "invoice" but not a bare "inv".
        /// </summary>
        private Regex GetRegex(string keyword, bool searchSubstring)
        {
            if (searchSubstring)
            {
                // substring
                return new Regex(Regex.Escape(keyword), RegexOptions.IgnoreCase);
            }
            else if (keyword.Contains("*"))
            {
                // word with wildcard
                return new Regex(String.Format(@"((\b|[0-9_]){0}(\b|[0-9_]))", Regex.Escape(keyword).Replace(@"\*", @"\S+")), RegexOptions.IgnoreCase);
            }
            else
            {
                // whole word
                return new Regex(String.Format(@"((\b|[0-9_]){0}(\b|[0-9_]))", Regex.Escape(keyword)), RegexOptions.IgnoreCase);
            }
        }
    }
}
