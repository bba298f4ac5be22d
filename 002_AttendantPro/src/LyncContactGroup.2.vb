Imports System.Windows.Controls
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports System.Windows
Imports Microsoft.Lync.Model.Device
Imports AttendantPro.BackgroundDataBoundUserControl
Imports System.Runtime.CompilerServices
Imports InplaceEditBoxLib

Partial Public Class LyncContactGroup
    Inherits InplaceEditBoxLib.ViewModels.EditInPlaceViewModel
    Implements IComparable

End Class
