' Code-behind class for the TitlebarButtons markup, adding no members of its own.
Imports System.Windows.Controls

Public Class TitlebarButtons

End Class
