/*
 * Keeps a list in which each added item is passed with its position through a caller-supplied
 * function, and the returned value is what gets stored, so value types can carry their own index.
 * Add stamps the new item with the current count, and RemoveAt renumbers every later item; a null
 * function leaves items unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ExtensionEngine
{
    public class IndexList<T> : IEnumerable<T>
    {
        List<T> items = new List<T>();

        /// <summary>
        /// Receives an item and its position and returns the value to store; being public, it can
        /// be replaced, taking effect at the next stamping.
        /// </summary>
        public Func<T, int, T> setIndexAction;

        public IndexList(Func<T, int, T> setIndexAction)
        {
            this.setIndexAction = setIndexAction;
        }

        private T setIndex(T item, int index)
        {

            if (setIndexAction != null)
                return setIndexAction(item, index);
            return item;
        }

        public void UpdateAllIndexes()
        {
            UpdateRangeIndexes(0, items.Count);
        }
        private void UpdateRangeIndexes(int startIndex)
        {
            UpdateRangeIndexes(startIndex, items.Count - startIndex);
        }
        private void UpdateRangeIndexes(int startIndex, int count)
        {
            for (int i = startIndex; i < startIndex + count; i++)
            {
                // The result is written back so that changes the function makes to value-type
                // copies are kept.
                items[i] = setIndex(items[i], i);
            }
        }

        public void Add(T item)
        {
            item = setIndex(item, items.Count);
            items.Add(item);
        }

        public void RemoveAt(int index)
        {
            items.RemoveAt(index);
            // Example: removing index 1 of five items shifts the last three down and restamps them
            // as 1, 2 and 3.
            UpdateRangeIndexes(index);
        }

        public void Clear()
        {
            items.Clear();
        }

        public int Count
        {
            get { return items.Count; }
        }

        public T this[int index]
        {
            get { return items[index]; }
            set { items[index] = value; }
        }

        public IEnumerator<T> GetEnumerator()
        {

            return ((IEnumerable<T>)items).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {

            return ((IEnumerable<T>)items).GetEnumerator();
        }
    }
}
