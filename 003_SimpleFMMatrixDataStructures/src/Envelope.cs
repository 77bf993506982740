/*
 * Holds the attack, decay and release phases of one operator and the level its attack starts from.
 * FMNote reads these to shape that operator's amplitude over the life of a note.
 */
using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class Envelope
    {
        internal EnvelopePhase attack;
        internal EnvelopePhase decay;
        internal EnvelopePhase release;
        public EnvelopePhase Attack { get { return this.attack; } }
        public EnvelopePhase Decay { get { return this.decay; } }
        public EnvelopePhase Release { get { return this.release; } }
        internal double keyOnLevel;
        public double KeyOnLevel
        {
            get { return this.keyOnLevel; }
            set { this.keyOnLevel = value; }
        }

        /// <summary>
        /// True once t passes the release length, so t must be measured from the moment the key was
        /// released.
        /// </summary>
        public bool IsReleased(double t)
        {
            return t > this.release.duration;
        }
    }
}
