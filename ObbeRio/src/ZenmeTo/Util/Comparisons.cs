using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;


namespace ZenmeTo.Util
{
    /// <summary>
    /// This class contains extension methods for comparing values.
    /// </summary>
    public static class Comparisons
    {
        /// <summary>
        /// Compares two collections.
        /// This method uses the Equals method of the items to determine if they are the same.
        /// </summary>
        /// <remarks>
        /// This method uses a cascading removal of elements when searching for correlating items in the collection.
        /// </remarks>
        public static bool IsEqual(this ICollection col1, ICollection col2)
        {
            if (col1.Count != col2.Count)
            {
                return false; // Fail fast
            }

            var array1 = new object[col1.Count];
            col1.CopyTo(array1, 0);
            var col1Objects = array1.ToList();

            var array2 = new object[col2.Count];
            col2.CopyTo(array2, 0);
            var col2Objects = array2.ToList();

            // Loop through all items in col1 
            for (int col1Index = 0; col1Index < col1Objects.Count; col1Index++)
            {
                // Get the matching item in col2 collection and remove it
                object col1Object = col1Objects[col1Index];

                int col2ObjectsCount = col2Objects.Count;

                for (int col2Index = 0; col2Index < col2Objects.Count; col2Index++)
                {
                    var col2Object = col2Objects[col2Index];

                    if (!col2Object.Equals(col1Object)) continue;

                    col2Objects.RemoveAt(col2Index);
                    break;
                }

                // If the item count is the same the item wasn't matched
                if (col2Objects.Count == col2ObjectsCount)
                {
                    return false;
                }
            }

            return col2Objects.Count == 0; // If there are remaining elements in col2, they didn't exist in col1
        }
    }
}
