/*
 * Runs one worker thread, started by the constructor, that passes queued tasks in FIFO order to
 * the delegate given at construction, or drops them if none was given. Dispose queues a null task
 * as a stop marker and joins the worker, which ends when it dequeues that null, so tasks queued
 * before the marker still run.
 */
using System;
using System.Threading;
using System.Collections.Generic;

namespace Garvavia.Threading
{
    [Obsolete()]
    public class ProducerConsumerQueue<T> : IDisposable where T: class
    {
        EventWaitHandle wh = new AutoResetEvent(false);
        readonly Thread worker;
        readonly object locker = new object();
        readonly Queue<T> tasks = new Queue<T>();
        ConsumerWork Runcode;

        public void FlushTasks()
        {
            lock (locker)
            {
                // Drops pending tasks, including a stop marker from Dispose if it is still queued.
                tasks.Clear();
            }
        }

        public ProducerConsumerQueue(ConsumerWork func)
        {
            worker = new Thread(Work);
            if (func != null)
            {
                Runcode = func;
            }
            worker.Start();
        }

	public void EnqueueTask(T task)
	{
            
	  lock (this.locker) 
	  {
            tasks.Enqueue(task); 
	  }
          wh.Set();
	}

        public void Dispose()
        {
            EnqueueTask(null);
            worker.Join();
            wh.Close();
        }

        void Work()
        {
            while (true)
            {
                T task;
                task=null;

                lock (locker)
                {
                    if (tasks.Count > 0)
                    { 
                        task = tasks.Dequeue();
                        // A null task is the stop marker from Dispose, so queuing null from
                        // anywhere ends the worker.
                        if (task == null) break;
                    }
                }
                if (task != null)
                {
                    if (Runcode != null)
                    {
                        Runcode(task);
                    }
                }
                else wh.WaitOne();	// No more tasks - wait for a signal
            }
        }

        public delegate void ConsumerWork(T task);

    }
}
