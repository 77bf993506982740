/*
 * Samples a function at evenly spaced points between minT and maxT, then answers lookups by linear
 * interpolation. Update must run before LookUp, and minT and maxT decide which t each stored index
 * stands for.
 */
using System;
using Microsoft.FSharp.Core;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class LookUpTable
    {
        internal int intervalcount;

        internal double[] table;

        public LookUpTable(int intervalcount)
        {
            this.intervalcount = intervalcount;
        }

        internal double minT;
        public double MinT
        {
            get { return this.minT; }
            set { this.minT = value; }
        }

        internal double maxT;
        public double MaxT
        {
            get { return this.maxT; }
            set { this.maxT = value; }
        }

        public void Update(FSharpFunc<int, double> x)
        {
            var count = this.intervalcount + 1;

            // This only fires for an intervalcount below -1, or one that overflows when 1 is
            // added.
            if (count < 0)
            {
                throw new ArgumentException(LanguagePrimitives.ErrorStrings.InputMustBeNonNegativeString, "count");
            }

            var table = new double[count];
            for (var n = 0; n < count; n++)
            {
                // x receives the index n, not a time. The caller maps n to minT +
                // n*(maxT-minT)/intervalcount.
                table[n] = x.Invoke(n);
            }

            this.table = table;
        }

        public double LookUp(double t)
        {
            if (t >= this.maxT)
            {
                return this.table[this.intervalcount];
            }

            if (t <= this.minT)
            {
                return this.table[0];
            }

            // For example, with minT 0, maxT 1 and 4 intervals, t 0.3 gives index 1.2. The result
            // is 0.8*table[1] + 0.2*table[2].
            var index = (t - this.minT) / ((this.maxT - this.minT) / this.intervalcount);
            var lower = Math.Floor(index);
            var upper = Math.Ceiling(index);

            // On an exact grid point Floor and Ceiling agree, and the stored value is returned
            // directly.
            if (lower == upper)
            {
                return this.table[(int) lower];
            }

            return ((upper - index) * this.table[(int) lower]) + ((index - lower) * this.table[(int) upper]);
        }
    }
}
