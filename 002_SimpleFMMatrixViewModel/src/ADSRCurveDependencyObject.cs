/*
 * Holds the drawn shape of one envelope phase as WPF dependency properties, so a bound view
 * redraws whenever EnvelopeVM.UpdateCurve replaces these values. Curve is the open line of the
 * phase, ClosedCurve the same line closed down to level 0 for filling, and CurveWidth the phase's
 * width in pixels.
 */
using System.Windows;
using System.Windows.Media;

namespace SimpleFMMatrix.ViewModel {
    public class ADSRCurveDependencyObject : DependencyObject {
        public static readonly DependencyProperty CurveProperty = DependencyProperty.Register("Curve", typeof(Geometry), typeof(ADSRCurveDependencyObject), new PropertyMetadata());
        public static readonly DependencyProperty ClosedCurveProperty = DependencyProperty.Register("ClosedCurve", typeof(Geometry), typeof(ADSRCurveDependencyObject), new PropertyMetadata());
        /// <summary>
        /// Set by EnvelopeVM to 5 / Height and negated when the phase falls, so with Height 50 a
        /// rising phase gets 0.1 and a falling one -0.1.
        /// </summary>
        public static readonly DependencyProperty ValueIncrementProperty = DependencyProperty.Register("ValueIncrement", typeof(double), typeof(ADSRCurveDependencyObject), new PropertyMetadata(0.0));
        public static readonly DependencyProperty CurveWidthProperty = DependencyProperty.Register("CurveWidth", typeof(double), typeof(ADSRCurveDependencyObject), new PropertyMetadata(1.0));

        public Geometry Curve {
            get { return (Geometry)GetValue(CurveProperty); }
            set { SetValue(CurveProperty, value); }
        }

        public Geometry ClosedCurve {
            get { return (Geometry)GetValue(ClosedCurveProperty); }
            set { SetValue(ClosedCurveProperty, value); }
        }

        public double ValueIncrement {
            get { return (double)GetValue(ValueIncrementProperty); }
            set { SetValue(ValueIncrementProperty, value); }
        }

        public double CurveWidth {
            get { return (double)GetValue(CurveWidthProperty); }
            set { SetValue(CurveWidthProperty, value); }
        }

        /// <summary>
        /// Internal, so only code in this assembly, such as EnvelopeVM, creates these objects.
        /// </summary>
        internal ADSRCurveDependencyObject() { }
    }
}
