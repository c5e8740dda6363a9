using System.Collections.Generic;

namespace Zenbetra.Common.Extensions
{
    public static class DictionaryExtensions
    {
        /// <summary>
        /// Copies every pair into the dictionary; a key already present takes the new value.
        /// </summary>
        public static void AddRange<TKey, TValue>(this IDictionary<TKey, TValue> target, IEnumerable<KeyValuePair<TKey, TValue>> source)
        {
            foreach (var pair in source)
                target[pair.Key] = pair.Value;
        }
    }
}
