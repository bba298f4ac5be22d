' Declares an empty UserControl subclass with no logic of its own.
Imports System.Windows.Controls

Public Class UserControl1
    Inherits UserControl
End Class
