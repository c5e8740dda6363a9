/*
 * Reports, for each keyword, every word position where it appears in a search string. GetKeywords
 * flattens the per-keyword results. GetKeyword makes one ExtractedDataText per keyword that occurs
 * at least once, holding all its positions, from the words that AnalyseUtils.ExtractWords
 * produces.
 */
using System.Collections.Generic;
using System.Linq;
using ElveNix.Crypto;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface ITextAnalyser
    {
        List<ExtractedDataText> GetKeywords(ExtractorText keywordExtractor, string searchString, string location);
    }

    public class TextAnalyser : ITextAnalyser
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public List<ExtractedDataText> GetKeywords(ExtractorText keywordExtractor, string searchString, string location)
        {
            // Keyword order is kept, and a duplicated keyword produces its own duplicate entry.
            return keywordExtractor.Keywords.SelectMany(k => GetKeyword(k, searchString, location)).ToList();
        }

        IEnumerable<ExtractedDataText> GetKeyword(string keyword, string searchString, string location)
        {
            var positions = GetPositions(keyword, searchString);
            // A keyword that never occurs produces no entry at all, rather than one with an empty
            // position list.
            if (positions.Count > 0)
            {
                yield return new ExtractedDataText
                {
                    Keyword = keyword,
                    Location = location,
                    Positions = positions
                };
            }
        }
        
        /// <summary>
        /// Positions are word indexes counted from zero, not character offsets; the comparison is
        /// exact, with the keyword lowercased like the words. E.g. "a b a" with keyword "a" gives [0, 2].
        /// </summary>
        private List<int> GetPositions(string keyword, string searchString)
        {
            var words = AnalyseUtils.ExtractWords(searchString);
            var positions = new List<int>();
            
            int idx = 0;
            foreach (var word in words)
            {
                if ( word == keyword.ToLower() )
				{
					positions.Add(idx);
				}
				++idx;
            }

            return positions;
        }
    }
}
