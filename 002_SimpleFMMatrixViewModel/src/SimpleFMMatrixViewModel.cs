/*
 * Builds the FM matrix and its view model, opens an ASIO output device, and starts playing the
 * matrix's wave provider during construction.
 */
namespace SimpleFMMatrix.ViewModel
{
    using NAudio.Wave;
    using SimpleFMMatrix.DataStructures;
    using System.Windows;

    public class
    SimpleFMMatrixViewModel : DependencyObject
    {


        public FMMatrix Matrix { get; private set; }
        public FMMatrixVM MatrixVM { get; private set; }


        public IWavePlayer Out { get; private set; }

        public SimpleFMMatrixViewModel()
        {
            this.Matrix = new FMMatrix();
            this.MatrixVM = new FMMatrixVM(this.Matrix);
            this.Out = new AsioOut();
            // Init must come before Play, because it gives the device the matrix's wave provider
            // as its sample source.
            this.Out.Init(Matrix.WaveProvider);
            this.Out.Play();
        }
    }


    public class SoundOutputVM : DependencyObject
    {
        internal SoundOutputVM(FMMatrix matrix)
        {

        }
    }
}
