/*
 * Pair holds two settable values of any types; NumericPair fixes the first as a double and makes
 * pairs sortable by it.
 */
using System;

namespace SimMan3GVitalsBridge.Common
{
    public class NumericPair<T> : Pair<double, T>, System.IComparable
    {
        public NumericPair(double item1, T item2)
            : base(item1, item2)
        { }

        /// <summary>
        /// Compares first values scaled by 10000 and rounded to int, so 1.23456 and 1.23459 both
        /// become 12346 and compare equal; null sorts first, and non-NumericPair arguments throw
        /// ArgumentException.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj == null) return 1;
            NumericPair<T> otherNumPair = obj as NumericPair<T>;
            if (otherNumPair != null)
                return Convert.ToInt32(this.item1 * 10000).CompareTo(Convert.ToInt32(otherNumPair.item1 * 10000));
            else
                throw new ArgumentException("Object is not a NumericPair");
            
        }
    }

    public class Pair<T1, T2>
    {
        public Pair(T1 item1, T2 item2)
        {
            this.item1 = item1;
            this.item2 = item2;
        }

        public T1 item1
        {
            get;
            set;
        }

        public T2 item2
        {
            get;
            set;
        }


    }

}
