' Concrete alerts built on AlertMessageBase. Each constructor passes fixed or localized text, an
' empty help link, whether the user may dismiss it, and a numeric ID to the base constructor. The
' update and not-registered alerts also change the action button's text and override AlertAction,
' so the button restarts the app, runs an installer or starts registration instead of dismissing.
' All other alerts keep the base dismiss behaviour.
Imports System.Windows.Input
Imports MicroMvvm
Imports LocalizedResources

''' <summary>
''' The user cannot dismiss this alert (False), and its ID is 1006. _ClickOnce decides both the
''' wording and what the action button does.
''' </summary>
Public Class LyncUpdateInstalledAlertMessage
    Inherits AlertMessageBase

    Private _ClickOnce As Boolean

    Private _InstallerPath As String
    Public Property InstallerPath As String
        Get
            Return _InstallerPath
        End Get
        Set(value As String)
            _InstallerPath = value
        End Set
    End Property

    Sub New(isClickOnce As Boolean, Optional msiPath As String = "")
        MyBase.New(String.Empty, String.Empty, False, 1006)
        _ClickOnce = isClickOnce
        InstallerPath = msiPath
        Me.Message = If(_ClickOnce, "Update has been installed.", String.Format("Update has been downloaded to {0}.", Me.InstallerPath))

        Me.AlertActionButtonText = If(_ClickOnce, "Restart", "Install")

    End Sub

    ''' <summary>
    ''' Both branches end by shutting this instance down. The ClickOnce branch first starts a new
    ''' copy through Application.Restart, and the other branch first launches the downloaded
    ''' installer through the shell.
    ''' </summary>
    Private Sub RestartInstallExecute()

        If _ClickOnce Then
            logger.Debug("Restarting application to install update.")
            ' The flag is saved before Restart so it is already on disk when the next instance
            ' starts; saving it after the restart call could be lost when this process shuts down.
            My.Settings.IsRestarting = True
            My.Settings.Save()
            System.Windows.Forms.Application.Restart()
            Application.ShutdownApp()
        Else
            logger.Debug("Running the latest installer.")
            System.Diagnostics.Process.Start(Me.InstallerPath)
            Application.ShutdownApp()
        End If

    End Sub

    Private Function CanRestartInstallExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A fresh RelayCommand is built on every read. It can always execute, even though CanDismiss
    ''' is False for this alert.
    ''' </summary>
    Public Overrides ReadOnly Property AlertAction As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RestartInstallExecute, AddressOf CanRestartInstallExecute)
        End Get
    End Property


End Class

''' <summary>
''' IDs 1000 to 1006 are each used by one class here. GenericAlertMessage and
''' SearchResultsIncompleteMessage pass 0.
''' </summary>
Public Class InvalidRegistrationKeyMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New("Invalid Registration Key.", String.Empty, True, 1005)
    End Sub


End Class

Public Class HotKeyRegistrationUnregistrationFailureMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New("Hotkey registration/unregistration failed.", String.Empty, True, 1004)
    End Sub
End Class

Public Class HotKeyAlreadyRegisteredMessage
    Inherits AlertMessageBase

    Sub New(hotkey As String)
        MyBase.New(String.Format("The hotkey ({0}) is already in use. Please select another hotkey.", hotkey),
                   String.Empty, True, 1003)
    End Sub
End Class

Public Class UseLyncClientAlertMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New("Please use Skype for Business (Lync) client for this function.", String.Empty, True, 1002)
    End Sub
End Class

''' <summary>
''' The action button reads the localized "get key" text and starts application registration. It is
''' enabled only while MainViewModel.Current.CanRegisterExecute returns True.
''' </summary>
Public Class LyncNotRegisteredAlertMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New(LocalizedStrings._Message_LyncNotRegisteredAlertMessage, String.Empty, True, 1001)
        Me.AlertActionButtonText = LocalizedStrings._GetKey
    End Sub

    Private Sub GetKeyExecute()
        MainViewModel.Current.RegisterApplication()
    End Sub

    Private Function CanGetKeyExecute() As Boolean
        Return MainViewModel.Current.CanRegisterExecute()
    End Function

    Public Overrides ReadOnly Property AlertAction As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf GetKeyExecute, AddressOf CanGetKeyExecute)
        End Get
    End Property


End Class

Public Class LyncSignedOutAlertMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New("Please sign in to Skype for Business (Lync).", String.Empty, False, 1000)
    End Sub
End Class

''' <summary>
''' No ID is passed, so the base constructor's optional default of Nothing gives an ID of 0.
''' </summary>
Public Class AlertMessageTest
    Inherits AlertMessageBase

    Sub New()
        MyBase.New("This is a test alert message.", String.Empty, False)
    End Sub

End Class

''' <summary>
''' The caller chooses the text, help link and dismissability; the ID is always 0.
''' </summary>
Public Class GenericAlertMessage
    Inherits AlertMessageBase

    Sub New(message As String, helplink As String, usercandismiss As Boolean)
        MyBase.New(message, helplink, usercandismiss, 0)
    End Sub
End Class

Public Class SearchResultsIncompleteMessage
    Inherits AlertMessageBase

    Sub New()
        MyBase.New(LocalizedStrings._SearchResultIncomplete, "", True, 0)
    End Sub
End Class
