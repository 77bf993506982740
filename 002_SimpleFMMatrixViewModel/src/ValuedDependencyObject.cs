/*
 * Wraps one double in a WPF dependency property and forwards each change, as old and new values,
 * to a per-instance callback.
 */
namespace SimpleFMMatrix.ViewModel
{
    using System;
    using System.Windows;

    public class
    ValuedDependencyObject : DependencyObject
    {
        public double Value
        {
            get { return (double) GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }


        /// <summary>
        /// A no-op default, so the static change callback has something to call when no callback is
        /// given.
        /// </summary>
        private Action<double, double> OnValuedChanged = 
            new Action<double, double>( (o, n) => { return; });

        internal
        ValuedDependencyObject(double _Value, Action<double, double> _OnValueChanged)
        {
            // Value is set before the callback is stored, so this first assignment reaches only
            // the no-op; a value of 0 equals the default and raises nothing.
            this.Value = _Value;
            if (_OnValueChanged != null)
                this.OnValuedChanged = _OnValueChanged;
        }


        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double), typeof(ValuedDependencyObject),
            new PropertyMetadata(0d, (DependencyObject d, DependencyPropertyChangedEventArgs e) => 
            { ((ValuedDependencyObject)d).OnValuedChanged( (double)e.OldValue, (double)e.NewValue); }));

    }
}
