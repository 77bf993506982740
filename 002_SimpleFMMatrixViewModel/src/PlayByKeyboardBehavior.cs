/*
 * Attaches to a window and turns computer-keyboard presses into presses of the PianoKeyVMs in the
 * bound FMMatrixVM. KeyDown maps the key to a MIDI number, Shift adding two octaves, records it in
 * heldNotes and presses the matching piano key. KeyUp looks up the number recorded for that key
 * and releases the same piano key. MatrixVM must be set before any mapped key is pressed.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace SimpleFMMatrix.ViewModel {
    public class PlayByKeyboardBehavior : Behavior<Window> {
        public static readonly DependencyProperty MatrixVMProperty =
            DependencyProperty.Register("MatrixVM", typeof(FMMatrixVM), typeof(PlayByKeyboardBehavior), new PropertyMetadata());

        public FMMatrixVM MatrixVM {
            get { return (FMMatrixVM)GetValue(MatrixVMProperty); }
            set { SetValue(MatrixVMProperty, value); }
        }

        // The note each held key started, so that its release ends that note whatever Shift does.
        private readonly Dictionary<Key, int> heldNotes = new Dictionary<Key, int>();

        /// <summary>
        /// Two rows: Z… starts at MIDI 48 and Q… at MIDI 60, so comma and Q both give 60. Any other
        /// key gives -1.
        /// </summary>
        private int MapKeyboard(Key key) {
            switch (key) {
                case Key.Z: return 48;
                case Key.S: return 49;
                case Key.X: return 50;
                case Key.D: return 51;
                case Key.C: return 52;
                case Key.V: return 53;
                case Key.G: return 54;
                case Key.B: return 55;
                case Key.H: return 56;
                case Key.N: return 57;
                case Key.J: return 58;
                case Key.M: return 59;
                case Key.OemComma: return 60;
                case Key.L: return 61;
                case Key.OemPeriod: return 62;
                case Key.Oem1: return 63;
                case Key.Oem2: return 64;

                case Key.Q: return 60;
                case Key.D2: return 61;
                case Key.W: return 62;
                case Key.D3: return 63;
                case Key.E: return 64;
                case Key.R: return 65;
                case Key.D5: return 66;
                case Key.T: return 67;
                case Key.D6: return 68;
                case Key.Y: return 69;
                case Key.D7: return 70;
                case Key.U: return 71;
                case Key.I: return 72;
                case Key.D9: return 73;
                case Key.O: return 74;
                case Key.D0: return 75;
                case Key.P: return 76;
                case Key.Oem4: return 77;
                case Key.OemPlus: return 78;
                case Key.Oem6: return 79;
                default: return -1;
            }
        }

        /// <summary>
        /// Shift adds 24; Shift+Y gives 93. The result stays within 48…103, inside the 21…108 key
        /// range.
        /// </summary>
        private int KeyToMidiNumber(Key key) {
            int ret = MapKeyboard(key);
            if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0 && ret != -1) {
                ret += 24;
            }
            return ret;
        }

        protected override void OnAttached() {
            base.OnAttached();

            this.AssociatedObject.KeyDown += (s, e) => {
                int midinumber = KeyToMidiNumber(e.Key);
                // Rejects unmapped keys (-1) and keys already held.
                if (midinumber < 0 || heldNotes.ContainsKey(e.Key)) return;
                heldNotes[e.Key] = midinumber;
                // PianoKeys starts at MIDI 21, so the number minus 21 is the index. Key repeat
                // returns above, while the note is playing.
                MatrixVM.PianoKeys[midinumber - 21].IsPressed = true;
            };
            this.AssociatedObject.KeyUp += (s, e) => {
                int midinumber;
                // Ignores keys with no recorded note, such as unmapped keys or ones pressed before
                // attaching.
                if (!heldNotes.TryGetValue(e.Key, out midinumber)) return;
                heldNotes.Remove(e.Key);
                MatrixVM.PianoKeys[midinumber - 21].IsPressed = false;
            };
        }
    }
}
