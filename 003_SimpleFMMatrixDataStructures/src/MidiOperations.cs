using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using MathNet.Numerics.IntegralTransforms;
using MathNet.Numerics.IntegralTransforms.Algorithms;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Control;
using Microsoft.FSharp.Core;
using MidiDecoder;
using NAudio.Wave;
using SimpleFMMatrix.DataStructures;

public static partial class MidiOperations
{
    public static double PitchToFrequency(byte pitch)
    {
        const double NOTE_A4 = 69;
        const double FREQ_A4 = 440;
        // Equal temperament: pitch 69 is 440 Hz and every 12 steps doubles it, so pitch 81 gives
        // 880 Hz.
        return FREQ_A4*Math.Pow(2, (pitch - NOTE_A4)/12.0);
    }

    public static double VelocityToAmplitude(byte velocity)
    {
        // The amplitude grows quadratically with velocity; velocity 127 gives 1.0 before the 0.1
        // scale.
        const double V1 = 19/2520.0;
        const double V2 = 107/2520.0;
        var vx = ((V1*velocity) + V2);
        return vx*vx*0.1;
    }

    public static void ConvertAndWriteToWave(MIDI midi, FMMatrix matrix, string outpath)
    {
        var r = Flatten(midi, matrix);
        var outevents = r.Item1;
        var ndx = r.Item2;

        var waveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, 1);

        var intermediateFile = new WaveFileWriter(outpath, waveFormat);

        // The output is rendered in blocks of 4096 samples; each lock guards one slot of the
        // shared cache.
        const int CACHE_SIZE = 4096;
        var cache = new float[CACHE_SIZE];

        var locks = Enumerable.Range(0, CACHE_SIZE).Select(x => new object()).ToArray();


        var i = 0;
        var currSampleCache = 0;

        var cachedNotes = new List<OutNote>();

        while ((i < outevents.Count) || (cachedNotes.Count > 0))
        {
            var c = currSampleCache;
            var n = c + CACHE_SIZE;
            // Assumes outevents is sorted by NoteOnSample; a note joins the first block whose end
            // passes its start.
            while (i < outevents.Count && outevents[i].NoteOnSample < n)
            {
                cachedNotes.Add(outevents[i]);
                i++;
            }

            // The cache is cleared each block because notes add into it rather than overwrite it.
            for (var j = 0; j < CACHE_SIZE; j++)
            {
                cache[j] = 0;
            }

            var toRead = SeqModule.Map(
                FSharpFunc<OutNote, FSharpAsync<Unit>>.FromConverter(n0 =>
                    ExtraTopLevelOperators.DefaultAsyncBuilder.Delay(
                        FSharpFunc<Unit, FSharpAsync<Unit>>.FromConverter(unitVar =>
                        {
                            n0.ReadMonoFloats(cache, locks, CACHE_SIZE, c);
                            return ExtraTopLevelOperators.DefaultAsyncBuilder.Zero();
                        }))),
                cachedNotes);

            // Notes render in parallel into the same cache, which is why per-slot locks are passed
            // along.
            var amonotorun = FSharpAsync.Parallel(toRead);

            FSharpAsync.RunSynchronously(amonotorun, null, null);

            // Finished notes are dropped only after the whole block is rendered.
            cachedNotes.RemoveAll(obj => obj.noteEnded);

            intermediateFile.WriteSamples(cache, 0, CACHE_SIZE);
            currSampleCache = n;

            // Progress is printed every ten blocks (40960 samples).
            if ((currSampleCache%(CACHE_SIZE*10)) == 0)
            {
                Console.WriteLine(currSampleCache + " / " + ndx);
            }
        }

        intermediateFile.Close();

        Console.WriteLine("Done.");
    }

    /// <summary>
    /// FMNote with its MIDI pitch and sample positions for scheduling.
    /// </summary>
    [Serializable]
    public class OutNote : FMNote
    {
        internal byte pitch;
        public int NoteOnSample { get; set; }
        public int NoteOffSample { get; set; }

        public byte Pitch { get { return this.pitch; } }

        public override string ToString()
        {
            return NoteOnSample + " - " + NoteOffSample;
        }
    }
}
