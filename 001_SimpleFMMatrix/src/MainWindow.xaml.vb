''' <summary>
''' The synthesizer's window over a new SimpleFMMatrixViewModel; the computer keyboard plays its
''' piano through PlayByKeyboardBehavior.
''' </summary>
Class MainWindow

    Public Sub New()
        Dim viewModel As New ViewModel.SimpleFMMatrixViewModel()
        DataContext = viewModel
        InitializeComponent()
        Dim keyboard As New ViewModel.PlayByKeyboardBehavior() With {.MatrixVM = viewModel.MatrixVM}
        keyboard.Attach(Me)
    End Sub

End Class
