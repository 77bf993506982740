/*
 * Projects a rectangular 2-D array into a jagged array, passing each element's row and column to
 * the selector along with the element.
 */
using System;

namespace SimpleFMMatrix.ViewModel {
    static class ExtensionMethods {
        /// <summary>
        /// Example: a 2×3 source gives two arrays of three, with ret[i][j] = selector(source[i, j],
        /// i, j).
        /// </summary>
        internal static TResult[][] Select<TSource, TResult>(
            this TSource[,] source, Func<TSource, int, int, TResult> selector) {
            int l1 = source.GetLength(0);
            int l2 = source.GetLength(1);
            var ret = new TResult[l1][];
            for (int i = 0; i < l1; i++) {
                ret[i] = new TResult[l2];
            }
            for (int i = 0; i < l1; i++) {
                for (int j = 0; j < l2; j++) {
                    ret[i][j] = selector(source[i, j], i, j);
                }
            }

            return ret;
        }
    }
}
