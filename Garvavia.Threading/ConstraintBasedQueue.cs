/*
 * Holds items in a locked list that producers fill and consumer threads drain. A consumer takes
 * the first item that an optional predicate accepts, or the oldest item when no predicate is set.
 * EnqueueItem adds an item under the list lock, sets a manual-reset event and calls OnItemAdded.
 * WaitForQueuedItem loops: it takes an item under the same lock, or resets the event when the list
 * is empty and blocks on it. The list object is the lock every member uses.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using Garvavia.Logging;

namespace Garvavia.Threading
{
    public class ConstraintBasedQueue<T> : IConsumerProducerQueue<T> where T : class, ICloneable
    {
        /// <summary>
        /// Stays signalled after an enqueue until a consumer finds the list empty, so one Set can
        /// wake several waiting consumers.
        /// </summary>
        private readonly ManualResetEvent m_ItemInQueueSignaler;



        /// <summary>
        /// The setter takes no lock; WaitForQueuedItem reads the field on each pass, so a new
        /// predicate applies from the next take.
        /// </summary>
        private Predicate<T> m_Constraint;
        private List<T> m_ItemQueue;

        private LogSystem m_Log;

        protected ConstraintBasedQueue(LogSystem log, Predicate<T> constraintCheck)
        {
            Log = log;
            m_ItemQueue = new List<T>();
            m_Constraint = constraintCheck;
            m_ItemInQueueSignaler = new ManualResetEvent(false);
        }

        public Predicate<T> Constraint
        {
            get { return m_Constraint; }
            set { m_Constraint = value; }
        }

        public virtual List<T> CurrentlyEnqueuedFiles
        {
            get
            {
                var clone = new List<T>();
                lock (m_ItemQueue)
                {
                    foreach (var item in m_ItemQueue)
                    {
                        // Each item is cloned while the lock is held, so callers get copies they
                        // can change without touching queued items.
                        clone.Add((T)item.Clone());
                    }
                }
                return clone;
            }
        }

        public virtual int Count
        {
            get
            {
                var count = 0;
                lock (m_ItemQueue)
                {
                    count = m_ItemQueue.Count;
                }
                return count;
            }
        }

        public LogSystem Log
        {
            get { return m_Log; }
            set { m_Log = value; }
        }

        public virtual bool EnqueueItem(T itemToAdd)
        {
            if (itemToAdd == null)
                return false;
            // The event carries a clone made before the item is queued, so handlers cannot alter
            // the instance a consumer will receive.
            var e = new ThreadingEventArgs<T>((T) itemToAdd.Clone());

            lock (m_ItemQueue)
            {
                m_ItemQueue.Add(itemToAdd);
            }
            // Set only after the add has finished under the lock, so a consumer that reset the
            // event on an empty list is still woken.
            m_ItemInQueueSignaler.Set();
            OnItemAdded(e);
            return true;
        }


        /// <summary>
        /// Waits for a link item to be queued
        /// </summary>
        /// <returns></returns>
        public T WaitForQueuedItem()
        {
            T item;
            do
            {
                item = null;

                lock (m_ItemQueue)
                {
                    if (m_ItemQueue.Count != 0)
                    {
                        try
                        {
                            // find next item though the ones that match our requirements of allowed to run
                            if (m_Constraint == null)
                            {
                                item = m_ItemQueue[0];
                            }
                            else
                            {
                                // Find returns the first item in list order that the predicate
                                // accepts, so items it rejects stay queued while later matching
                                // items are taken.
                                item = m_ItemQueue.Find(m_Constraint);
                            }
                            m_ItemQueue.Remove(item);
                        }
                        catch (InvalidOperationException)
                        {
                            item = null;
                            Thread.SpinWait(5);
                        }
                    }
                    else
                    {
                        // Resetting under the lock while the list is empty means a later enqueue,
                        // which takes the same lock, sets the event after this reset and wakes the
                        // waiter.
                        m_ItemInQueueSignaler.Reset();
                    }
                }
                // wait so we don't take 100% cpu
                if (item == null)
                    m_ItemInQueueSignaler.WaitOne();
            } while (item == null);
            return item;
        }

        /// <summary>
        /// Returns a copy and clears the queue in place, so the returned list is not touched by later
        /// enqueues and every thread keeps locking the same list.
        /// </summary>
        public virtual IEnumerable<T> RemoveEnqueuedItems()
        {
            List<T> itemsToReturn;
            // remove all pending files.
            lock (m_ItemQueue)
            {
                // The copy holds the same item references rather than clones, unlike
                // CurrentlyEnqueuedFiles.
                itemsToReturn = new List<T>(m_ItemQueue);
                m_ItemQueue.Clear();
            }

            return itemsToReturn;
        }



        public event ItemEvent ItemAdded;
        public delegate void ItemEvent(object sender, ThreadingEventArgs<T> e);

        protected virtual void OnItemAdded(ThreadingEventArgs<T> e)
        {
            if (ItemAdded != null)
                ItemAdded(this, e);
        }
    }
}
