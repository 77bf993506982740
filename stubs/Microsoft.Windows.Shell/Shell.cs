// Stand-in for the WPF Shell Integration Library (Microsoft.Windows.Shell), which no package
// registry serves: WindowChrome and SystemCommands hand on to the framework's own
// System.Windows.Shell.WindowChrome and System.Windows.SystemCommands.
using System.Windows;
using System.Windows.Input;

namespace Microsoft.Windows.Shell
{
    /// <summary>
    /// Unlike the library's WindowChrome, which derives from Freezable directly, this class
    /// inherits the framework's System.Windows.Shell.WindowChrome, so it is an instance of that
    /// type.
    /// </summary>
    public class WindowChrome : System.Windows.Shell.WindowChrome
    {
    }

    public static class SystemCommands
    {
        public static RoutedCommand MinimizeWindowCommand { get { return System.Windows.SystemCommands.MinimizeWindowCommand; } }
        public static RoutedCommand MaximizeWindowCommand { get { return System.Windows.SystemCommands.MaximizeWindowCommand; } }
        public static RoutedCommand RestoreWindowCommand { get { return System.Windows.SystemCommands.RestoreWindowCommand; } }
        public static RoutedCommand CloseWindowCommand { get { return System.Windows.SystemCommands.CloseWindowCommand; } }
        public static RoutedCommand ShowSystemMenuCommand { get { return System.Windows.SystemCommands.ShowSystemMenuCommand; } }

        public static void MinimizeWindow(Window window) { System.Windows.SystemCommands.MinimizeWindow(window); }
        public static void MaximizeWindow(Window window) { System.Windows.SystemCommands.MaximizeWindow(window); }
        public static void RestoreWindow(Window window) { System.Windows.SystemCommands.RestoreWindow(window); }
        public static void CloseWindow(Window window) { System.Windows.SystemCommands.CloseWindow(window); }
        public static void ShowSystemMenu(Window window, Point screenLocation) { System.Windows.SystemCommands.ShowSystemMenu(window, screenLocation); }
    }
}
