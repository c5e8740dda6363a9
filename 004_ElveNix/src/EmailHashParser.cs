/*
 * Computes a hash over email headers, given either as separate lines or as a single string, and
 * wraps it in a ParsedEmailHash.
 */
using System;
using System.Collections.Generic;
using NLog;
using ElveNix.Crypto;
using ElveNix.IO;

namespace ElveNix
{
    public class EmailHashParser
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The overloads without a strategy ask a new EmailHashFactory for the latest hash version
        /// on each call, then delegate to the matching overload.
        /// </summary>
        public ParsedEmailHash Parse(IEnumerable<String> headers)
        {
            var factory = new EmailHashFactory();
            var hashStrategy = factory.GetLatestEmailHashVersion();
            return Parse(headers, hashStrategy);
        }

        public ParsedEmailHash Parse(IEnumerable<String> headers, IEmailHash hashStrategy)
        {
            // The id is a new random GUID used only to pair the log lines; it is not derived from
            // the headers, so hashing the same headers twice gives equal Hash values but different
            // ids.
            var id = Guid.NewGuid().ToString();
            
            logger.Debug("Parsing of email hash started. Id: {id}", id);

            String hash = hashStrategy.ComputeHash(headers);

            logger.Debug("Parsing of email hash. Id: {id}", id);
            
            // Version stores the strategy's name so a stored hash can be matched to the algorithm
            // that produced it.
            return new ParsedEmailHash {
                Id = id,
                Hash = hash,
                Version = hashStrategy.EmailHashName
            };
        }

        public ParsedEmailHash Parse(String headers)
        {
            var factory = new EmailHashFactory();

            var hashStrategy = factory.GetLatestEmailHashVersion();
            return Parse(headers, hashStrategy);
        }

        public ParsedEmailHash Parse(String headers, IEmailHash hashStrategy)
        {
            var id = Guid.NewGuid().ToString();

            logger.Debug("Parsing of email hash started. Id: {id}", id);
            String hash = hashStrategy.ComputeHash(headers);

            logger.Debug("Parsing of email hash. Id: {id}", id);
            
            return new ParsedEmailHash {
                Id = id,
                Hash = hash,
                Version = hashStrategy.EmailHashName
            };
        }
    }
}
