/*
 * Event arguments that pair an item with the exception raised while processing it; Except stays
 * null with the other two constructors.
 */
using System;

namespace Garvavia.Threading
{
    public class ErrorThreadingEventArgs<T> : ThreadingEventArgs<T>
    {
        public ErrorThreadingEventArgs(T item, Exception exc) : base(item)
        {
            Except = exc;
        }

        public ErrorThreadingEventArgs(T item) : base(item)
        {
        }

        public ErrorThreadingEventArgs()
            :base()
        {
        }

        public Exception Except { get; set; }
    }
}
