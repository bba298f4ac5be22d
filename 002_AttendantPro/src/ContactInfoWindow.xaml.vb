' Holds a contact's name, email, phone and type for a dialog, raising change notifications so
' bindings refresh; OK copies all four values into AuthKeyViewModel's purchaser fields and closes
' the dialog.
Imports System.Windows

Friend Class ContactInfoViewModel
    Inherits MicroMvvm.ObservableObject

    Private _ContactName As String
    Private _ContactEmail As String
    Private _ContactPhone As String
    Private _ContactType As String

    Public Property ContactName As String

        Set(value As String)
            _ContactName = value
            ' The string passed must match the property name exactly, or bound controls will not
            ' update.
            RaisePropertyChanged("ContactName")
        End Set

        Get
            Return _ContactName
        End Get
    End Property

    Public Property ContactEmail As String

        Set(value As String)
            _ContactEmail = value
            RaisePropertyChanged("ContactEmail")
        End Set

        Get
            Return _ContactEmail
        End Get
    End Property

    Public Property ContactPhone As String

        Set(value As String)
            _ContactPhone = value
            RaisePropertyChanged("ContactPhone")
        End Set

        Get
            Return _ContactPhone
        End Get
    End Property

    Public Property ContactType As String

        Set(value As String)
            _ContactType = value
            RaisePropertyChanged("ContactType")
        End Set

        Get
            Return _ContactType
        End Get
    End Property

End Class
Partial Public Class ContactInfoDialog


    Private Sub OKClick(sender As Object, e As RoutedEventArgs)
        ' The DataContext must be a ContactInfoViewModel; the implicit conversion from Object
        ' fails for any other type.
        Dim cvm As ContactInfoViewModel = Me.DataContext

        AuthKeyViewModel.Purchaser_ContactName = cvm.ContactName
        AuthKeyViewModel.Purchaser_ContactEmail = cvm.ContactEmail
        AuthKeyViewModel.Purchaser_ContactPhone = cvm.ContactPhone
        AuthKeyViewModel.Purchaser_ContactType = cvm.ContactType
        ' Setting DialogResult to True closes the dialog and makes ShowDialog return True to the
        ' caller.
        Me.DialogResult = True
    End Sub
End Class
