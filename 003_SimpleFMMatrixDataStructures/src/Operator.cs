using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class Operator
    {
        internal int index;

        internal Envelope envelope;
        public Envelope Envelope { get { return this.envelope; } }

        internal double af;
        /// <summary>
        /// Multiplies the note's base frequency; Offset is then added in Hz.
        /// </summary>
        public double Ratio
        {
            get { return this.af; }
            set { this.af = value; }
        }

        internal double ag;
        public double Offset
        {
            get { return this.ag; }
            set { this.ag = value; }
        }
    }
}
