/*
 * Splits a string into a sequence of string tokens.
 */
using System.Collections.Generic;

namespace ElveNix.ML
{
    public interface ITokenizer
    {
        IEnumerable<string> Split(string s);
    }
}
