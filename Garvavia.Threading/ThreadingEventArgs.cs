using System;

namespace Garvavia.Threading
{
	/// <summary>
	/// Carries the item an event is about.
	/// </summary>
	public class ThreadingEventArgs<T>: EventArgs
	{
		public ThreadingEventArgs()
		{
			
		}

        public ThreadingEventArgs(T item)
		{
            this.Item = item;
		}
        public T Item { get; set; }
		
	}
}
