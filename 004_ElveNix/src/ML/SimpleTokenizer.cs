using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElveNix.ML
{
    /// <summary>
    /// Splits text at every run of characters that are not word characters or apostrophes.
    /// </summary>
    public class SimpleTokenizer : ITokenizer
    {
        private static readonly Regex separator = new Regex(@"[^\w']+");

        public IEnumerable<string> Split(string s)
        {
            return separator.Split(s).Where(t => t.Length > 0);
        }
    }
}
