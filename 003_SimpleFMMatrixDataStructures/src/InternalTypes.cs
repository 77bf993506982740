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

            /// <summary>
            /// Subclasses fill count floats into buffer starting at offset.
            /// </summary>
            public abstract void Read(float[] buffer, int offset, int count);
        }
    }
}
