/*
 * Generic array helpers for copying a sub-range, joining two arrays, comparing element by element
 * and counting nulls. Each slice variant ends in SliceArray, which allocates a new array and
 * copies into it.
 */
using System;
using System.Collections;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class ArrayHelper
    {
        public static T[] SliceArray<T>(T[] arr, int offset, int length)
        {
            var temp = new T[length];
            Array.Copy(arr, offset, temp, 0, length);
            return temp;
        }

        /// <summary>
        /// Takes every element from the index on. For a length 5 array and from 2 this becomes
        /// SliceArrayFromTo(arr, 2, 4), a copy of three elements; from equal to the length gives an
        /// empty array.
        /// </summary>
        public static T[] SliceArrayToEnd<T>(this T[] arr, int from)
        {
            return SliceArrayFromTo(arr, from, arr.Length - 1);
        }

        /// <summary>
        /// The to index is inclusive, so the copied length is to - from + 1.
        /// </summary>
        public static T[] SliceArrayFromTo<T>(T[] arr, int from, int to)
        {
            return SliceArray(arr, from, to - from + 1);
        }

        public static bool ArraysAreEqual<T>(T[] array1, T[] array2)
        {
            // Two null arrays also count as unequal here.
            if (array1 == null || array2 == null)
            {
                return false;
            }

            if (array1.Length != array2.Length)
            {
                return false;
            }
            return StructuralComparisons.StructuralEqualityComparer.Equals(array1, array2);
        }

        public static T[] Concat<T>(T[] arrayA, T[] arrayB)
        {
            T[] ret = new T[arrayA.Length + arrayB.Length];
            Array.Copy(arrayA, 0, ret, 0, arrayA.Length);
            Array.Copy(arrayB, 0, ret, arrayA.Length, arrayB.Length);
            return ret;
        }

        public static int CountNulls<T>(params T[] objects)
        {
            int anz = 0;
            foreach (T item in objects)
            {
                if (item == null) anz++;
            }
            return anz;
        }
    }
}
