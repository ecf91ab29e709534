using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Garvavia.Logging;
using Garvavia.Threading;
using Xunit;

namespace Garvavia.Tests
{
    public class Job : ICloneable
    {
        public string Name;
        public Job(string name) { Name = name; }
        public object Clone() { return new Job(Name); }
    }

    public class JobQueue : ConstraintBasedQueue<Job>
    {
        public JobQueue(Predicate<Job> constraint) : base(null, constraint) { }
    }

    public class JobConsumer : Consumer<Job>
    {
        public readonly List<Job> Consumed = new List<Job>();
        public readonly List<Job> Retrieved = new List<Job>();
        public JobConsumer(IConsumerProducerQueue<Job> queue) : base(queue)
        {
            ItemRetrieved += (s, e) => { lock (Retrieved) Retrieved.Add(e.Item); };
            SetupAndStartThreads();
        }
        public override void ConsumeItem(Job item) { lock (Consumed) Consumed.Add(item); }
    }

    public class PrefixConsumer : Consumer<Job>
    {
        public readonly List<string> Consumed = new List<string>();
        readonly string m_Prefix;
        public PrefixConsumer(IConsumerProducerQueue<Job> queue, string prefix) : base(queue)
        {
            Thread.Sleep(300); // a constructor that takes a while
            m_Prefix = prefix;
            SetupAndStartThreads();
        }
        public override void ConsumeItem(Job item)
        {
            if (item.Name == "bad") throw new InvalidOperationException();
            lock (Consumed) Consumed.Add(m_Prefix + item.Name + (Thread.CurrentThread.IsBackground ? " background" : ""));
        }
    }

    public class ThreadingTests
    {
        internal static void WaitUntil(Func<bool> condition)
        {
            var sw = Stopwatch.StartNew();
            while (!condition())
            {
                Assert.True(sw.Elapsed < TimeSpan.FromSeconds(10), "timed out");
                Thread.Sleep(10);
            }
        }

        [Fact]
        public void ProcessQueue_HandlesItemsInOrderOnOneWorker_AndGoesOnAfterErrors()
        {
            var queue = new ProcessQueue<string>();
            var seen = new List<string>();
            var threads = new HashSet<int>();
            var errors = new List<string>();
            queue.ProcessItem += (s, e) =>
            {
                threads.Add(Thread.CurrentThread.ManagedThreadId);
                if (e.Item == "bad") throw new InvalidOperationException();
                seen.Add("item " + e.Item);
            };
            queue.ProcessSuccess += (s, e) => seen.Add("done " + e.Item);
            queue.ErrorProcessing += (s, e) => errors.Add(e.Item + ":" + e.Except.GetType().Name);
            queue.Start();
            var producers = new[] { "a", "bad", "b" }.Select(x => new Thread(() => queue.QueueItemToProcess(x))).ToList();
            foreach (var p in producers) { p.Start(); p.Join(); }
            WaitUntil(() => seen.Count == 4);
            queue.Stop();

            Assert.Equal(new[] { "item a", "done a", "item b", "done b" }, seen);
            Assert.Equal(new[] { "bad:InvalidOperationException" }, errors);
            Assert.Single(threads);
            Assert.DoesNotContain(Thread.CurrentThread.ManagedThreadId, threads);
        }

        [Fact]
        public void ProcessQueue_StopEndsTheWorker()
        {
            var queue = new ProcessQueue<string>();
            Thread worker = null;
            queue.ProcessItem += (s, e) => worker = Thread.CurrentThread;
            queue.Start();
            queue.QueueItemToProcess("x");
            WaitUntil(() => worker != null && queue.WaitingForMessage);
            queue.Stop();
            Assert.True(worker.Join(5000));
        }

        [Fact]
        public void ProcessQueue_BackgroundWorker_HandsOnOnlyQueuedValues()
        {
            var queue = new ProcessQueue<int>("Numbers", true);
            var seen = new List<string>();
            queue.ProcessItem += (s, e) => seen.Add(e.Item + (Thread.CurrentThread.IsBackground ? " background" : ""));
            queue.Start();
            queue.QueueItemToProcess(1);
            queue.QueueItemToProcess(2);
            WaitUntil(() => seen.Count >= 2 && queue.WaitingForMessage);
            queue.Stop();
            Assert.Equal(new[] { "1 background", "2 background" }, seen);
        }

        [Fact]
        public void StopBeforeStart_ReturnsQuietly()
        {
            new ProcessQueue<string>().Stop();
            new ProcessElement<Job>().Stop();
        }

        [Fact]
        public void ProcessElement_InitOnce_NewerItemReplacesPending_ErrorsReported()
        {
            var element = new ProcessElement<Job>();
            var inits = new List<int>();
            var seen = new List<string>();
            var errors = new List<string>();
            var gate = new ManualResetEvent(false);
            var busy = new ManualResetEvent(false);
            element.Init += (s, e) => inits.Add(Thread.CurrentThread.ManagedThreadId);
            element.ProcessItem += (s, e) =>
            {
                if (e.Item.Name == "first") { busy.Set(); gate.WaitOne(); }
                if (e.Item.Name == "bad") throw new ArgumentException();
                seen.Add(e.Item.Name);
            };
            element.ErrorProcessing += (s, e) => errors.Add(e.Item.Name);
            element.Start();
            WaitUntil(() => element.WaitingForMessage);
            element.QueueItemToProcess(new Job("first"));
            Assert.True(busy.WaitOne(10000));
            element.QueueItemToProcess(new Job("replaced"));
            element.QueueItemToProcess(new Job("newest"));
            gate.Set();
            WaitUntil(() => seen.Count == 2 && element.WaitingForMessage);
            element.QueueItemToProcess(new Job("bad"));
            WaitUntil(() => errors.Count == 1);
            element.QueueItemToProcess(new Job("after"));
            WaitUntil(() => seen.Count == 3);
            element.Stop();

            Assert.Equal(new[] { "first", "newest", "after" }, seen);
            Assert.Equal(new[] { "bad" }, errors);
            Assert.Single(inits);
            Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, inits[0]);
        }

        [Fact]
        public void ConstraintBasedQueue_ConsumersTakeItemsInOrder_AndListenersGetClones()
        {
            var queue = new JobQueue(null);
            var added = new List<Job>();
            queue.ItemAdded += (s, e) => added.Add(e.Item);
            var consumer = new JobConsumer(queue);
            WaitUntil(() => consumer.ThreadsSleeping == 1);
            var a = new Job("a");
            Assert.False(queue.EnqueueItem(null));
            foreach (var job in new[] { a, new Job("b"), new Job("c") })
                Assert.True(queue.EnqueueItem(job));
            WaitUntil(() => consumer.Consumed.Count == 3);

            Assert.Equal(new[] { "a", "b", "c" }, consumer.Consumed.Select(j => j.Name));
            Assert.Same(a, consumer.Consumed[0]);
            Assert.Equal(new[] { "a", "b", "c" }, consumer.Retrieved.Select(j => j.Name));
            Assert.NotSame(a, consumer.Retrieved[0]);
            Assert.Equal(new[] { "a", "b", "c" }, added.Select(j => j.Name));
            Assert.NotSame(a, added[0]);

            WaitUntil(() => consumer.ThreadsSleeping == 1);
            consumer.ShutDownThreads();
            WaitUntil(() => consumer.ThreadsSleeping == 0);
            queue.EnqueueItem(new Job("late"));
            Thread.Sleep(200);
            Assert.Equal(1, queue.Count);
            Assert.Equal(3, consumer.Consumed.Count);
        }

        [Fact]
        public void Consumer_StartsAfterItsConstructor_OnBackgroundWorkers_AndGoesOnAfterAFailingItem()
        {
            var queue = new JobQueue(null);
            foreach (var name in new[] { "a", "bad", "b" })
                queue.EnqueueItem(new Job(name));
            var consumer = new PrefixConsumer(queue, "p:");
            WaitUntil(() => consumer.Consumed.Count == 2);
            Assert.Equal(new[] { "p:a background", "p:b background" }, consumer.Consumed);
            WaitUntil(() => consumer.ThreadsRunning == 0 && consumer.ThreadsSleeping == 1);
            consumer.ShutDownThreads();
            WaitUntil(() => consumer.ThreadsRunning == 0 && consumer.ThreadsSleeping == 0);
        }

        [Fact]
        public void ConstraintBasedQueue_RemoveWhileOthersEnqueue_LosesNoItem()
        {
            var queue = new JobQueue(null);
            var producers = Enumerable.Range(0, 4).Select(n => new Thread(() =>
            {
                for (var i = 0; i < 100000; i++) queue.EnqueueItem(new Job("x"));
            })).ToList();
            producers.ForEach(p => p.Start());
            var removed = 0;
            while (producers.Any(p => p.IsAlive))
                removed += queue.RemoveEnqueuedItems().Count();
            removed += queue.RemoveEnqueuedItems().Count();
            Assert.Equal(400000, removed);
        }

        [Fact]
        public void ConstraintBasedQueue_ConstraintPicksFirstAllowedItem_AndRemoveEmptiesIt()
        {
            var queue = new JobQueue(j => j.Name.StartsWith("ok"));
            queue.EnqueueItem(new Job("held"));
            queue.EnqueueItem(new Job("ok1"));
            Assert.Equal("ok1", queue.WaitForQueuedItem().Name);
            queue.EnqueueItem(new Job("ok2"));
            Assert.Equal(new[] { "held", "ok2" }, queue.CurrentlyEnqueuedFiles.Select(j => j.Name));
            Assert.Equal(new[] { "held", "ok2" }, queue.RemoveEnqueuedItems().Select(j => j.Name));
            Assert.Equal(0, queue.Count);
        }

#pragma warning disable 612
        [Fact]
        public void ProducerConsumerQueue_RunsEachTaskInOrder_BeforeDisposeReturns()
        {
            var done = new List<string>();
            using (var queue = new ProducerConsumerQueue<string>(t => { Thread.Sleep(20); done.Add(t); }))
            {
                foreach (var t in new[] { "1", "2", "3" })
                    queue.EnqueueTask(t);
            }
            Assert.Equal(new[] { "1", "2", "3" }, done);
        }
#pragma warning restore 612

        [Fact]
        public void LogSystem_EntriesWrittenThroughTheIndexerLandInTheFile()
        {
            var path = Path.GetTempFileName();
            try
            {
                var log = new LogSystem();
                log.AddLog(LogSystem.MainTextLogKey, new FileLog(path));
                log[LogSystem.MainTextLogKey].WriteEntry("first entry", EventLogEntryType.Error);
                log[LogSystem.MainTextLogKey].WriteEntry("second entry", EventLogEntryType.Information);
                var lines = File.ReadAllLines(path);
                Assert.Equal(2, lines.Length);
                Assert.EndsWith("\tError\tfirst entry", lines[0]);
                Assert.EndsWith("\tInformation\tsecond entry", lines[1]);
            }
            finally { File.Delete(path); }
        }
    }
}
