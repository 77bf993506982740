/*
 * Lets the user pick a MIDI file, parses it, asks where to save a wave file, and renders the MIDI
 * through the FMMatrix given at construction. Each step stops the command at a cancel or an
 * exception. Error messages go to a message box owned by the window passed as the command
 * parameter.
 */
using System;
using System.Windows;
using SimpleFMMatrix.DataStructures;
using System.Windows.Input;
using Microsoft.Win32;
using MidiDecoder;
using System.IO;

namespace SimpleFMMatrix.ViewModel {
    public class ConvertMidiFileCommand : ICommand {
        private FMMatrix matrix;

        public ConvertMidiFileCommand(FMMatrix _matrix) {
            this.matrix = _matrix;
        }

        public bool CanExecute(object parameter) {
            // Always executable, so nothing here ever raises CanExecuteChanged.
            return true;
        }

        public event EventHandler CanExecuteChanged = (param, e) => { };

        public void Execute(object parameter) {
            // The window owns both dialogs and the message boxes; any other parameter makes the
            // command do nothing.
            if (!(parameter is Window)) {
                return;
            }

            Window win = (Window)parameter;

            var dlg = new OpenFileDialog();
            dlg.Filter = "MIDI File (*.mid)|*.mid";

            if (!dlg.ShowDialog(win).Value) {
                return;
            }

            MIDI midi = null;
            try {
                // The stream is opened read-only and is closed before any dialog or rendering
                // starts.
                using (var file = new FileStream(dlg.FileName, FileMode.Open, FileAccess.Read)) {
                    midi = MIDI.FromStream(file);
                }
            } catch (MidiFileFormatException ex) {
                MessageBox.Show(win, "Error parsing midi file: \r\n" + ex.Message, "MidiFileFormatException", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            } catch (Exception ex) {
                MessageBox.Show(win, "Error parsing midi file: \r\n" + ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            var saveFileDialog = new SaveFileDialog();
            saveFileDialog.Filter = "Wave File (*.wav)|*.wav";

            if (!saveFileDialog.ShowDialog(win).Value) {
                return;
            }

            try {
                // The matrix's current settings, as edited through the view models, decide how the
                // MIDI sounds.
                MidiOperations.ConvertAndWriteToWave(midi, matrix, saveFileDialog.FileName);
            } catch (Exception ex) {
                MessageBox.Show(win, "Error writing wave file: \r\n" + ex.Message, "Exception", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
