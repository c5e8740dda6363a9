/*
 * Looks up shared hash instances by name from a static map holding only EmailHash_V1, and an
 * unknown name returns null. The latest version is that same V1 instance, so callers share one
 * object.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElveNix.Crypto
{
    public class EmailHashFactory : IEmailHashFactory
    {
        private static readonly string CurrentLastVersion = "EmailHash_V1";
        static readonly Dictionary<string, IEmailHash> algorithms = new Dictionary<string, IEmailHash>()
        {
            { "EmailHash_V1", new EmailHashV1()}
        };

        public IEmailHash GetEmailHash(string emailHashName)
        {
            if (algorithms.ContainsKey(emailHashName))
                return algorithms[emailHashName];
            return null;
        }

        public IEmailHash GetLatestEmailHashVersion()
        {
            if (algorithms.Any() && algorithms.ContainsKey(CurrentLastVersion))
                return algorithms[CurrentLastVersion];
            return null;
        }
    }
}
