/*
 * Wraps an integer in a dependency property whose change callback passes the old and new values to
 * an action supplied at construction.
 */
using System;
using System.Windows;

namespace SimpleFMMatrix.ViewModel {
    public class IntValuedDependencyObject : DependencyObject {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            "Value", typeof(int), typeof(IntValuedDependencyObject),
            new PropertyMetadata(0, (d, e) => {
                ((IntValuedDependencyObject)d).OnValuedChanged((int)e.OldValue, (int)e.NewValue);
            }));
        public int Value {
            get { return (int)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        /// <summary>
        /// Starts as a no-op, and a null action leaves it that way.
        /// </summary>
        private Action<int, int> OnValuedChanged = (o, n) => { };
        public IntValuedDependencyObject(int _Value, Action<int, int> _OnValueChanged) {
            // Value is set before the action is stored, so the initial value reaches only the
            // no-op and never the caller's action.
            this.Value = _Value;
            if (_OnValueChanged != null) {
                this.OnValuedChanged = _OnValueChanged;
            }
        }
    }
}
