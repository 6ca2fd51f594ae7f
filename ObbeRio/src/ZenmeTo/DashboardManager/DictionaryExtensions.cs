using System.Collections.Generic;
using System.Linq;

namespace ZenmeTo.DashboardManager
{
    /// <summary>
    /// Dictionary helpers.
    /// </summary>
    public static class DictionaryExtensions
    {
        /// <summary>
        /// Performs a bulk removal from the dictionary, removing all entries that match the provided <paramref name="predicate"/>.
        /// </summary>
        /// <param name="dict">The dictionary to bulk remove from.</param>
        /// <param name="predicate">The predicate to execute with every key in the dictionary.</param>
        public static void RemoveAll<TKey, TValue>(this IDictionary<TKey, TValue> dict, System.Func<TValue, bool> predicate)
        {
            // Keys are copied with ToList before any removal, because removing entries while
            // enumerating Keys would invalidate the enumeration. The predicate receives each
            // value, not its key.
            var keys = dict.Keys.Where(key => predicate(dict[key])).ToList();
            foreach (TKey key in keys)
            {
                dict.Remove(key);
            }
        }
    }
}
