/*
 * Renders one voice of a patch sample by sample. Next runs six sine operators that phase-modulate
 * each other, weights each by its envelope and output level, then advances time by one sample at
 * 44100 Hz. Release freezes each operator's current envelope level as the start of its release.
 * The note counts as ended once every operator has passed its release length.
 */
using System;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class FMNote
    {
        internal double velocity;
        internal FMMatrixBase matrix;
        internal double f0;
        /// <summary>
        /// Each operator's output from its latest update, which is the modulation source for other
        /// operators.
        /// </summary>
        internal double[] lastX;
        internal double[] keyUpLevels;
        internal double t;
        /// <summary>
        /// Time since key-on, or since Release once releasePhase is set.
        /// </summary>
        internal double envelopeTime;
        internal bool releasePhase;
        internal bool noteEnded;

        public FMNote(FMMatrixBase matrix, double f0, double velocity)
        {
            this.matrix = matrix;
            this.f0 = f0;
            this.velocity = velocity;
            this.lastX = new double[6];
            this.keyUpLevels = new double[6];
        }

        public virtual double GetEnvelopeValue(int i)
        {
            var envelope = matrix.Operators[i].envelope;
            if (this.releasePhase)
            {
                if (this.envelopeTime < 0)
                {
                    return 0;
                }

                // Release starts from the level captured at key-up, not from the decay end level.
                if (this.envelopeTime <= envelope.release.duration)
                {
                    return envelope.release.AmplitudeAt(keyUpLevels[i], this.envelopeTime);
                }

                return 0;
            }

            // The segments are checked from last to first. Past attack plus decay the level holds
            // at decay.endLevel, which acts as the sustain level.
            if (this.envelopeTime >= envelope.attack.duration + envelope.decay.duration)
            {
                return envelope.decay.endLevel;
            }

            if (this.envelopeTime >= envelope.attack.duration)
            {
                // Decay starts from attack.endLevel at the offset within its own segment,
                // regardless of where attack actually reached.
                return envelope.decay.AmplitudeAt(envelope.attack.endLevel, this.envelopeTime - envelope.attack.duration);
            }

            if (this.envelopeTime >= 0)
            {
                return envelope.attack.AmplitudeAt(envelope.keyOnLevel, this.envelopeTime);
            }

            return 0;
        }

        public void Release()
        {
            // Repeat calls do nothing, so the captured levels and the zeroed clock stay from the
            // first call.
            if (!this.releasePhase)
            {
                for (var i = 0; i < 6; i++)
                {
                    // These levels must be read before releasePhase flips, while GetEnvelopeValue
                    // still uses the attack and decay branches.
                    keyUpLevels[i] = GetEnvelopeValue(i);
                }

                this.releasePhase = true;
                this.envelopeTime = 0;
            }
        }

        public double Next()
        {
            var noteended = true;

            var sum = 0.0;
            for (var o = 0; o < 6; o++)
            {
                var sumMods = 0.0;
                for (var mo = 0; mo < 6; mo++)
                {
                    double modindex = this.matrix.ModIndices[o, mo];
                    var mod0 = ((modindex*modindex)/100000.0);

                    // lastX is overwritten inside this loop, so lower-numbered operators
                    // contribute this sample's output. Higher-numbered operators and operator o
                    // itself contribute the previous sample's output.
                    sumMods += mod0*this.lastX[mo];
                }

                var envelopeval = this.GetEnvelopeValue(o);

                // Only true in release. During attack and decay a note never ends.
                var operatorEnded = (this.releasePhase && (envelopeTime > this.matrix.Operators[o].envelope.release.duration));

                var f =
                    Math.Max((this.matrix.Operators[o].ratio*f0) + this.matrix.Operators[o].offset,
                        // Ratio and Offset could be negative, and its supported; however
                        0);
                // frequency can't be negative, though its value doesn't matter if the gradient is zero.
                var x = Math.Sin((((2*Math.PI)*f)*t) + sumMods);
                var lastX0 = envelopeval*x;

                const double MAX_LEVEL_SCALE = 1000.0;
                var outScale = this.matrix.OutputLevels[o]/MAX_LEVEL_SCALE;
                var os = (outScale*outScale);

                lastX[o] = lastX0;
                // Stays true only if every one of the six operators has ended.
                noteended = (noteended && operatorEnded);

                sum += lastX0*os*velocity;
            }

            const int FRAMERATE = 44100;
            const double INV_FRAMERATE = 1.0/FRAMERATE;

            // t drives oscillator phase and never resets; envelopeTime resets to zero
            // on Release.
            t += INV_FRAMERATE;
            envelopeTime += INV_FRAMERATE;

            noteEnded = noteended;

            return sum;
        }
    }
}
