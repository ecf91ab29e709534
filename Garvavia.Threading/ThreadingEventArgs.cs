using System;

namespace Garvavia.Threading
{
	/// <summary>
	/// Carries the item an event is about; callers in this library pass clones.
	/// </summary>
	public class ThreadingEventArgs<T>: EventArgs
	{
		public ThreadingEventArgs()
		{
			
		}

        public ThreadingEventArgs(T clonedItem)
		{
            this.Item = clonedItem;
		}
        public T Item { get; set; }
		
	}
}
