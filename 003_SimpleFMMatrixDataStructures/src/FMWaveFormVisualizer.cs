/*
 * Turns a note into a preview sampler: it plays the patch at a fixed pitch and hands back
 * consecutive samples on request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace SimpleFMMatrix.DataStructures
{
    [Serializable]
    public class FMWaveFormVisualizer: FMNote
    {
        /// <summary>
        /// Plays at velocity 1, the peak that the previews' scales assume.
        /// </summary>
        public FMWaveFormVisualizer(double f0, FMMatrixBase matrix) : base(matrix, f0, 1)
        {
        }

        /// <summary>
        /// ToList forces Next in index order. Each call continues from where the last one stopped.
        /// </summary>
        public List<double> GetSamples(int count)
        {
            return SeqModule.Initialize(count, FSharpFunc<int, double>.FromConverter(
                    obj => this.Next())).ToList();
        }
    }
}
