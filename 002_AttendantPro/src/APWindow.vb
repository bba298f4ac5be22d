''' <summary>
''' The pop-out window for a contact's details (ContactViewModel.PopoutContactDetails): the
''' ContactDetailsWindow, whose DataContext is the pop-out's ContactDetailsViewModel.
''' </summary>
Public Class APWindow
    Inherits ContactDetailsWindow
End Class
