/*
 * Runs one dedicated thread that processes a single pending item at a time, handed in through
 * QueueItemToProcess. The item sits in a one-slot field guarded by a lock, and an auto-reset event
 * wakes the worker. A newer item queued before the worker reads the slot replaces the older one.
 * For each item the worker raises ProcessItem and then ProcessSuccess, or ErrorProcessing if a
 * handler throws, and it passes a clone of the queued value. Init is raised once on the worker
 * thread before the loop, and nothing runs until Start is called.
 */
using System;
using System.Globalization;

namespace Garvavia.Threading
{
	public class ProcessElement<T> where T : ICloneable
	{
	
		readonly System.Threading.Thread m_Thread;
        readonly System.Threading.AutoResetEvent m_ProcessingFlag = new System.Threading.AutoResetEvent(false);
		T m_ItemToProcess;
        object m_ItemToProcessLock = new object();
		/// <summary>
		/// Checked only after an iteration ends, so a worker blocked on the event does not see it
		/// until it is woken.
		/// </summary>
		volatile bool m_QuiteFlag;
		/// <summary>
		/// True only while the worker is blocked waiting for the next item.
		/// </summary>
		volatile bool m_WaitingForProccessing;
        public ProcessElement() : this("Process Item")
		{
		}

		public ProcessElement(string threadName)
		{
	        m_Thread = new System.Threading.Thread(QueueProcessingThread){Name=threadName};
            m_Thread.CurrentCulture = new CultureInfo("en-US");
            m_Thread.CurrentUICulture = new CultureInfo("en-US");
        }


        public bool WaitingForMessage { get { return m_WaitingForProccessing; } }

      
        public event EventHandler<ErrorThreadingEventArgs<T>> ErrorProcessing;
        public event EventHandler<ThreadingEventArgs<T>> ProcessSuccess;
        public event EventHandler<ThreadingEventArgs<T>> ProcessItem;
        public event EventHandler Init;
      


		protected void OnProcessItem(T item)
		{
			if (this.ProcessItem == null)
			{
				return;	
			}
            var e =new ThreadingEventArgs<T>(item);
			ProcessItem(this, e);
		}

		protected void OnInit()
		{
            if (this.Init == null)
			{
				return;	
			}
            var e = new EventArgs();
            Init(this, e);
		}

		protected void OnErrorProcessing(T item,Exception e)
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
            OnInit();
			do
			{
				try
				{
                    // if there were no items passed to this element for processing,
                    // just wait here.
                    if (itemToProcess == null)
                    {
                        m_WaitingForProccessing = true;
                        m_ProcessingFlag.WaitOne();
                        m_WaitingForProccessing = false;
                    }
                    // After an item has been processed, the loop skips the wait and reads the slot
                    // again, so an item queued during processing is taken at once; an empty slot
                    // gives null, and continue goes to the loop test so the next pass waits.
                    itemToProcess = GetItemFromQueue();
                    if (itemToProcess == null)
                        continue;
                    OnProcessItem(itemToProcess);
					OnProcessSuccess(itemToProcess);
				}
                catch (System.Threading.ThreadAbortException)
                {
                    // Sets the quit flag so the loop condition ends the worker.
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
            // get the item to process to a local so that roving producer threads can
            // add items to the queue in the middle of processing without causeing grief
            T itemToProcess=default(T);
            lock (m_ItemToProcessLock)
            {
                if (m_ItemToProcess != null)
                {
                    // The worker gets a clone, so handlers never see the caller's own instance.
                    itemToProcess = (T)m_ItemToProcess.Clone();
                }
                m_ItemToProcess = default(T);
            }
            return itemToProcess;
        }


        public void QueueItemToProcess(T item)
        {
            // add items to the queue in the middle of processing without causeing grief
            lock (m_ItemToProcessLock)
            {
                m_ItemToProcess = item;
            }
            m_ProcessingFlag.Set();
        }

		public void Start()
		{
			if (m_Thread.ThreadState==System.Threading.ThreadState.Unstarted)
			{
				m_Thread.Start();
			}
		}

		public void Stop()
		{	
			m_QuiteFlag=true;
			// Waits up to 1000 ms for the worker to end, then aborts it; this method does not set
			// the event, so a worker idle in its wait reaches the abort.
			if (m_Thread.IsAlive && !m_Thread.Join(1000))
				m_Thread.Abort();
		}
        /// <summary>
        /// Sleep on the current thread till all messages dequeued
        /// </summary>
        public void SleepTillAllMessagesDequeued()
        {
            // Spins until the worker reports that it is blocked waiting for an item.
            while (m_WaitingForProccessing == false)
            {
                
            }
        }
    }
}
