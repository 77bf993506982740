/*
 * Top-level view model over one FMMatrix: builds view models for each operator, modulation cell,
 * output level and piano key on the same matrix, and renders waveform and spectrum previews.
 * Operator, modulation and output-level view models get BuildPreview as their change callback, so
 * editing a ratio, offset, index or level redraws both previews. EnvelopeVM is not given that
 * callback, so envelope edits leave the previews as they are.
 */
using System.Linq;
using System.Windows;
using System.Windows.Media;
using SimpleFMMatrix.DataStructures;

namespace SimpleFMMatrix.ViewModel {
    public class FMMatrixVM : DependencyObject {
        public FMMatrix FMMatrix { get; private set; }
        public OperatorVM[] Operators { get; private set; }
        public ValuedDependencyObject EnvelopeHZoom { get; private set; }
        public ModulationIndexVM[][] ModulationIndices { get; private set; }
        public OperatorOutputLevelVM[] OutputLevels { get; private set; }
        public PianoKeyVM[] PianoKeys { get; private set; }
        public ConvertMidiFileCommand ConvertMidiFileCommand { get; private set; }

        public static readonly DependencyProperty PreviewCurveProperty =
            DependencyProperty.Register("PreviewCurve", typeof(Geometry), typeof(FMMatrixVM), new PropertyMetadata());
        public Geometry PreviewCurve {
            get { return (Geometry)GetValue(PreviewCurveProperty); }
            set { SetValue(PreviewCurveProperty, value); }
        }

        public static readonly DependencyProperty PreviewSpectrumProperty =
            DependencyProperty.Register("PreviewSpectrum", typeof(Geometry), typeof(FMMatrixVM), new PropertyMetadata());
        public Geometry PreviewSpectrum {
            get { return (Geometry)GetValue(PreviewSpectrumProperty); }
            set { SetValue(PreviewSpectrumProperty, value); }
        }

        private void BuildPreview() {
            // A sample of 1 maps to y 0, 0 to 25 and -1 to 50; x is the sample index.
            var points = FMMatrix.PreviewWaveForm().Select((d, i) => new Point(i, (-d + 1) * 25));
            var curve = new StreamGeometry();
            using (var ctx = curve.Open()) {
                // First() needs at least one sample; the figure is open and unfilled.
                ctx.BeginFigure(points.First(), false, false);
                ctx.PolyLineTo(points.ToList(), true, false);
            }
            curve.Freeze();
            this.PreviewCurve = curve;


            // A spectrum value of 1 maps to y 0 and 0 to the baseline at 50.
            int scale = 50;
            var spectrum = FMMatrix.PreviewSpectrum();
            var points2 = spectrum.Select((d, i) => new Point(i, (-d + 1) * scale));
            var curve2 = new StreamGeometry();
            using (var ctx = curve2.Open()) {
                // Starts on the baseline and, after the last bin, returns to it at x =
                // spectrum.Length, so the closed, filled shape stands on the baseline.
                ctx.BeginFigure(new Point(0, scale), true, true);
                ctx.PolyLineTo(points2.ToList(), true, false);
                ctx.LineTo(new Point(spectrum.Length, scale), true, false);
            }
            curve2.Freeze();
            this.PreviewSpectrum = curve2;
        }

        internal FMMatrixVM(FMMatrix matrix) {
            this.FMMatrix = matrix;
            // Operators are lettered A, B, C… by index, the same letters ModulationIndexVM builds.
            this.Operators = matrix.Operators.Select((o, i) => new OperatorVM(o, ((char)('A' + i)).ToString(), this.BuildPreview)).ToArray();
            double initialZoom = 8.0;
            // The shared zoom is pushed into every operator's envelope HZoom, whose callback
            // redraws that envelope's curves.
            this.EnvelopeHZoom = new ValuedDependencyObject(initialZoom, (o, n) => { foreach (var op in Operators) op.EnvelopeVM.HZoom.Value = n; });
            // Uses the extension in ExtensionMethods, so the cells come out as a jagged array
            // indexed [row][column].
            this.ModulationIndices = matrix.ModIndices.Select((o, i, j) => new ModulationIndexVM(matrix, i, j, this.BuildPreview));
            this.OutputLevels = matrix.OutputLevels.Select((o, i) => new OperatorOutputLevelVM(matrix, i, this.BuildPreview)).ToArray();
            this.PianoKeys = PianoKey.AllKeys.Select(k => new PianoKeyVM(matrix, k)).ToArray();

            this.ConvertMidiFileCommand = new ConvertMidiFileCommand(matrix);

            // Draws the first previews, since no change callback has run yet.
            BuildPreview();
        }
    }
}
