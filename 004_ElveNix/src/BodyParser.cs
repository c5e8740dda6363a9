/*
 * Wraps the body analyser: Parse passes the body's id, text and type to a freshly created analyser
 * and returns its ParsedBody, logging start and end under the body id. A null body throws at the
 * first log call.
 */
using NLog;
using ElveNix.Analyse;
using ElveNix.IO;

namespace ElveNix
{
    public class BodyParser : ParserBase
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        protected virtual IBodyAnalyser GetAnalyser()
        {
            return new BodyAnalyser(syncData);
        }

        public BodyParser(SyncData syncData) : base(syncData)
        {
        }

        public BodyParser(SyncData syncData, App.Metrics.IMetrics metrics) : base(syncData, metrics)
        {
        }

        public ParsedBody Parse(Body body)
        {
            logger.Debug("Parsing of body started. Id: {id}", body.Id);

            ParsedBody result = GetAnalyser().Analyse(body.Id, body.BodyText, body.BodyType);

            logger.Debug("Parsing of body ended. Id: {id}", body.Id);

            return result;
        }
    }
}
