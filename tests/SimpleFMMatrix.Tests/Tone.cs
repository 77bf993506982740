using System;
using System.Collections.Generic;

namespace SimpleFMMatrix.Tests
{
    static class Tone
    {
        /// <summary>
        /// The amplitude of the frequency's component in samples [start, start + length) at 44100 Hz.
        /// </summary>
        public static double Amplitude(IList<float> samples, int start, int length, double frequency)
        {
            double re = 0, im = 0;
            for (var n = 0; n < length; n++)
            {
                var phase = 2 * Math.PI * frequency * n / 44100;
                re += samples[start + n] * Math.Cos(phase);
                im += samples[start + n] * Math.Sin(phase);
            }
            return 2 * Math.Sqrt(re * re + im * im) / length;
        }
    }
}
