using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class EnvelopePhase
    {
        internal double ab;
        public double Slope
        {
            get { return this.ab; }
            set { this.ab = value; }
        }

        internal double ac;
        public double Duration
        {
            get { return this.ac; }
            set { this.ac = value; }
        }

        internal double ad;
        public double EndLevel
        {
            get { return this.ad; }
            set { this.ad = value; }
        }

        /// <summary>
        /// Curve from startlevel to EndLevel over Duration; the exponent is 2^|Slope|, so slope 0
        /// is linear and slope 1 squares.
        /// </summary>
        public double AmplitudeAt(double startlevel, double t)
        {
            var c = Math.Pow(2, Math.Abs(this.ab));
            double e;
            var h = this.ac;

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
            h = this.ab;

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

            return (n * (this.ad - startlevel)) + startlevel;
        }
    }
}
