/*
 * Tests three shared utilities. PersistentConcurrentQueue must keep its order and contents in a
 * file across new instances. ReleaseComObject must leave ordinary objects and null alone.
 * WindowsAPIManager.UIContext must capture the thread on which Initialize runs. The UI test runs
 * its own message loop on a background thread through LoopContext, so work sent to the captured
 * context runs there.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using Xunit;
using Zenbetra.Common.Extensions;
using Zenbetra.Common.Utilities;
using Zenbetra.Common.Windows;

namespace Zenbetra.Tests.Common
{
    public class CommonTests
    {
        /// <summary>
        /// Dequeues until the queue reports empty, collecting keys in dequeue order.
        /// </summary>
        private static List<string> Drain(PersistentConcurrentQueue<KeyValuePair<string, DateTime>> queue)
        {
            var items = new List<string>();
            while (queue.TryDequeue(out var item))
                items.Add(item.Key);
            return items;
        }

        [Fact]
        public void PersistentQueue_KeepsOrderAcrossInstancesAndDequeues()
        {
            // The random folder doesn't exist yet, so each run starts with no stored file.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "ids.json");
            var queue = new PersistentConcurrentQueue<KeyValuePair<string, DateTime>>(path);
            foreach (string id in new[] { "a", "b", "c", "d", "e" })
                queue.Enqueue(new KeyValuePair<string, DateTime>(id, new DateTime(2024, 1, 2)));
            Assert.True(queue.TryDequeue(out var first));
            Assert.Equal("a", first.Key);

            var reopened = new PersistentConcurrentQueue<KeyValuePair<string, DateTime>>(path);
            // Five items were enqueued and one dequeued, so a new instance on the same file reads
            // 4.
            Assert.Equal(4, reopened.Count);
            // TryPeekLast gives the most recently enqueued item, and its DateTime value survives
            // the round trip through the file.
            Assert.True(reopened.TryPeekLast(out var last));
            Assert.Equal("e", last.Key);
            Assert.Equal(new DateTime(2024, 1, 2), last.Value);

            // Dequeues past half the content rewrite the file; the rest must stay in order.
            reopened.TryDequeue(out _);
            reopened.TryDequeue(out _);
            reopened.TryDequeue(out _);
            reopened.Enqueue(new KeyValuePair<string, DateTime>("f", DateTime.MinValue));
            // After the three dequeues only "e" is left; "f" is appended and Reverse then gives f,
            // e.
            reopened.Reverse();
            // A fresh instance drains f then e, so the reversed order was written to the file.
            Assert.Equal(new[] { "f", "e" }, Drain(new PersistentConcurrentQueue<KeyValuePair<string, DateTime>>(path)));
            // The drain itself was persisted, so one more instance on the same file starts empty.
            Assert.True(new PersistentConcurrentQueue<KeyValuePair<string, DateTime>>(path).IsEmpty);
        }

        [Fact]
        public void ReleaseComObject_LeavesManagedObjectAlone()
        {
            var managed = new List<int> { 1 };
            // A List is not a COM object, so the call must leave it untouched; the null call below
            // must not throw.
            managed.ReleaseComObject();
            ObjectExtensions.ReleaseComObject<object>(null);
            Assert.Single(managed);
        }

        private sealed class LoopContext : SynchronizationContext
        {
            public readonly BlockingCollection<Action> Work = new BlockingCollection<Action>();

            /// <summary>
            /// Queues the callback for the loop thread and blocks the caller until it has run
            /// there.
            /// </summary>
            public override void Send(SendOrPostCallback d, object state)
            {
                using (var done = new ManualResetEventSlim())
                {
                    Work.Add(() => { d(state); done.Set(); });
                    done.Wait();
                }
            }
        }

        [Fact]
        public void UIContext_SendRunsOnInitialisingThread()
        {
            var context = new LoopContext();
            var ready = new ManualResetEventSlim();
            int uiThreadId = 0;
            // The thread installs LoopContext before Initialize so that Initialize captures this
            // context and this thread's id; it then runs queued work until adding is completed.
            var ui = new Thread(() =>
            {
                SynchronizationContext.SetSynchronizationContext(context);
                WindowsAPIManager.UIContext.Initialize();
                uiThreadId = Thread.CurrentThread.ManagedThreadId;
                ready.Set();
                foreach (var work in context.Work.GetConsumingEnumerable())
                    work();
            }) { IsBackground = true };
            ui.Start();
            ready.Wait();

            int ranOn = 0;
            // Send blocks the test thread until the UI thread has run the lambda, so ranOn is set
            // before it is read.
            WindowsAPIManager.UIContext.Context.Send(_ => ranOn = Thread.CurrentThread.ManagedThreadId, null);
            // Completing the collection ends the consuming loop, and the UI thread exits.
            context.Work.CompleteAdding();

            Assert.Equal(uiThreadId, ranOn);
            Assert.Equal(uiThreadId, WindowsAPIManager.UIContext.MainThreadID);
        }
    }
}
