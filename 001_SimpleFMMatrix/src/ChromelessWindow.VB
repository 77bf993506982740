Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Windows.Shell
Imports System.Windows.Media
Imports System.Windows.Data

''' <summary>
''' 表示一个窗口,该窗口可更改标题栏和非客户区的其他标准部分中的外观。
''' </summary>
Public Class ChromelessWindow
    Inherits Window

    Public Shared ReadOnly SystemWindowBorderWidthProperty As DependencyProperty = DependencyProperty.Register("SystemWindowBorderWidth", GetType(Double), GetType(ChromelessWindow), _
                                                New FrameworkPropertyMetadata(0.0, Sub(d, e) CType(d, ChromelessWindow).OnSystemWindowBorderWidthChanged(CDbl(e.OldValue), CDbl(e.NewValue))), New ValidateValueCallback(AddressOf IsDoubleValue))
    ''' <summary>
    ''' Description:
    ''' SystemWindowBorderWidth needs to be set from here, because using a 
    ''' resource reference was causing the value to be shared between all windows
    ''' so when a window is maximized all other maximized windows extend onto
    ''' the adjacent monitors.
    ''' </summary>
    Public Property SystemWindowBorderWidth As Double
        Get
            Return GetValue(SystemWindowBorderWidthProperty)
        End Get
        Set(value As Double)
            SetValue(SystemWindowBorderWidthProperty, value)
        End Set
    End Property
    Protected Overridable Sub OnSystemWindowBorderWidthChanged(ByVal oldValue As Double, ByVal newValue As Double)
        ' Remember to add the 7 pixel gutter for the drop-shadow onto the window's 
        ' default border width.
        ResizeBorderThickness = New Thickness(newValue + 7.0)
    End Sub

    Public Shared ReadOnly ResizeBorderThicknessProperty As DependencyProperty = DependencyProperty.Register("ResizeBorderThickness", GetType(Thickness), GetType(ChromelessWindow),
                                                                         New FrameworkPropertyMetadata(New Thickness(7)))
    ''' <summary>
    ''' 获取或设置一个值,该值指示 System.Windows.Shell.WindowChrome 中窗体的调整大小区域的厚度。
    ''' </summary>
    Public Property ResizeBorderThickness As Thickness
        Get
            Return GetValue(ResizeBorderThicknessProperty)
        End Get
        Set(value As Thickness)
            SetValue(ResizeBorderThicknessProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CaptionHeightProperty As DependencyProperty = DependencyProperty.Register("CaptionHeight", GetType(Double), GetType(ChromelessWindow),
                                           New FrameworkPropertyMetadata(64.0))
    ''' <summary>
    ''' 获取或设置一个值,该值指示 System.Windows.Shell.WindowChrome 中窗体的标题区域的高度。
    ''' </summary>
    Public Property CaptionHeight As Double
        Get
            Return GetValue(CaptionHeightProperty)
        End Get
        Set(value As Double)
            SetValue(CaptionHeightProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(ChromelessWindow),
                                           New FrameworkPropertyMetadata(New CornerRadius(0.0)))
    ''' <summary>
    ''' 获取或设置一个值,该值指示 WindowChromeWorker 中窗体外角的半径。
    ''' </summary>
    Public Property CornerRadius As CornerRadius
        Get
            Return GetValue(CornerRadiusProperty)
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property

    Private MinimizeCommandBinding As New CommandBinding(Microsoft.Windows.Shell.SystemCommands.MinimizeWindowCommand, AddressOf MinimizeCommandBinding_Executed)
    Private MaximizeCommandBinding As New CommandBinding(Microsoft.Windows.Shell.SystemCommands.MaximizeWindowCommand, AddressOf MaximizeCommandBinding_Executed, AddressOf MaximizeCommandBinding_CanExecute)
    Private RestoreCommandBinding As New CommandBinding(Microsoft.Windows.Shell.SystemCommands.RestoreWindowCommand, AddressOf RestoreCommandBinding_Executed, AddressOf RestoreCommandBinding_CanExecute)
    Private CloseCommandBinding As New CommandBinding(Microsoft.Windows.Shell.SystemCommands.CloseWindowCommand, AddressOf CloseCommandBinding_Executed)
    Private SysMenuCommandBinding As New CommandBinding(Microsoft.Windows.Shell.SystemCommands.ShowSystemMenuCommand, AddressOf SysMenuCommandBinding_Executed)

    Public Sub New()
        MyBase.New()

        ''// Grab the system border width and store it locally, since we'll use it a lot
        SetResourceReference(SystemWindowBorderWidthProperty, SystemParameters.BorderWidthKey)

        ''// Setup the chrome such that the system caption is hidden, but we still get a nice non-client area that allows for "Aero-snapping" 
        ''//  and a dynamic border on Windows 7
        Dim wc As New WindowChrome()
        ''// Setting these to zero makes our custom resize area thicker on Windows 7
        wc.GlassFrameThickness = New Thickness(1.0, 0, 0, 0)

        ''// Setup binding on these things to make it easy for users to customize in xaml
        BindingOperations.SetBinding(wc, WindowChrome.CaptionHeightProperty, New Binding() With {
   .Source = Me,
   .Path = New PropertyPath(CaptionHeightProperty)
  })
        BindingOperations.SetBinding(wc, WindowChrome.CornerRadiusProperty, New Binding() With {
   .Source = Me,
   .Path = New PropertyPath(CornerRadiusProperty)
  })
        BindingOperations.SetBinding(wc, WindowChrome.ResizeBorderThicknessProperty, New Binding() With {
   .Source = Me,
   .Path = New PropertyPath(ResizeBorderThicknessProperty)
  })
        WindowChrome.SetWindowChrome(Me, wc)


        ''// Turn on ClearType rendering
        TextOptions.SetTextRenderingMode(Me, Media.TextRenderingMode.ClearType)


        ''// Build the system command shims so that minimize/maximize/close, restore, etc commands still work
        CommandBindings.Add(MinimizeCommandBinding)
        CommandBindings.Add(MaximizeCommandBinding)
        CommandBindings.Add(RestoreCommandBinding)
        CommandBindings.Add(CloseCommandBinding)
        CommandBindings.Add(SysMenuCommandBinding)

        AddHandler StateChanged, AddressOf ChromelessWindow_StateChanged
    End Sub

    Private Shared Sub ChromelessWindow_StateChanged(ByVal d As Object, ByVal e As EventArgs)
        CommandManager.InvalidateRequerySuggested()
    End Sub

#Region "Command Bindings"

    Private Shared Function IsDoubleValue(ByVal o As Object) As Boolean
        Return True
    End Function

    Private Sub MinimizeCommandBinding_Executed(ByVal s As Object, ByVal e As ExecutedRoutedEventArgs)
        Microsoft.Windows.Shell.SystemCommands.MinimizeWindow(Me)
    End Sub

    Private Sub MaximizeCommandBinding_Executed(ByVal s As Object, ByVal e As ExecutedRoutedEventArgs)
        Microsoft.Windows.Shell.SystemCommands.MaximizeWindow(Me)
    End Sub

    Private Sub MaximizeCommandBinding_CanExecute(ByVal s As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = (WindowState <> WindowState.Maximized)
    End Sub

    Private Sub RestoreCommandBinding_Executed(ByVal s As Object, ByVal e As ExecutedRoutedEventArgs)
        Microsoft.Windows.Shell.SystemCommands.RestoreWindow(Me)
    End Sub

    Private Sub RestoreCommandBinding_CanExecute(ByVal s As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = (WindowState = WindowState.Maximized)
    End Sub

    Private Sub CloseCommandBinding_Executed(ByVal s As Object, ByVal e As ExecutedRoutedEventArgs)
        Microsoft.Windows.Shell.SystemCommands.CloseWindow(Me)
    End Sub

    Private Sub SysMenuCommandBinding_Executed(ByVal s As Object, ByVal e As ExecutedRoutedEventArgs)
        Microsoft.Windows.Shell.SystemCommands.ShowSystemMenu(Me, PointToScreen(New Point(0, 0)))
    End Sub

#End Region

End Class
