/*
 * Parses one Email, or a sequence of Emails, into ParsedEmail results.
 */
using System.Collections.Generic;
using ElveNix.IO;

namespace ElveNix
{
    public interface IEmailParser
    {
        ParsedEmail Parse(Email email);
        IEnumerable<ParsedEmail> Parse(IEnumerable<Email> emails);
    }
}
