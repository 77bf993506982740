/*
 * The read-only view of a patch that FMNote reads operators, modulation grid and output levels
 * through.
 */
using System;
using Microsoft.FSharp.Core;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    [AbstractClass]
    public abstract class FMMatrixBase
    {
        public abstract Operator[] Operators { get; }

        public abstract int[,] ModIndices { get; }

        public abstract int[] OutputLevels { get; }
    }
}
