using System;
using System.Collections.Generic;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    internal partial class FMWaveSeq : InternalTypes.DoubleWaveSeq
    {
        /// <summary>
        /// The notes list holds the notes currently playing, as exposed by AllNotes.
        /// </summary>
        internal FMMatrixBase matrix;
        internal List<FMNote> notes;
        internal object[] locks;

        internal FMWaveSeq(FMMatrixBase matrix)
        {
            this.matrix = matrix;
            this.notes = new List<FMNote>();
            this.format = NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(44100, 1);
        }

        /// <summary>
        /// Play and Release come from the window's thread while the sound card's thread reads, so
        /// every use of the notes list holds its lock.
        /// </summary>
        public FMNote Play(double f0)
        {
            var note = new FMNote(this.matrix, f0, 1);
            lock (this.notes)
            {
                this.notes.Add(note);
            }

            return note;
        }

        public IEnumerable<FMNote> AllNotes
        {
            get
            {
                lock (this.notes)
                {
                    return this.notes.ToArray();
                }
            }
        }

        public override void Read(float[] buffer, int offset, int count)
        {
            lock (this.notes)
            {
                for (var i = 0; i < count; i++)
                {
                    var sum = 0.0;
                    foreach (var n in this.notes)
                    {
                        sum += n.Next();
                    }

                    buffer[offset + i] = (float) sum;
                }

                // An ended note adds only zeros, so dropping it once a block is soon enough.
                this.notes.RemoveAll(n => n.noteEnded);
            }
        }
    }
}
