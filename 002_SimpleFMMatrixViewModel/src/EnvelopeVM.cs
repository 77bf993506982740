/*
 * Exposes one Envelope's parameters as bindable values and keeps three drawn phase curves (attack,
 * decay, release) in step with them. Each value's change callback writes into the shared Envelope
 * and then redraws only the phases that read it. A level shared by two phases redraws both,
 * because the phases chain: attack starts at KeyOnLevel, decay at attack's end level, and release
 * at decay's end level. HZoom and Height only change the drawing, so they redraw all three.
 */
using System;
using System.Windows;
using System.Windows.Media;
using SimpleFMMatrix.DataStructures;

namespace SimpleFMMatrix.ViewModel {
    public class EnvelopeVM : DependencyObject {
        private Envelope Envelope { get; set; }
        public ValuedDependencyObject KeyOnLevel { get; private set; }
        public ValuedDependencyObject AttackSlope { get; private set; }
        public ValuedDependencyObject AttackDuration { get; private set; }
        public ValuedDependencyObject PeakLevel { get; private set; }
        public ValuedDependencyObject DecaySlope { get; private set; }
        public ValuedDependencyObject DecayDuration { get; private set; }
        public ValuedDependencyObject SustainLevel { get; private set; }
        public ValuedDependencyObject ReleaseSlope { get; private set; }
        public ValuedDependencyObject ReleaseDuration { get; private set; }
        public ValuedDependencyObject KeyOffLevel { get; private set; }
        public ADSRCurveDependencyObject AttackCurves { get; private set; }
        public ADSRCurveDependencyObject DecayCurves { get; private set; }
        public ADSRCurveDependencyObject ReleaseCurves { get; private set; }
        public ValuedDependencyObject HZoom { get; private set; }
        public ValuedDependencyObject Height { get; private set; }

        /// <summary>
        /// Samples the phase at 64 equal time steps from startlevel, maps each (time, amplitude) to
        /// pixels, and builds an open stroke plus a copy closed down to level 0 for filling.
        /// </summary>
        private void UpdateCurve(ADSRCurveDependencyObject target, double startlevel, EnvelopePhase phase) {
            var start = startlevel;
            // Example: Height 50 gives a step of 0.1; starting at 1.0 with an end level of 0.2
            // flips it to -0.1.
            var step = 5.0 / Height.Value;
            if (start > phase.EndLevel) step = -step;
            target.ValueIncrement = step;

            // x is time times 2^HZoom, so the default zoom of 8 gives 256 pixels per unit of time;
            // y is flipped, so level 1 lands at 0 and level 0 at Height.
            double HScale = Math.Pow(2.0, HZoom.Value);
            double YScale = Height.Value;

            Func<double, double, Point> calcpos = (x, y) => new Point(x * HScale, (1 - y) * YScale);

            var curvegeo = new StreamGeometry();
            var closedcurvegeo = new StreamGeometry();
            using (var ctx = curvegeo.Open()) 
            using (var closedctx = closedcurvegeo.Open()) {
                var startpos = calcpos(0.0, start);
                ctx.BeginFigure(startpos, true, false);
                closedctx.BeginFigure(startpos, true, true);
                const int n = 64;
                // Starts at 1 because point 0 is the figure's start; at i = 64 the time equals
                // Duration exactly.
                for (int i = 1; i <= n; i++) {
                    var time = i * phase.Duration / n;
                    var amp = phase.AmplitudeAt(start, time);
                    var pos = calcpos(time, amp);
                    ctx.LineTo(pos, true, false);
                    closedctx.LineTo(pos, true, false);
                }

                // Drops to level 0 at the phase's end and returns to the origin, so the closed
                // figure covers the area under the curve.
                closedctx.LineTo(calcpos(phase.Duration, 0), true, false);
                closedctx.LineTo(calcpos(0, 0), true, false);
            }

            // Frozen geometries cannot be changed after they are handed to the bindings.
            curvegeo.Freeze();
            closedcurvegeo.Freeze();
            target.Curve = curvegeo;
            target.ClosedCurve = closedcurvegeo;
            // Example: Duration 0.5 at HZoom 8 gives a width of 128 pixels.
            target.CurveWidth = calcpos(phase.Duration, 0.0).X;
        }

        internal EnvelopeVM(Envelope e) {
            this.Envelope = e;

            // The lambdas read the envelope when they run, so each redraw uses the values just
            // written by a callback.
            Action updateAttack = () => UpdateCurve(AttackCurves, e.KeyOnLevel, e.Attack);
            Action updateDecay = () => UpdateCurve(DecayCurves, e.Attack.EndLevel, e.Decay);
            Action updateRelease = () => UpdateCurve(ReleaseCurves, e.Decay.EndLevel, e.Release);

            Action updateAll = () => {
                updateAttack();
                updateDecay();
                updateRelease();
            };

            // Created before the value objects whose callbacks draw into them.
            this.AttackCurves = new ADSRCurveDependencyObject();
            this.DecayCurves = new ADSRCurveDependencyObject();
            this.ReleaseCurves = new ADSRCurveDependencyObject();

            this.KeyOnLevel = new ValuedDependencyObject(e.KeyOnLevel, (o, n) => { e.KeyOnLevel = n; updateAttack(); });
            this.AttackSlope = new ValuedDependencyObject(e.Attack.Slope, (o, n) => { e.Attack.Slope = n; updateAttack(); });
            this.AttackDuration = new ValuedDependencyObject(e.Attack.Duration, (o, n) => { e.Attack.Duration = n; updateAttack(); });
            // The peak is both attack's end and decay's start, so both curves are redrawn.
            this.PeakLevel = new ValuedDependencyObject(e.Attack.EndLevel, (o, n) => { e.Attack.EndLevel = n; updateAttack(); updateDecay(); });
            this.DecaySlope = new ValuedDependencyObject(e.Decay.Slope, (o, n) => { e.Decay.Slope = n; updateDecay(); });
            this.DecayDuration = new ValuedDependencyObject(e.Decay.Duration, (o, n) => { e.Decay.Duration = n; updateDecay(); });
            // The sustain level is decay's end and release's start.
            this.SustainLevel = new ValuedDependencyObject(e.Decay.EndLevel, (o, n) => { e.Decay.EndLevel = n; updateDecay(); updateRelease(); });
            this.ReleaseSlope = new ValuedDependencyObject(e.Release.Slope, (o, n) => { e.Release.Slope = n; updateRelease(); });
            this.ReleaseDuration = new ValuedDependencyObject(e.Release.Duration, (o, n) => { e.Release.Duration = n; updateRelease(); });
            this.KeyOffLevel = new ValuedDependencyObject(e.Release.EndLevel, (o, n) => { e.Release.EndLevel = n; updateRelease(); });
            this.HZoom = new ValuedDependencyObject(8.0, (o, n) => updateAll());
            this.Height = new ValuedDependencyObject(50.0, (o, n) => updateAll());
            
            // Runs only after Height and HZoom exist, because UpdateCurve reads both.
            updateAll();
        }
    }
}
