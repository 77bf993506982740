/*
 * Checks MIDI handling end to end: each test builds events with NAudio, writes them to a temporary
 * file, reads them back through MIDI.FromStream, and passes the result to MidiOperations. One test
 * renders to a wave file and measures pitch and timing with Tone.Amplitude. One inspects the note
 * list that Flatten returns, and one feeds in bytes that are not MIDI and expects
 * MidiFileFormatException.
 */
using System.IO;
using System.Linq;
using System.Text;
using MidiDecoder;
using NAudio.Midi;
using NAudio.Wave;
using SimpleFMMatrix.DataStructures;
using Xunit;

namespace SimpleFMMatrix.Tests
{
    public class MidiTests
    {
        static MIDI WriteAndRead(MidiEventCollection events, string path)
        {
            // Sending the events through a real file means the reading in FromStream is tested as
            // well, not only the events built in memory.
            events.PrepareForExport();
            MidiFile.Export(path, events);
            using (var file = File.OpenRead(path))
            {
                return MIDI.FromStream(file);
            }
        }

        [Fact]
        public void RendersEachNoteAtItsPitchAndTimeAfterTheTempoChange()
        {
            // 480 ticks a quarter note at 500000 µs: note 60 plays from 0.5 s to 1 s. The tempo
            // then halves the quarter note, so note 72 plays from 1.25 s to 1.5 s.
            var events = new MidiEventCollection(1, 480);
            events.AddTrack();
            events.AddTrack();
            // The tempo change is on track 0 and the notes are on track 1, so the rendering must
            // apply a tempo taken from another track.
            events.AddEvent(new TempoEvent(250000, 960), 0);
            events.AddEvent(new MetaEvent(MetaEventType.EndTrack, 0, 960), 0);
            events.AddEvent(new NoteEvent(480, 1, MidiCommandCode.NoteOn, 60, 100), 1);
            events.AddEvent(new NoteEvent(960, 1, MidiCommandCode.NoteOff, 60, 0), 1);
            events.AddEvent(new NoteEvent(1440, 1, MidiCommandCode.NoteOn, 72, 100), 1);
            // A note-on with velocity 0 ends a note in MIDI, so note 72 stops at tick 1920 just as
            // a note-off would.
            events.AddEvent(new NoteEvent(1920, 1, MidiCommandCode.NoteOn, 72, 0), 1);
            events.AddEvent(new MetaEvent(MetaEventType.EndTrack, 0, 1920), 1);
            var midiPath = Path.GetTempFileName();
            var wavePath = Path.GetTempFileName();
            MidiOperations.ConvertAndWriteToWave(WriteAndRead(events, midiPath), new FMMatrix(), wavePath);

            float[] samples;
            using (var reader = new WaveFileReader(wavePath))
            {
                samples = new float[reader.SampleCount];
                reader.ToSampleProvider().Read(samples, 0, samples.Length);
            }
            File.Delete(midiPath);
            File.Delete(wavePath);

            const double C4 = 261.63, C5 = 523.25;
            // The first 22050 samples are the 0.5 s before note 60 starts, and they must be exact
            // silence.
            Assert.All(samples.Take(22050), s => Assert.Equal(0, s));
            // Samples 26460 to 39690 are 0.6 to 0.9 s, inside note 60, where C4 is heard and C5 is
            // not; 57330 to 63945 are 1.3 to 1.45 s, inside note 72.
            Assert.InRange(Tone.Amplitude(samples, 26460, 13230, C4), 0.03, 0.1);
            Assert.InRange(Tone.Amplitude(samples, 26460, 13230, C5), 0, 0.005);
            Assert.InRange(Tone.Amplitude(samples, 57330, 6615, C5), 0.03, 0.1);
            // Note 72's release runs on for a second past its note-off at 1.5 s.
            Assert.InRange(Tone.Amplitude(samples, 88200, 8820, C5), 0.01, 0.1);
            // 66150 samples is the note-off at 1.5 s, and 44100 more leave room for the one-second
            // release.
            Assert.True(samples.Length >= 66150 + 44100);
        }

        [Fact]
        public void FlattenKeepsChannelsApartEndsHeldNotesWithTheirTrackAndSortsByStart()
        {
            // Format 0: channel 2 holds note 60 from tick 0 to the end of the track at 192, while
            // channel 1 plays note 60 from 48 to 96.
            var events = new MidiEventCollection(0, 96);
            events.AddEvent(new NoteEvent(0, 2, MidiCommandCode.NoteOn, 60, 100), 0);
            events.AddEvent(new NoteEvent(48, 1, MidiCommandCode.NoteOn, 60, 100), 0);
            events.AddEvent(new NoteEvent(96, 1, MidiCommandCode.NoteOff, 60, 0), 0);
            events.AddEvent(new MetaEvent(MetaEventType.EndTrack, 0, 192), 0);
            var midiPath = Path.GetTempFileName();
            var flat = MidiOperations.Flatten(WriteAndRead(events, midiPath), new FMMatrix());
            File.Delete(midiPath);

            // At 96 ticks a quarter note and the default 500000 µs, tick 48 is 0.25 s or 11025
            // samples and tick 96 is 22050; channel 2's note is never switched off, so it ends
            // with the track at tick 192, or 44100. Channel 1's note-off must not close channel
            // 2's note of the same pitch, and the list comes back sorted by start sample.
            Assert.Equal(new[] { "0 - 44100", "11025 - 22050" }, flat.Item1.Select(n => n.ToString()));
            Assert.Equal(60, flat.Item1[0].Pitch);
            // Item2 is 44100, where both the held note and the track end.
            Assert.Equal(44100, flat.Item2);
        }

        [Fact]
        public void AStreamThatIsNotMidiThrowsMidiFileFormatException()
        {
            // These bytes begin a RIFF wave header, not a MIDI header; the reader's
            // FormatException or EndOfStreamException comes back as MidiFileFormatException
            // carrying the same message.
            var notMidi = new MemoryStream(Encoding.ASCII.GetBytes("RIFF\0\0\0\0WAVEfmt "));
            var ex = Assert.Throws<MidiFileFormatException>(() => MIDI.FromStream(notMidi));
            Assert.Contains("MIDI", ex.Message);
        }
    }
}
