Imports System.Windows.Controls
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports System.Windows
Imports Microsoft.Lync.Model.Device
Imports AttendantPro.BackgroundDataBoundUserControl
Imports System.Runtime.CompilerServices
Imports InplaceEditBoxLib

Partial Public Class LyncContactGroup
    Inherits ContactGroupBase
    Implements IComparable

End Class
