// Stand-in for the MidiDecoder library, which no package registry serves: reads a standard MIDI
// file by handing on to NAudio's MIDI file reader.
using System;
using System.IO;
using NAudio.Midi;

namespace MidiDecoder
{
    public class MIDI
    {
        public MidiEventCollection Events { get; private set; }

        public static MIDI FromStream(Stream stream)
        {
            try
            {
                return new MIDI { Events = new MidiFile(stream, false).Events };
            }
            catch (Exception ex) when (ex is FormatException || ex is EndOfStreamException)
            {
                throw new MidiFileFormatException(ex.Message, ex);
            }
        }
    }

    public class MidiFileFormatException : Exception
    {
        public MidiFileFormatException(string message, Exception inner) : base(message, inner) { }
    }
}
