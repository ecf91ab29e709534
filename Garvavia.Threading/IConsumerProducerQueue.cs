/*
 * Contract for a queue that producers fill and consumers block on until an item arrives.
 */
using System.Collections.Generic;

namespace Garvavia.Threading
{
    public interface IConsumerProducerQueue<T>
    {
        int Count { get; }

        bool EnqueueItem(T itemToAdd);
        T WaitForQueuedItem();
        IEnumerable<T> RemoveEnqueuedItems();
    }
}
