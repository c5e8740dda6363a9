using ElveNix.IO;

namespace ElveNix
{
    /// <summary>
    /// Holds what every parser needs: the sync settings and, optionally, the metrics to record to.
    /// </summary>
    public abstract class ParserBase
    {
        protected SyncData syncData;
        protected App.Metrics.IMetrics metrics;

        protected ParserBase(SyncData syncData)
        {
            this.syncData = syncData;
        }

        protected ParserBase(SyncData syncData, App.Metrics.IMetrics metrics) : this(syncData)
        {
            this.metrics = metrics;
        }
    }
}
