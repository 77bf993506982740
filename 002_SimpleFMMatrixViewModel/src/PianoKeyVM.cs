/*
 * Turns a bindable IsPressed flag into starting and releasing a note on the shared FMMatrix,
 * keeping the playing note in Note between the two.
 */
using System;
using System.Windows;
using SimpleFMMatrix.DataStructures;

namespace SimpleFMMatrix.ViewModel {
    public class PianoKeyVM : DependencyObject {
        public FMMatrix Matrix { get; private set; }
        public PianoKey PianoKey { get; private set; }
        public FMNote Note { get; private set; }

        public static readonly DependencyProperty IsPressedProperty =
            DependencyProperty.Register("IsPressed", typeof(bool), typeof(PianoKeyVM), new PropertyMetadata(false, (d, e) => {
                var pkvm = (PianoKeyVM)d;
                // WPF calls this only when the value actually changes, so setting true twice
                // starts no second note.
                if ((bool)e.NewValue) {
                    pkvm.OnPress();
                } else {
                    pkvm.OnRelease();
                }
            }));
        public bool IsPressed {
            get { return (bool)GetValue(IsPressedProperty); }
            set { SetValue(IsPressedProperty, value); }
        }

        protected void OnPress() {
            // A key already holding a note plays nothing more, so each key plays at most one note.
            if (this.Note == null) {
                // Equal temperament with A4 = 440 Hz at MIDI 69; MIDI 60 gives 440 · 2^(-9/12) ≈
                // 261.6 Hz.
                this.Note = this.Matrix.Play(440 * Math.Pow(2, ((this.PianoKey.MidiNumber) - 69) / 12.0));
            }
        }
        protected void OnRelease() {
            // Clearing Note lets the next press start a fresh note.
            if (this.Note != null) {
                this.Note.Release();
                this.Note = null;
            }
        }

        public PianoKeyVM(FMMatrix matrix, PianoKey _Key) {
            this.Matrix = matrix;
            this.PianoKey = _Key;
        }
    }
}
