/*
 * Describes one envelope segment and gives its level at time t by bending a ramp from a
 * caller-given start level towards endLevel.
 */
using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class EnvelopePhase
    {
        internal double slope;
        public double Slope
        {
            get { return this.slope; }
            set { this.slope = value; }
        }

        internal double duration;
        public double Duration
        {
            get { return this.duration; }
            set { this.duration = value; }
        }

        internal double endLevel;
        public double EndLevel
        {
            get { return this.endLevel; }
            set { this.endLevel = value; }
        }

        public double AmplitudeAt(double startlevel, double t)
        {
            // Slope 0 gives exponent 1, a straight line. Slope 2 or -2 gives exponent 4, a steeper
            // bend.
            var exponent = Math.Pow(2, Math.Abs(this.slope));

            double progress;
            // A zero or negative duration gives progress 0, so the phase returns the start level.
            if (this.duration <= 0)
            {
                progress = 0;
            }
            else
            {
                progress = t / this.duration;
            }

            double curve;
            // A positive slope gives p^e, which starts slowly. A negative slope mirrors that and
            // moves fast at first. For example, with slope 1, half way through, start 0 and end 1,
            // these give 0.25 and 0.75.
            if (this.slope >= 0)
            {
                curve = Math.Pow(progress, exponent);
            }
            else
            {
                curve = 1 - Math.Pow(1 - progress, exponent);
            }

            return (curve * (this.endLevel - startlevel)) + startlevel;
        }
    }
}
