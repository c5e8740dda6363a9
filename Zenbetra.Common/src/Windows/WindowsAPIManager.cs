using System;
using System.IO;
using System.Linq;
using System.Threading;
using NLog;

namespace Zenbetra.Common.Windows
{
    public static class WindowsAPIManager
    {
        /// <summary>
        /// The add-in's UI thread: its synchronization context (work is sent there with
        /// Context.Send), its thread id, the lock that orders UI work, and the token that stops
        /// the add-in's background routines.
        /// </summary>
        public static class UIContext
        {
            public static readonly object SyncObject = new object();

            public static SynchronizationContext Context { get; private set; }

            public static CancellationTokenSource CancellationTokenSource { get; } = new CancellationTokenSource();

            public static int MainThreadID { get; private set; }

            /// <summary>
            /// Called on the UI thread: captures its synchronization context and id.
            /// </summary>
            public static void Initialize()
            {
                Context = SynchronizationContext.Current ?? new SynchronizationContext();
                MainThreadID = Thread.CurrentThread.ManagedThreadId;
            }
        }

        public static class WinAPI
        {
            /// <summary>
            /// Whether the drive is a solid state drive. Windows keeps no plain answer for a drive
            /// letter outside device I/O; on Linux the kernel tells it per block device
            /// (/sys/block/*/queue/rotational = 0), and the answer is true when every disk there
            /// is non-rotational. Unknown is false.
            /// </summary>
            public static bool IsSolidStateDrive(char driveLetter, ILogger logger)
            {
                try
                {
                    var disks = Directory.Exists("/sys/block")
                        ? Directory.GetDirectories("/sys/block")
                            .Where(d => !Path.GetFileName(d).StartsWith("loop") && !Path.GetFileName(d).StartsWith("ram"))
                            .Select(d => Path.Combine(d, "queue", "rotational"))
                            .Where(File.Exists)
                            .ToList()
                        : null;
                    if (disks == null || disks.Count == 0)
                        return false;
                    return disks.All(f => File.ReadAllText(f).Trim() == "0");
                }
                catch (Exception ex)
                {
                    logger?.Warn(ex, "Could not tell whether drive {0} is a solid state drive", driveLetter);
                    return false;
                }
            }
        }
    }
}
