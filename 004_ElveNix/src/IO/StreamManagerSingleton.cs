/*
 * Holds one process-wide RecyclableMemoryStreamManager, created lazily on the first Instance
 * access, and reports its activity through App.Metrics. The manager's StreamLength and UsageReport
 * events feed a histogram of stream lengths and four gauges of pool usage. Metrics can be assigned
 * before or after the manager exists, since the handlers read it at each event; while it is null,
 * nothing is recorded.
 */
using App.Metrics;
using App.Metrics.Histogram;
using App.Metrics.ReservoirSampling.Uniform;
using App.Metrics.Gauge;
using System;
using Microsoft.IO;
using App.Metrics.ReservoirSampling;

namespace ElveNix.IO
{
    public static class StreamManagerSingleton
    {
        /// <summary>
        /// Lazy in its default mode runs InitManager once even under concurrent first access, so
        /// every caller shares one manager and its pools.
        /// </summary>
        private static readonly Lazy<RecyclableMemoryStreamManager> Manager = new Lazy<RecyclableMemoryStreamManager>(InitManager);

        /// <summary>
        /// Stream lengths are sampled into a uniform reservoir that holds at most 2056 values.
        /// </summary>
        private static readonly HistogramOptions StreamLengthHistogram = new HistogramOptions()
        {
            Name = "Memory Pool Stream Length Size Bytes",
            MeasurementUnit = Unit.Bytes,
            Reservoir = () => new DefaultAlgorithmRReservoir(2056),
        };

        private static readonly GaugeOptions SmallPoolInUseGauge = new GaugeOptions()
        {
            Name = "Memory Pool Small Pool In Use Bytes",
            MeasurementUnit = Unit.Bytes,
        };

        private static readonly GaugeOptions SmallPoolFreeGauge = new GaugeOptions()
        {
            Name = "Memory Pool Small Pool Free Bytes",
            MeasurementUnit = Unit.Bytes,
        };

        private static readonly GaugeOptions LargePoolInUseGauge = new GaugeOptions()
        {
            Name = "Memory Pool Large Pool In Use Bytes",
            MeasurementUnit = Unit.Bytes,
        };

        private static readonly GaugeOptions LargePoolFreeGauge = new GaugeOptions()
        {
            Name = "Memory Pool Large Pool Free Bytes",
            MeasurementUnit = Unit.Bytes,
        };

        public static IMetrics Metrics { get; set; }

        private static RecyclableMemoryStreamManager InitManager()
        {
            // Caps the idle pools: at most 64 * 1024 * 1024 = 67,108,864 bytes of free large
            // buffers and 100 * 1024 = 102,400 bytes of free small blocks are kept for reuse, and
            // buffers returned past those limits are left to the garbage collector.
            var manager = new RecyclableMemoryStreamManager
            {
                AggressiveBufferReturn = true,
                MaximumFreeLargePoolBytes = 64 * 1024 * 1024,
                MaximumFreeSmallPoolBytes = 100 * 1024,
            };
            
            // The handlers are attached before Lazy publishes the manager, so no event from any
            // stream it creates is missed.
            manager.StreamLength += Manager_StreamLength;
            manager.UsageReport += Manager_UsageReport;
            return manager;
        }

        private static void Manager_StreamLength(object sender, RecyclableMemoryStreamManager.StreamLengthEventArgs e)
        {
            Metrics?.Measure.Histogram.Update(StreamLengthHistogram, e.Length);
        }

        private static void Manager_UsageReport(object sender, RecyclableMemoryStreamManager.UsageReportEventArgs e)
        {
            // Each report overwrites all four gauges with the pool's current byte counts.
            Metrics?.Measure.Gauge.SetValue(SmallPoolInUseGauge, e.SmallPoolInUseBytes);
            Metrics?.Measure.Gauge.SetValue(SmallPoolFreeGauge, e.SmallPoolFreeBytes);
            Metrics?.Measure.Gauge.SetValue(LargePoolInUseGauge, e.LargePoolInUseBytes);
            Metrics?.Measure.Gauge.SetValue(LargePoolFreeGauge, e.LargePoolFreeBytes);
        }

        public static RecyclableMemoryStreamManager Instance => Manager.Value;
    }
}
