Imports System.Windows.Controls
Imports System.Windows

Partial Public Class RegistrationKeySettingsWindow
    Inherits UserControl
End Class
