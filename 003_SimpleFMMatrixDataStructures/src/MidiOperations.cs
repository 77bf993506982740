/*
 * Renders a MIDI file to a mono 44100 Hz float WAV with an FM patch. Flatten turns every note into
 * an OutNote that holds its start and end sample, converting ticks to samples through the file's
 * tempo changes. ConvertAndWriteToWave then walks the timeline in 4096-sample blocks. Each note
 * that has started and not ended renders into a shared block in parallel, with one lock per sample
 * slot. Each block is written out before the next one starts. Notes keep their own time and
 * envelope state, so each one continues across blocks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using MathNet.Numerics.IntegralTransforms;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Control;
using Microsoft.FSharp.Core;
using MidiDecoder;
using NAudio.Midi;
using NAudio.Wave;
using SimpleFMMatrix.DataStructures;

public static partial class MidiOperations
{
    public static double PitchToFrequency(byte pitch)
    {
        const double NOTE_A4 = 69;
        const double FREQ_A4 = 440;
        // Equal temperament around A4 = 440 Hz. Pitch 60 gives 440*2^(-9/12), about 261.63 Hz.
        return FREQ_A4*Math.Pow(2, (pitch - NOTE_A4)/12.0);
    }

    public static double VelocityToAmplitude(byte velocity)
    {
        const double V1 = 19/2520.0;
        const double V2 = 107/2520.0;
        // Velocity 127 gives vx = 2520/2520 = 1, so the amplitude is 0.1. Velocity 0 gives about
        // 0.00018.
        var vx = ((V1*velocity) + V2);
        return vx*vx*0.1;
    }

    /// <summary>
    /// Every note of every track and channel as an OutNote on the matrix, sorted by NoteOnSample,
    /// paired with the last NoteOffSample.
    /// </summary>
    public static Tuple<List<OutNote>, int> Flatten(MIDI midi, FMMatrix matrix)
    {
        const double FRAMERATE = 44100;
        var events = midi.Events;

        // Tempo changes hold for every track; 500000 microseconds a quarter note until the first.
        var tempos = Enumerable.Range(0, events.Tracks).SelectMany(tr => events[tr]).OfType<TempoEvent>()
            .OrderBy(ev => ev.AbsoluteTime).ToList();

        // Sums the time of each tempo segment up to tick. For example, at 480 ticks per quarter
        // and 500000 microseconds per quarter, tick 960 is one second, which is 44100 samples.
        Func<long, int> tickToSample = tick =>
        {
            var tickMicroseconds = 0.0;
            var lastTick = 0L;
            var tempo = 500000.0;
            // Scans the sorted tempo list from the start on every call. A change exactly at tick
            // does not affect it.
            foreach (var change in tempos.TakeWhile(ev => ev.AbsoluteTime < tick))
            {
                tickMicroseconds += (change.AbsoluteTime - lastTick)*tempo;
                lastTick = change.AbsoluteTime;
                tempo = change.MicrosecondsPerQuarterNote;
            }

            tickMicroseconds += (tick - lastTick)*tempo;
            return (int) Math.Round(tickMicroseconds/events.DeltaTicksPerQuarterNote/1e6*FRAMERATE);
        };

        var notes = new List<OutNote>();
        for (var tr = 0; tr < events.Tracks; tr++)
        {
            var track = events[tr];
            // The notes still on, earliest first; a note-on with velocity 0 counts as a note-off.
            var open = new List<NoteEvent>();
            Action<NoteEvent, long> close = (on, offTick) =>
            {
                var pitch = (byte) on.NoteNumber;
                notes.Add(new OutNote(matrix, PitchToFrequency(pitch), VelocityToAmplitude((byte) on.Velocity), pitch)
                {
                    NoteOnSample = tickToSample(on.AbsoluteTime),
                    NoteOffSample = tickToSample(offTick)
                });
            };

            foreach (var ev in track.OfType<NoteEvent>())
            {
                if (MidiEvent.IsNoteOn(ev))
                {
                    open.Add(ev);
                }
                else if (MidiEvent.IsNoteOff(ev))
                {
                    // Pairs the note-off with the earliest open note of the same channel and
                    // pitch, so overlapping repeats close in the order they started. A note-off
                    // with no match is ignored.
                    var on = open.FirstOrDefault(o => o.Channel == ev.Channel && o.NoteNumber == ev.NoteNumber);
                    if (on != null)
                    {
                        open.Remove(on);
                        close(on, ev.AbsoluteTime);
                    }
                }
            }

            // A note still on at the end of its track ends there.
            foreach (var on in open)
            {
                close(on, track[track.Count - 1].AbsoluteTime);
            }
        }

        var sorted = notes.OrderBy(n => n.NoteOnSample).ToList();
        // OrderBy is stable, so notes that start on the same sample keep their track order. An
        // empty file gives length 0.
        return Tuple.Create(sorted, sorted.Count == 0 ? 0 : sorted.Max(n => n.NoteOffSample));
    }

    public static void ConvertAndWriteToWave(MIDI midi, FMMatrix matrix, string outpath)
    {
        var flattened = Flatten(midi, matrix);
        var outevents = flattened.Item1;
        var lastSample = flattened.Item2;

        var waveFormat = WaveFormat.CreateIeeeFloatWaveFormat(44100, 1);

        var waveFile = new WaveFileWriter(outpath, waveFormat);

        const int CACHE_SIZE = 4096;
        var cache = new float[CACHE_SIZE];

        // One lock per sample slot lets notes rendering in parallel add into the same block
        // without losing updates.
        var locks = Enumerable.Range(0, CACHE_SIZE).Select(x => new object()).ToArray();


        var i = 0;
        var currSampleCache = 0;

        var cachedNotes = new List<OutNote>();

        // Keeps going after the last note-on until every sounding note has finished its release.
        while ((i < outevents.Count) || (cachedNotes.Count > 0))
        {
            var blockStart = currSampleCache;
            var blockEnd = blockStart + CACHE_SIZE;
            // Notes enter in NoteOnSample order, each in the block that contains its start.
            // ReadMonoFloats skips its leading silent slots.
            while (i < outevents.Count && outevents[i].NoteOnSample < blockEnd)
            {
                cachedNotes.Add(outevents[i]);
                i++;
            }

            for (var j = 0; j < CACHE_SIZE; j++)
            {
                // The block is reused, so it must be cleared before notes add into it.
                cache[j] = 0;
            }

            // Runs one async job per sounding note. RunSynchronously waits for all of them, so the
            // block is complete before it is written.
            var toRead = SeqModule.Map(
                FSharpFunc<OutNote, FSharpAsync<Unit>>.FromConverter(n0 =>
                    ExtraTopLevelOperators.DefaultAsyncBuilder.Delay(
                        FSharpFunc<Unit, FSharpAsync<Unit>>.FromConverter(unitVar =>
                        {
                            n0.ReadMonoFloats(cache, locks, CACHE_SIZE, blockStart);
                            return ExtraTopLevelOperators.DefaultAsyncBuilder.Zero();
                        }))),
                cachedNotes);

            var renderBlock = FSharpAsync.Parallel(toRead);

            FSharpAsync.RunSynchronously(renderBlock, null, null);

            // Ended notes are dropped and would add nothing more.
            cachedNotes.RemoveAll(obj => obj.noteEnded);

            waveFile.WriteSamples(cache, 0, CACHE_SIZE);
            currSampleCache = blockEnd;

            // Blocks start at multiples of 4096, so this prints once every 10 blocks, that is
            // every 40960 samples.
            if ((currSampleCache%(CACHE_SIZE*10)) == 0)
            {
                Console.WriteLine(currSampleCache + " / " + lastSample);
            }
        }

        // Closing writes the final WAV header sizes.
        waveFile.Close();

        Console.WriteLine("Done.");
    }

    [Serializable]
    public class OutNote : FMNote
    {
        internal byte pitch;
        public int NoteOnSample { get; set; }
        public int NoteOffSample { get; set; }

        public byte Pitch { get { return this.pitch; } }

        public OutNote(FMMatrixBase matrix, double f0, double velocity, byte pitch) : base(matrix, f0, velocity)
        {
            this.pitch = pitch;
        }

        /// <summary>
        /// Adds the note into slot k of a block that starts at sample blockStart, holding locks[k]:
        /// nothing before NoteOnSample, released from NoteOffSample on, nothing once ended.
        /// </summary>
        public void ReadMonoFloats(float[] cache, object[] locks, int count, int blockStart)
        {
            // A note that starts inside the block skips the earlier slots. Its own clock advances
            // only on slots where it plays.
            for (var k = 0; k < count; k++)
            {
                var sample = blockStart + k;
                if (sample < this.NoteOnSample)
                {
                    continue;
                }

                // Release is called on every sample from the off point on. Only the first call has
                // an effect.
                if (sample >= this.NoteOffSample)
                {
                    this.Release();
                }

                // Once ended, the note adds silence, so the rest of the block can be skipped.
                if (this.noteEnded)
                {
                    return;
                }

                var value = (float) this.Next();
                // Next runs outside the lock. Only the shared add into the slot is serialized.
                lock (locks[k])
                {
                    cache[k] += value;
                }
            }
        }

        public override string ToString()
        {
            return NoteOnSample + " - " + NoteOffSample;
        }
    }
}
