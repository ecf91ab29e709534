/*
 * Runs one dedicated thread that processes items in FIFO order from a locked queue filled by
 * QueueItemToProcess. An auto-reset event wakes the worker. Because the worker waits only when the
 * queue is empty, several items queued under one signal are all drained before it sleeps again.
 * Each item raises ProcessItem and then ProcessSuccess, or ErrorProcessing if a handler throws.
 * Nothing runs until Start is called; Stop sets the quit flag and signals the event so an idle
 * worker wakes and leaves.
 */
using System;
using System.Threading;
using System.Globalization;
using System.Collections.Generic;

namespace Garvavia.Threading
{
	public class ProcessQueue<T>
	{
       readonly Thread m_Thread;
        readonly AutoResetEvent m_ProcessingFlag = new AutoResetEvent(false);
        readonly Queue<T> m_ItemsToProcess = new Queue<T>();
        volatile bool m_QuiteFlag;
        volatile bool m_WaitingForProccessing;

        public ProcessQueue() : this("Process Queue")
		{
		}

        public ProcessQueue(string threadName) : this(threadName, false)
        {
        }
        public ProcessQueue(string threadName, bool makeBackground)
		{
			// A background thread does not keep the process alive; the shorter constructors make a
			// foreground thread.
			m_Thread = new Thread(QueueProcessingThread){Name=threadName, IsBackground=makeBackground};
            m_Thread.CurrentCulture = new CultureInfo("en-US");
            m_Thread.CurrentUICulture = new CultureInfo("en-US");
		}
		
		
        public bool WaitingForMessage { get { return m_WaitingForProccessing; } }

        public event EventHandler<ErrorThreadingEventArgs<T>> ErrorProcessing;
        public event EventHandler<ThreadingEventArgs<T>> ProcessSuccess;
        public event EventHandler<ThreadingEventArgs<T>> ProcessItem;

        protected void OnProcessItem(T item)
		{
			if (this.ProcessItem == null)
			{
				return;	
			}
            var e = new ThreadingEventArgs<T>(item);
			ProcessItem(this, e);
		}

		protected void OnErrorProcessing(T item, Exception e)
		{
			if (this.ErrorProcessing == null)
			{
				return;	
			}
            var eventargs = new ErrorThreadingEventArgs<T>(item, e);
			ErrorProcessing(this, eventargs);
		}
		protected void OnProcessSuccess(T item)
		{
			if (this.ProcessSuccess == null)
			{
				return;	
			}
            var e = new ThreadingEventArgs<T>(item);
			ProcessSuccess(this, e);
		}


		private void QueueProcessingThread()
		{
            T itemToProcess = default(T);
			do
			{
				try
				{
                    if (this.Count() == 0)
                    {
                        m_WaitingForProccessing = true;
                        m_ProcessingFlag.WaitOne();
                        m_WaitingForProccessing = false;
                    }
                    // A wake-up with nothing queued (Stop, or a signal left from an item already
                    // taken) is skipped; for value types an empty dequeue cannot be told by null.
                    if (this.Count() == 0)
                        continue;
                    // Only this worker dequeues, so the count checked just above is still non-zero
                    // here.
                    itemToProcess = GetItemFromQueue();
                    OnProcessItem(itemToProcess);
					OnProcessSuccess(itemToProcess);
				}
                catch (System.Threading.ThreadAbortException)
                {
                    m_QuiteFlag = true;
                }
                catch (Exception e)
                {
                    OnErrorProcessing(itemToProcess, e);
                }
            } 
            while (m_QuiteFlag==false);
		}

        private T GetItemFromQueue()
        {
            T item;
            lock (m_ItemsToProcess)
            {
                if (m_ItemsToProcess.Count == 0)
                {
                    return default(T);
                }
                item = m_ItemsToProcess.Dequeue();
            }
            return item;
        }

        private int Count()
        {
            int count=0;
            lock (m_ItemsToProcess)
            {
                count = m_ItemsToProcess.Count;
            }
            return count;
        }

        public void QueueItemToProcess(T item)
        {
            lock (m_ItemsToProcess)
            {
                m_ItemsToProcess.Enqueue(item);
            }
            m_ProcessingFlag.Set();
        }


		public void Start()
		{
			// Tested as a flag, so a thread that has already started or stopped is not started
			// again.
			if ((m_Thread.ThreadState & System.Threading.ThreadState.Unstarted) != 0)
			{
				m_Thread.Start();
			}
		}

		public void Stop()
		{	
			m_QuiteFlag=true;
			// Wakes a worker blocked in its wait; it then finds the queue empty, continue jumps to
			// the loop test, and the quit flag ends the loop.
			m_ProcessingFlag.Set();
			// Waits up to 1000 ms for the worker to leave, then aborts it, for example when a
			// handler is still running.
			if (m_Thread.IsAlive && !m_Thread.Join(1000))
				m_Thread.Abort();
		}
        /// <summary>
        /// Sleep on the current thread till all messages dequeued
        /// </summary>
        public void SleepTillAllMessagesDequeued()
        {
            // Spins until the worker reports that it is waiting, which happens only once the queue
            // is empty.
            while (m_WaitingForProccessing == false)
            {
               
            }
        }
	}
}
