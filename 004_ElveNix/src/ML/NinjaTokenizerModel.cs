using System;
using System.Collections.Generic;
using System.Linq;

namespace ElveNix.ML
{
    /// <summary>
    /// Word costs for NinjaTokenizer from a word list ordered by frequency, most frequent first:
    /// the word at rank r costs log((r + 1) * log(N)), so common words are cheap.
    /// </summary>
    public class NinjaTokenizerModel
    {
        public Dictionary<string, double> CostDictionary { get; }

        public int MaxWordLength { get; }

        public NinjaTokenizerModel(string[] words)
        {
            CostDictionary = new Dictionary<string, double>();
            double logCount = Math.Log(words.Length);
            for (int rank = 0; rank < words.Length; rank++)
            {
                if (!CostDictionary.ContainsKey(words[rank]))
                {
                    CostDictionary.Add(words[rank], Math.Log((rank + 1) * logCount));
                }
            }
            MaxWordLength = words.Length == 0 ? 0 : words.Max(w => w.Length);
        }
    }
}
