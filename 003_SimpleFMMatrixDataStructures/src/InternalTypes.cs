/*
 * Adapts a float renderer to NAudio's byte-based IWaveProvider. Subclasses fill float samples, and
 * the byte Read reinterprets them as raw IEEE float bytes.
 */
using System;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;

namespace SimpleFMMatrix.DataStructures
{
    public static partial class InternalTypes
    {
        [Serializable]
        [AbstractClass]
        internal abstract partial class DoubleWaveSeq : IWaveProvider
        {
            internal WaveFormat format;

            public WaveFormat WaveFormat { get { return this.format; } }

            /// <summary>
            /// Renders count/4 floats and copies them into buffer as bytes.
            /// </summary>
            public int Read(byte[] buffer, int offset, int count)
            {
                // One 32-bit float is 4 bytes. If count is not divisible by 4, its last bytes are
                // left unwritten.
                var floats = new float[count / 4];
                this.Read(floats, 0, floats.Length);
                Buffer.BlockCopy(floats, 0, buffer, offset, floats.Length * 4);
                // Returning the full count tells NAudio that every byte was filled, so the stream
                // never reports an end.
                return count;
            }

            public abstract void Read(float[] buffer, int offset, int count);
        }
    }
}
