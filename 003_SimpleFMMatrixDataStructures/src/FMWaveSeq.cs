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
    }
}
