/*
 * Declares analysis of a typed body string, identified by id, into ParsedBody.
 */
using NLog;
using ElveNix.Crypto;
using ElveNix.IO;

namespace ElveNix.Analyse
{
    public interface IBodyAnalyser
    {
        ParsedBody Analyse(string id, string body, BodyType bodyType);


    }
}
