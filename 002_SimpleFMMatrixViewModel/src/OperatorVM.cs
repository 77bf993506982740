/*
 * Wraps one Operator: its envelope goes into its own EnvelopeVM, and Ratio and Offset become
 * bindable values that write through to the operator and redraw the preview.
 */
using System.Windows;
using System;
using SimpleFMMatrix.DataStructures;

namespace SimpleFMMatrix.ViewModel {
    public class OperatorVM : DependencyObject {
        public EnvelopeVM EnvelopeVM { get; private set; }
        public ValuedDependencyObject Ratio { get; private set; }
        public ValuedDependencyObject Offset { get; private set; }

        public static readonly DependencyProperty OperatorNameProperty = DependencyProperty.Register(
            "OperatorName", typeof(string), typeof(OperatorVM), new PropertyMetadata("")
        );

        public string OperatorName {
            get { return (string)GetValue(OperatorNameProperty); }
            set { SetValue(OperatorNameProperty, value); }
        }
        internal OperatorVM(Operator e, string name, Action updatePreview) {
            // EnvelopeVM is not given updatePreview, so envelope edits do not redraw the preview.
            this.EnvelopeVM = new EnvelopeVM(e.Envelope);
            this.OperatorName = name;
            this.Ratio = new ValuedDependencyObject(e.Ratio, (o, n) => { e.Ratio = n; updatePreview(); });
            this.Offset = new ValuedDependencyObject(e.Offset, (o, n) => { e.Offset = n; updatePreview(); });
        }
    }
}
