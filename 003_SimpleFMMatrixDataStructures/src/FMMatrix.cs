/*
 * Holds a six-operator FM patch: each operator's ratio, offset and envelope, a 6x6 grid of
 * modulation amounts, and a per-operator output level. The patch owns one FMWaveSeq, which creates
 * live notes that read the patch on every sample, so edits are heard in notes that are already
 * playing. The two preview methods render a new, separate note through FMWaveFormVisualizer. That
 * note starts at time zero, so each preview includes the start of the attack.
 */
using System;
using System.Collections.Generic;
using MathNet.Numerics.IntegralTransforms;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using NAudio.Wave;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class FMMatrix : FMMatrixBase
    {
        internal Operator[] operators;

        /// <summary>
        /// Entry [o, m] is how strongly operator m's last output bends operator o's phase. FMNote
        /// squares it and divides by 100000, so 100 becomes 0.1 radian per unit of output.
        /// </summary>
        internal int[,] modIndices;

        /// <summary>
        /// A value of 1000 is full volume. FMNote squares level/1000, so 500 sounds at a quarter of
        /// full volume and 0 keeps the operator silent.
        /// </summary>
        internal int[] outputLevels;

        /// <summary>
        /// Created last, with this patch, so the mixer's notes read the same operator and grid
        /// arrays that the properties return.
        /// </summary>
        internal FMWaveSeq waveseq;

        /// <summary>
        /// The default patch: six operators at ratio 1 with a short attack, and only operator A
        /// sounding, so a new patch plays a plain sine.
        /// </summary>
        public FMMatrix()
        {
            this.operators = new Operator[6];
            for (var i = 0; i < 6; i++)
            {
                this.operators[i] = new Operator
                {
                    index = i,
                    ratio = 1,
                    offset = 0,
                    envelope = new Envelope
                    {
                        keyOnLevel = 0,
                        attack = new EnvelopePhase { slope = 0, duration = 1 / 512.0, endLevel = 1 },
                        decay = new EnvelopePhase { slope = 0, duration = 1, endLevel = 0.5 },
                        release = new EnvelopePhase { slope = 0, duration = 1, endLevel = 0 }
                    }
                };
            }

            this.modIndices = new int[6, 6];
            this.outputLevels = new[] { 1000, 0, 0, 0, 0, 0 };
            this.waveseq = new FMWaveSeq(this);
        }

        public override Operator[] Operators {get { return this.operators; }}

        public override int[,] ModIndices { get { return this.modIndices; } }

        public override int[] OutputLevels { get { return this.outputLevels; } }

        public IWaveProvider WaveProvider { get { return this.waveseq; } }

        /// <summary>
        /// The note has velocity 1 and is mixed from the next Read on. Call Release on it to start
        /// its release phase.
        /// </summary>
        public FMNote Play(double f0)
        {
            return this.waveseq.Play(f0);
        }

        public IEnumerable<FMNote> AllPlayingNotes
        {
            get
            {
                return this.waveseq.AllNotes;
            }
        }

        public List<double> PreviewWaveForm()
        {
            const int FRAMERATE = 44100;
            const int SAMPLES_PER_PERIOD = 128;
            // 44100/128 is about 344.5 Hz, so one period spans exactly 128 samples and the 256
            // samples show two periods. With the default patch, the first 86 or so samples are
            // still in the 1/512 s attack.
            var visualizer = new FMWaveFormVisualizer(FRAMERATE/((double) SAMPLES_PER_PERIOD), this);
            return visualizer.GetSamples(256);
        }

        public double[] PreviewSpectrum()
        {
            const int FRAMERATE = 44100;
            const int SAMPLE_TIME = 512;
            const double NUM_OCCURENCES = 16;

            // 16/512*44100 is 1378.125 Hz, so the fundamental completes exactly 16 periods in the
            // window and falls on FFT bin 16. Its harmonics fall on multiples of 16.
            var visualizer = new FMWaveFormVisualizer(NUM_OCCURENCES/SAMPLE_TIME*FRAMERATE, this);

            // The first 512 samples are discarded, so the analysed block starts after the attack
            // of the default patch.
            visualizer.GetSamples(SAMPLE_TIME);
            var samples = visualizer.GetSamples(SAMPLE_TIME);

            var spectrum =
                ArrayModule.OfSeq(
                    SeqModule.Map(FSharpFunc<double, System.Numerics.Complex>.FromConverter(
                        v0 => new System.Numerics.Complex(v0, 0)), samples));

            // Radix2Forward needs a power-of-two length, and 512 is one.
            Fourier.Radix2Forward(spectrum, FourierOptions.Default);

            // Skips the DC bin and keeps bins 1 to 256, up to the Nyquist bin. Each magnitude is
            // divided by 16 and square-rooted, to compress the display range.
            return
                SeqModule.ToArray(
                    SeqModule.Map(FSharpFunc<System.Numerics.Complex, double>.FromConverter(
                        c0 => Math.Sqrt(c0.Magnitude/NUM_OCCURENCES)
                        ),
                        SeqModule.Take(256, SeqModule.Skip(1, SeqModule.OfArray(spectrum)))));
        }
    }
}
