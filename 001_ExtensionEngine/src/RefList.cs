/*
 * Holds items in a public array with a separate count, so callers can read or write slots
 * directly, even by reference, while Add and AddRange append and grow the array when allowed. Only
 * the first count slots are live; the rest is spare capacity that Trim removes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ExtensionEngine
{
    public class RefList<T>
    {
        public T[] items;
        public int count;

        public int Capacity
        {
            get
            {
                return items.Length;
            }
        }

        public void Trim()
        {
            Resize(count);
        }

        public RefList(int capacity,IEnumerable<T> Data)
        {

            items = new T[capacity];
            count = 0;
            if (Data != null)
                foreach (var i in Data)
                    Add(i);
        }

        /// <summary>
        /// When false, appending past the array end fails with the array's out-of-range exception
        /// instead of growing.
        /// </summary>
        public bool Growable = true;

        public RefList(int capacity)
        {
            items = new T[capacity];
            count = 0;
        }

        public void Add(T item)
        {
            if (Growable && count + 1 > items.Length)
            {
                Resize(Math.Max(items.Length * 2, count + 1));
            }
            items[count] = item;
            count++;
        }

        public void AddRange(T[] values,int index,int len)
        {
            if (len > 0)
            {
                if (Growable && count + len > items.Length)
                {
                    // Grows to at least double: with 4 slots full and 10 more values, Max(8, 14)
                    // gives 14 slots.
                    Resize(Math.Max(items.Length * 2, count + len));
                }
                for (int i = index; i < index + len; i++)
                {
                    items[count] = values[i];
                    count++;
                }
            }
            
        }

        public void Resize(int newSize)
        {
            var newarr = new T[newSize];
            for (int i = 0; i < count; i++)
            {
                newarr[i] = items[i];
            }
            items = newarr;
        }

        public IEnumerable<T> GetCollection()
        {
            for (int i = 0; i < count; i++)
            {
                // Count is reread on each step, so items appended while enumerating are also
                // yielded.
                yield return items[i];
            }
        }
    }
}
