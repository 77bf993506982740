/*
 * One sine oscillator of a patch. Its frequency is ratio times the note frequency plus offset in
 * Hz, clamped at zero by FMNote. For example, ratio 2 with offset 3 at 220 Hz gives 443 Hz.
 */
using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class Operator
    {
        internal int index;

        internal Envelope envelope;
        public Envelope Envelope { get { return this.envelope; } }

        internal double ratio;
        public double Ratio
        {
            get { return this.ratio; }
            set { this.ratio = value; }
        }

        internal double offset;
        public double Offset
        {
            get { return this.offset; }
            set { this.offset = value; }
        }
    }
}
