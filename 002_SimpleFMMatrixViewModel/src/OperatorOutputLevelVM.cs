/*
 * Exposes output level i of the matrix as a bindable value; each change writes back into the
 * matrix, then calls updatePreview.
 */
namespace SimpleFMMatrix.ViewModel
{
    using SimpleFMMatrix.DataStructures;
    using System;

    public class
    OperatorOutputLevelVM : IntValuedDependencyObject
    {
        internal
        OperatorOutputLevelVM(FMMatrix matrix, int i, Action updatePreview)
            : base(matrix.OutputLevels[i], (o, n) => { matrix.OutputLevels[i] = n; updatePreview(); })
        { }
    }
}
