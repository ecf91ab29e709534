/*
 * Contract for a named item source that can be started, stopped and joined, and that feeds a
 * connected consumer-producer queue.
 */
using System;

namespace Garvavia.Threading
{
	public interface IProducer<T> where T:class, ICloneable
	{
        string SourceName { get; }
        string ActionName { get; }
        void Start();
		void Stop();
		void Join();
        bool ConnectConsumerProducerQueue(IConsumerProducerQueue<T> queue);
        bool ValidateCrawler();

	}
}
