using System.Collections.Generic;

namespace ZenmeTo.Util
{
    public static class CollectionsUtils
    {
        /// <summary>
        /// Given a list of T, returns a dictionary of T, index where the index is the item's index in the source list.
        /// </summary>
        public static Dictionary<TKey, int> ToDictionaryByIndex<TKey>(this List<TKey> inList)
        {
            Dictionary<TKey, int> rVal = new Dictionary<TKey, int>();

            if (inList.Count == 0) return rVal;

            for (var index = 0; index < inList.Count; index++)
            {
                TKey PreviousItem = inList[index];

                if (!rVal.ContainsKey(PreviousItem)) rVal.Add(PreviousItem, index);
            }

            return rVal;
        }
    }
}
