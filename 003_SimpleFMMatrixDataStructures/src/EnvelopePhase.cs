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

        /// <summary>
        /// Curve from startlevel to EndLevel over Duration; the exponent is 2^|Slope|, so slope 0
        /// is linear and slope 1 squares.
        /// </summary>
        public double AmplitudeAt(double startlevel, double t)
        {
            var c = Math.Pow(2, Math.Abs(this.slope));
            double e;
            var h = this.duration;

            double i;
            // A zero or negative Duration yields progress 0, so the phase stays at startlevel.
            if (h <= 0)
            {
                i = 0;
            }
            else
            {
                i = t / h;
            }

            e = i;
            h = this.slope;

            double n;
            // Positive slopes start slow and end fast; negative slopes mirror that curve. Example:
            // slope 1, t/Duration 0.5 gives 0.25 or 0.75.
            if (h >= 0)
            {
                n = Math.Pow(e, c);
            }
            else
            {
                n = 1 - Math.Pow(1 - e, c);
            }

            return (n * (this.endLevel - startlevel)) + startlevel;
        }
    }
}
