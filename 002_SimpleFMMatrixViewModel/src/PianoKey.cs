/*
 * Builds once, in the static constructor, the full set of 88 piano keys from MIDI 21 to 108, each
 * with a black/white flag and layout hints for drawing a keyboard. Keys cannot be created or
 * changed elsewhere.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SimpleFMMatrix.ViewModel {
    public class PianoKey {
        public static readonly IEnumerable<PianoKey> AllKeys;

        static PianoKey() {
            //http://en.wikipedia.org/wiki/Piano_key_frequencies

            Func<int, bool> CalcIsBlackKey = i => {
                // i % 12 is the pitch class with 0 as C, so 1, 3, 6, 8 and 10 are black; MIDI 21
                // gives 9 (white) and 22 gives 10 (black).
                switch (i % 12) {
                    case 0: return false;
                    case 1: return true;
                    case 2: return false;
                    case 3: return true;
                    case 4: return false;
                    case 5: return false;
                    case 6: return true;
                    case 7: return false;
                    case 8: return true;
                    case 9: return false;
                    case 10: return true;
                    case 11: return false;
                    default: throw new Exception("LOL WUT");
                }
            };

            Func<int, double> CalcXShift = i => {
                // MIDI 22, the lowest black key, would get 2 from case 10 but is kept at 0; pitch
                // class 8 is never shifted.
                if (i == 22) return 0.0;
                switch (i % 12) {
                    case 1: return -1;
                    case 3: return 1;
                    case 6: return -2;
                    case 10: return 2;
                    default: return 0;
                }
            };

            // Index 0…87 becomes MIDI 21…108, so AllKeys[k] has MidiNumber k + 21, which
            // PlayByKeyboardBehavior relies on; ToList builds the keys once.
            AllKeys = new object[88].Select((o, i) => i + 21).Select(i => new PianoKey(
                CalcIsBlackKey(i), i, CalcXShift(i), CalcIsBlackKey(i) ? 1 : 0)).ToList();
        }

        public bool IsBlackKey { get; private set; }
        public int MidiNumber { get; private set; }
        public double DisplayXShift { get; private set; }
        /// <summary>
        /// 1 for black keys and 0 for white.
        /// </summary>
        public int DisplayZIndex { get; private set; }

        private PianoKey(bool _IsBlackKey, int _MidiNumber, double _DisplayXShift, int _DisplayZIndex) {
            this.IsBlackKey = _IsBlackKey;
            this.MidiNumber = _MidiNumber;
            this.DisplayXShift = _DisplayXShift;
            this.DisplayZIndex = _DisplayZIndex;
        }
    }
}
