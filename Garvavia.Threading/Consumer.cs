using System;
using System.Collections.Generic;
using System.Threading;
using System.Globalization;

namespace Garvavia.Threading
{
    /// <summary>
    /// Starts no thread itself: call SetupAndStartThreads once the consumer is built, so ConsumeItem
    /// never runs before a derived constructor has finished. Each worker takes items from the shared
    /// queue and passes them to ConsumeItem.
    /// </summary>
    public class Consumer<T> where T : class, ICloneable
    {
        private readonly List<System.Threading.Thread> m_BackgroundThreads = new List<System.Threading.Thread>();
        private IConsumerProducerQueue<T> m_ConsumerProducerQueue;
        private int m_MaxThreadCount = 1;
        private bool m_ShutDownFlag;

        public Consumer(IConsumerProducerQueue<T> queue)
        {
            m_ConsumerProducerQueue = queue;
            m_ShutDownFlag = false;
        }

        public IConsumerProducerQueue<T> ConsumerProducerQueue
        {
            get { return m_ConsumerProducerQueue; }
            set { m_ConsumerProducerQueue = value; }
        }

        /// <summary>
        /// Counts threads neither finished nor blocked, so a thread waiting in WaitForQueuedItem
        /// counts as sleeping here.
        /// </summary>
        public int ThreadsRunning
        {
            get
            {
                int count = 0;
                foreach (var thread in m_BackgroundThreads)
                {
                    if ((thread.ThreadState & ThreadState.Aborted) == 0)
                        if ((thread.ThreadState & ThreadState.Stopped) == 0)
                            if ((thread.ThreadState & ThreadState.WaitSleepJoin) == 0)
                                count++;
                }
                return count;
            }
        }

        public int ThreadsSleeping
        {
            get
            {
                int count = 0;
                foreach (var thread in m_BackgroundThreads)
                {
                    if ((thread.ThreadState & ThreadState.WaitSleepJoin) != 0)
                        count++;
                }
                return count;
            }
        }

        public int BackgroundThreadCount
        {
            get { return m_BackgroundThreads.Count; }
        }

        public virtual void OnItemRetrieved(ThreadingEventArgs<T> e)
        {
            if (ItemRetrieved != null) ItemRetrieved(this, e);
        }

        /// <summary>
        /// This will force all background threads to be aborted
        /// </summary>
        public void ShutDownThreads()
        {
            m_ShutDownFlag = true;
            // now force all the threads to abort, just in case, this
            // should mean there are no sleeping threads when this function is called
            foreach (Thread thread in m_BackgroundThreads)
            {
                thread.Abort();
            }
        }

        /// <summary>
        /// Each call adds another m_MaxThreadCount threads on top of any already running.
        /// </summary>
        public void SetupAndStartThreads()
        {
            for (var i = 0; i < m_MaxThreadCount; i++)
            {
                var newBackgroundThread = new Thread(BackgroundActionHandler);
                // Fixed culture so formatting and parsing in consumers do not depend on the
                // host machine's settings.
                newBackgroundThread.CurrentCulture = new CultureInfo("en-US");
                newBackgroundThread.CurrentUICulture = new CultureInfo("en-US");
                newBackgroundThread.IsBackground = true;

                m_BackgroundThreads.Add(newBackgroundThread);
                newBackgroundThread.Start();
            }
        }

        /// <summary>
        /// Polls every 10 ms. It returns once every worker is blocked or finished, not when the
        /// queue is empty.
        /// </summary>
        public void WaitTillAllThreadsSleeping()
        {
            while (ThreadsRunning != 0)
            {
                Thread.Sleep(10);
            }
        }

        private void BackgroundActionHandler()
        {
            try
            {
                while (!m_ShutDownFlag)
                {
                    // Wait for the next item in the Scheduler queue, this call will block till
                    // there is an item to process.
                    var itemToProcess = m_ConsumerProducerQueue.WaitForQueuedItem();
                    try
                    {
                        var e = new ThreadingEventArgs<T>();
                        // Listeners get a clone, so changes they make never reach the item handed to
                        // ConsumeItem.
                        e.Item = (T) itemToProcess.Clone();
                        OnItemRetrieved(e);
                        ConsumeItem(itemToProcess);
                    }
                    catch (Exception)
                    {
                        // a failing item must not end the worker (and with it the process),
                        // the next item is still taken.
                    }
                }
            }
            catch (ThreadAbortException)
            {
                //ignored as this just means we are shutting the
                //threads down...
            }
        }

        public virtual void ConsumeItem(T item)
        {
        }

        protected ItemEvent ItemRetrieved;
        protected delegate void ItemEvent(object sender, ThreadingEventArgs<T> e);
    }
}
