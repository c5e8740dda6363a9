/*
 * Splits text into words: SimpleTokenizer first breaks the input into pieces, then each piece is
 * segmented by dynamic programming so that the summed dictionary cost of its words is lowest.
 * Backtracking rebuilds the words, joining adjacent digit runs and a trailing "'s" onto the word
 * before them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElveNix.ML {
	public class NinjaTokenizer : ITokenizer {
		private readonly NinjaTokenizerModel model;

		public NinjaTokenizer(string[] model) : this(new NinjaTokenizerModel(model)) { }
		public NinjaTokenizer(NinjaTokenizerModel model) {
			this.model = model;
		}

		public IEnumerable<string> Split(string s) {
			SimpleTokenizer simpleTokenizer = new SimpleTokenizer();
			IEnumerable<string> strings = simpleTokenizer.Split(s);

			foreach (string subString in strings) {
				IEnumerable<string> tokenizeStrings = Tokenize(subString);
				foreach (string token in tokenizeStrings) {
					yield return token;
				}
			}
		}

		private IEnumerable<string> Tokenize(string s) {
			List<string> words = new List<string>();

			string lowerStr = s.ToLower();
			List<Tuple<double, int>> list = new List<Tuple<double, int>> { Tuple.Create(0.0, -1) };

			//1. find the minimum cost and its split point
			for (int i = 1; i < lowerStr.Length + 1; i++) {
				// If no dictionary word ends here, the fallback is a single character costing
				// 9e+09 more than the previous position, so every piece still gets a split.
				double curMinCost = list[i - 1].Item1 + 9e+09;
				int curMinSplitPoint = i - 1;

				// Only substrings up to MaxWordLength long are tried, and the start is clamped at
				// 0.
				for (int j = i - model.MaxWordLength > 0 ? i - model.MaxWordLength : 0; j < i; j++) {
					string sub = lowerStr.Substring(j, i - j);

					if (model.CostDictionary.ContainsKey(sub)) {
						double curCost = list[j].Item1 + model.CostDictionary[sub];
						if (curMinCost > curCost) {
							curMinCost = curCost;
							curMinSplitPoint = j;
						}
					}
				}

				list.Add(Tuple.Create(curMinCost, curMinSplitPoint));
			}

			//2. quick backtrack
			for (int? i = s.Length; i > 0; i = list[i.Value].Item2) {
				int pos = list[i.Value].Item2;
				string word = s.Substring(pos, i.Value - pos);
				if (words.Count > 0) {
					//2.1 join digits and a trailing "'s" onto the preceding word
					if (IsDigit(word + words[words.Count - 1]) || words[words.Count - 1] == "'s") {
						words[words.Count - 1] = word + words[words.Count - 1]; continue;
					}
				}

				words.Add(word);
			}

			// Words were collected from the end backwards.
			words.Reverse();

			return words.Where(r => r != string.Empty).ToList();
		}

		private bool IsDigit(string s) {
			for (int i = 0; i < s.Length; i++) {
				if (!char.IsDigit(s[i])) {
					return false;
				}
			}

			return true;
		}
	}
}
