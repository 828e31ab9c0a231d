using System;
using System.Collections.Generic;
using System.Threading;

namespace GALVEFEN
{
    /// <summary>
    /// Arguments specific to the Simple list change operations
    /// </summary>
    public class SimpleListEventArgs : System.EventArgs
    {
        public SimpleListEventArgs()
        { }

        public SimpleListEventArgs(SimpleListOperation op)
        {
            this.Operation = op;
        }

        public SimpleListOperation Operation
        {
            get;
            set;
        }
    }

    /// <summary>
    /// List external operation codes
    /// </summary>
    public enum SimpleListOperation
    {
        /// <summary>
        /// Item was added to list
        /// </summary>
        AddItem,
        /// <summary>
        /// Item was removed from the list
        /// </summary>
        RemoveItem 
    }


    /// <summary>
    /// Provides a synchronized list where individual elements are (ideally) created on the heap
    /// with the expectation of a high volume of adding and removing
    /// </summary>
    public class SimpleConcurrentList<T> : SynchronizedCollection<T>
    {
        /// <summary>
        /// This is separate from the collection's internal sync root. Holding it does not block
        /// Add, Remove or Count, only other LockCollection callers.
        /// </summary>
        private Semaphore m_lock;
        public event EventHandler<SimpleListEventArgs> SimpleListEvent;
        
        /// <summary>
        /// Default constructor
        /// </summary>
        public SimpleConcurrentList()
            : base(new object())
        {
            m_lock = new Semaphore(1, 1);
        }

        /// <summary>
        /// Adds the item if not already contained
        /// </summary>
        /// <param name="item">Item to add</param>
        public new void Add(T item)
        {
            // The check and the add run under the collection's sync root, so the item is added
            // at most once.
            lock (SyncRoot)
            {
                if (!Contains(item))
                {
                    base.Add(item);
                }
            }
            // The event fires even when the item was already present and nothing was added.
            FireListUpdate(SimpleListOperation.AddItem, item);
        }

        
        /// <summary>
        /// Gets the current count. Thread safe.
        /// </summary>
        public new int Count
        { 
            get
            {
                return base.Count;
            }
        }


        /// <summary>
        /// Removes the specified item
        /// </summary>
        /// <param name="item">Item to remove</param>
        /// <returns>Returns true of the item was found and removed</returns>
        public new bool Remove(T item)
        {
            bool foundit = false;
            if (Contains(item))
            {
                foundit = base.Remove(item);
            }
            // The event fires even when nothing was removed, so handlers must not assume the count
            // changed.
            FireListUpdate(SimpleListOperation.RemoveItem, item);
            return foundit;
        }
        /// <summary>
        /// Returns false if the lock is not acquired within maxWait milliseconds. ReleaseCollection
        /// must be called only after a true result.
        /// </summary>
        public bool LockCollection(int maxWait)
        {
            return m_lock.WaitOne(maxWait);
        }
        public void ReleaseCollection()
        {
            m_lock.Release();
        }

        private void FireListUpdate(SimpleListOperation op, T obj)
        {
            SimpleListEventArgs args = new SimpleListEventArgs(op);

            EventHandler<SimpleListEventArgs> handler = SimpleListEvent;
            if (handler != null)
            {
                // The changed item is passed as the sender, not the list. Handlers run on the
                // calling thread, outside the collection lock.
                handler(obj, args);
            }

        }
    }

}
