using System;
using System.Collections.Generic;

namespace Zenbetra.Common.Models
{
    /// <summary>
    /// Equality comparer built from a predicate on the compared element, for
    /// <c>Enumerable.Contains(value, comparer)</c>: an element equals the value when the predicate
    /// holds for it. No hash can be derived from a predicate, so all elements share one.
    /// </summary>
    public class GenericCompare<T> : IEqualityComparer<T>
    {
        private readonly Func<T, bool> _predicate;

        public GenericCompare(Func<T, bool> predicate)
        {
            _predicate = predicate;
        }

        public bool Equals(T x, T y)
        {
            return _predicate(x);
        }

        public int GetHashCode(T obj)
        {
            return 0;
        }
    }
}
