/*
 * Provides a list that raises an event after an insert, a removal or a move, passing the item in a
 * CollectionEventArgs. Storage is the List<T> that each constructor creates for the base class.
 */
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public class CollectionEventArgs<T> : EventArgs
    {
        public T Item;

        internal CollectionEventArgs(T item)
        {
            this.Item = item;
        }
    }

    public class ListWithEvents<T> : ListImp<T>, IListEvents<T>
    {
        public ListWithEvents()
        {
            m_list = new List<T>();
        }
        public ListWithEvents(IEnumerable<T> collection)
        {
            m_list = new List<T>(collection);
        }
        public ListWithEvents(int capacity)
        {
            m_list = new List<T>(capacity);
        }

        public event CollectionEventHandler<T> ItemAdded;
        public event CollectionEventHandler<T> ItemRemoved;
        public event CollectionEventHandler<T> ItemReIndexed;

        protected virtual void FireItemAdded(T item)
        {
            if (ItemAdded != null)
                ItemAdded(this, new CollectionEventArgs<T>(item));
        }
        protected virtual void FireItemRemoved(T item)
        {
            if (ItemRemoved != null)
                ItemRemoved(this, new CollectionEventArgs<T>(item));
        }
        protected virtual void FireItemReIndexed(T item)
        {
            if (ItemReIndexed != null)
                ItemReIndexed(this, new CollectionEventArgs<T>(item));
        }

        public override void Insert(int index, T item)
        {
            base.Insert(index, item);
            FireItemAdded(item);
        }

        public override void RemoveAt(int index)
        {
            // The item is read before removal so that the removed-item event can still carry it.
            T result = this[index];
            base.RemoveAt(index);
            FireItemRemoved(result);
        }

        /// <summary>
        /// Calls the base Insert and RemoveAt, so only ItemReIndexed fires and ItemAdded and
        /// ItemRemoved do not. toIndex counts after the removal: for [a, b, c], Move(0, 2) removes
        /// a to get [b, c], then inserts at 2, giving [b, c, a].
        /// </summary>
        internal virtual void Move(int fromIndex, int toIndex)
        {
            T item = this[fromIndex];
            base.RemoveAt(fromIndex);
            base.Insert(toIndex, item);
            FireItemReIndexed(item);
        }

    }
}
