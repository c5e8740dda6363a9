/*
 * Hands a subject's id and text to a subject analyser and returns the analyser's result, with
 * debug log lines before and after the call. The analyser comes from the virtual GetAnalyser, so a
 * subclass can supply a different one.
 */
using NLog;
using ElveNix.Analyse;
using ElveNix.IO;

namespace ElveNix
{
    /// <summary>
    /// Parses a subject by handing it to the subject analyser.
    /// </summary>
    public class SubjectParser : ParserBase
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        protected virtual ISubjectAnalyser GetAnalyser()
        {
            return new SubjectAnalyser(syncData);
        }

        public SubjectParser(SyncData syncData) : base(syncData)
        {
        }

        public SubjectParser(SyncData syncData, App.Metrics.IMetrics metrics) : base(syncData, metrics)
        {
        }

        public ParsedSubject Parse(Subject subject)
        {
            logger.Debug("Parsing of subject started. Id: {id}", subject.Id);

            // A new analyser is built on every Parse call from the current syncData.
            ParsedSubject result = GetAnalyser().Analyse(subject.Id, subject.SubjectText);

            logger.Debug("Parsing of subject ended. Id: {id}", subject.Id);

            return result;
        }
    }
}
