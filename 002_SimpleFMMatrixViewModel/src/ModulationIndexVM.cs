/*
 * One cell of the modulation matrix as a bindable integer: the base class holds the index and
 * forwards changes to the matrix. The cell also records whether it sits on the diagonal and which
 * operator letter names it.
 */
using System;
using System.Windows;
using SimpleFMMatrix.DataStructures;

namespace SimpleFMMatrix.ViewModel {
    public partial class ModulationIndexVM : IntValuedDependencyObject {
        public static readonly DependencyProperty IsSelfFeedBackProperty = DependencyProperty.Register(
            "IsSelfFeedBack", typeof(bool), typeof(ModulationIndexVM), new PropertyMetadata(false)
        );

        public bool IsSelfFeedBack {
            get { return (bool)GetValue(IsSelfFeedBackProperty); }
            set { SetValue(IsSelfFeedBackProperty, value); }
        }

        public static readonly DependencyProperty OperatorNameProperty = DependencyProperty.Register(
            "OperatorName", typeof(string), typeof(ModulationIndexVM), new PropertyMetadata("")
        );

        public string OperatorName {
            get { return (string)GetValue(OperatorNameProperty); }
            set { SetValue(OperatorNameProperty, value); }
        }

        /// <summary>
        /// Each change writes the new index into ModIndices[i, j], then refreshes the preview; the
        /// cell is named after operator i, its carrier.
        /// </summary>
        internal ModulationIndexVM(FMMatrix matrix, int i, int j, Action updatePreview)
            : base(matrix.ModIndices[i, j], (o, n) => { matrix.ModIndices[i, j] = n; updatePreview(); }) {
            // A diagonal cell, where row equals column, is an operator modulating itself.
            this.IsSelfFeedBack = i == j;
            // Example: i = 2 gives "C", matching the name FMMatrixVM gives the third OperatorVM.
            this.OperatorName = ((char)('A' + i)).ToString();
        }
    }
}
