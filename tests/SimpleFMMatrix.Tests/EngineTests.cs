/*
 * Checks the FMMatrix engine by pulling float samples from its WaveProvider and measuring them
 * with Tone.Amplitude, and checks the preview wave, preview spectrum, envelope shape and lookup
 * table. Reading samples is what moves the playing notes forward in time, so the order and size of
 * the reads in each test decide when Release happens and what each assertion sees. Sample counts
 * assume 44100 samples a second, as Tone.Amplitude does, so 4410 samples is a tenth of a second.
 */
using System;
using System.Linq;
using Microsoft.FSharp.Core;
using NAudio.Wave;
using SimpleFMMatrix.DataStructures;
using Xunit;

namespace SimpleFMMatrix.Tests
{
    public class EngineTests
    {
        static float[] Read(IWaveProvider provider, int count)
        {
            // Each float takes 4 bytes and the provider is asked to write from byte offset 8, so a
            // provider that wrote from the start of the buffer would give back shifted samples;
            // the assertion also requires the whole request to be filled.
            var bytes = new byte[8 + count * 4];
            Assert.Equal(count * 4, provider.Read(bytes, 8, count * 4));
            var floats = new float[count];
            Buffer.BlockCopy(bytes, 8, floats, 0, count * 4);
            return floats;
        }

        [Fact]
        public void PlayedNoteSoundsAtItsPitchFadesAfterReleaseAndEnds()
        {
            var matrix = new FMMatrix();
            var note = matrix.Play(440);

            var held = Read(matrix.WaveProvider, 4410);
            Assert.InRange(Tone.Amplitude(held, 0, 4410, 440), 0.9, 1.05);
            // 660 Hz is half again the note's pitch, so a near-zero amplitude there shows that
            // little of the output lies away from 440 Hz.
            Assert.InRange(Tone.Amplitude(held, 0, 4410, 660), 0, 0.02);

            // The release runs for a second from the level the note had reached.
            note.Release();
            var released = Read(matrix.WaveProvider, 22050);
            // Samples 17640 to 22050 of the release are 0.4 to 0.5 s after it began, so the level
            // is still well above zero and the note is still listed as playing.
            Assert.InRange(Tone.Amplitude(released, 17640, 4410, 440), 0.4, 0.65);
            Assert.Contains(note, matrix.AllPlayingNotes);

            // With the 22050 samples already read, 23000 more bring the total to 45050 samples
            // after the release, past the 44100 of its one second, so the note must have been
            // dropped.
            Read(matrix.WaveProvider, 23000);
            Assert.Empty(matrix.AllPlayingNotes);
        }

        [Fact]
        public void PreviewWaveFormShowsTwoPeriodsOfTheDefaultSine()
        {
            var wave = new FMMatrix().PreviewWaveForm();

            // With 256 points over two periods, one period is 128 points: 32 and 160 are quarter
            // periods and peaks, 96 and 224 are three-quarter periods and troughs, and 128 is the
            // zero crossing between the periods.
            Assert.Equal(256, wave.Count);
            Assert.True(wave[32] > 0);
            Assert.True(wave[96] < -0.9);
            Assert.InRange(wave[128], -0.05, 0.05);
            Assert.True(wave[160] > 0.9);
            Assert.True(wave[224] < -0.9);
        }

        [Fact]
        public void PreviewSpectrumPeaksAtTheFundamentalAndGainsSideBandsWithModulation()
        {
            var matrix = new FMMatrix();
            var plain = matrix.PreviewSpectrum();

            // Bin 16 holds the fundamental; the DC bin is skipped.
            Assert.Equal(256, plain.Length);
            Assert.Equal(15, Array.IndexOf(plain, plain.Max()));
            Assert.InRange(plain.Max(), 0.5, 1);

            // Operator B modulating A adds a side band at bin 32.
            matrix.ModIndices[0, 1] = 300;
            var modulated = matrix.PreviewSpectrum();
            // Bin 32 sits at index 31 for the same reason the fundamental's bin 16 sits at index
            // 15.
            Assert.True(modulated[31] > plain[31] + 0.2);
        }

        [Fact]
        public void EnvelopeRunsAttackDecaySustainAndReleaseWithSlopedPhases()
        {
            var matrix = new FMMatrix();
            var envelope = matrix.Operators[0].Envelope;
            envelope.Attack.Duration = 0.1;
            envelope.Attack.Slope = 1;
            envelope.Decay.Duration = 0.1;
            envelope.Release.Duration = 0.1;
            envelope.Release.Slope = -1;
            var note = matrix.Play(440);

            Read(matrix.WaveProvider, 2205);
            // 2205 samples is half of the 0.1 s attack; with slope 1 the expected 0.25 is 0.5
            // squared, below the 0.5 a straight ramp would give.
            Assert.Equal(0.25, note.GetEnvelopeValue(0), 6);
            Read(matrix.WaveProvider, 4410);
            // 6615 samples in total is 0.15 s, halfway through the decay, and 0.75 lies halfway
            // from 1 down to the sustain level of 0.5 that the next check holds.
            Assert.Equal(0.75, note.GetEnvelopeValue(0), 6);
            Read(matrix.WaveProvider, 8820);
            Assert.Equal(0.5, note.GetEnvelopeValue(0), 6);

            // Released at the sustain level 0.5; a slope of -1 covers three quarters of the way
            // to 0 in half the release.
            note.Release();
            Read(matrix.WaveProvider, 2205);
            Assert.Equal(0.125, note.GetEnvelopeValue(0), 6);
            Read(matrix.WaveProvider, 2300);
            // 2205 + 2300 = 4505 samples is past the 4410 of the 0.1 s release, so the envelope
            // must be exactly 0.
            Assert.Equal(0, note.GetEnvelopeValue(0));
        }

        [Fact]
        public void LookUpTableInterpolatesBetweenEntriesAndClampsOutsideItsRange()
        {
            var table = new LookUpTable(5) { MinT = 0, MaxT = 10 };
            table.Update(FSharpFunc<int, double>.FromConverter(i => i * i));

            // The expected values fit table entries for i = 0 through 5, spaced 2 apart over 0 to
            // 10: t = 3 lies halfway between 1 and 4, giving 2.5; t = 4 hits the entry 4; t below
            // 0 clamps to 0, and t above 10 clamps to the last entry, 25.
            Assert.Equal(2.5, table.LookUp(3), 10);
            Assert.Equal(4, table.LookUp(4), 10);
            Assert.Equal(0, table.LookUp(-1));
            Assert.Equal(25, table.LookUp(11));
        }
    }
}
