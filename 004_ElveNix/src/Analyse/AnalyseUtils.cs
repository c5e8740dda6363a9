/*
 * Splits text into lowercase words using one regex.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ElveNix.Analyse
{
    public class AnalyseUtils
    {

        public static List<string> ExtractWords(string input)
        {
            // The lookbehind rejects a digit as the first character, so "3rd x-ray" yields "rd"
            // and "x-ray".
            Regex regex = new Regex(@"\w(?<!\d)[\w'-]*", RegexOptions.IgnoreCase);
            MatchCollection matches = regex.Matches(input);

            List<string> words = new List<string>();
            foreach (Match m in matches)
            {
                words.Add(m.Value.ToLower());
            }

            return words;

        }

    }
}
