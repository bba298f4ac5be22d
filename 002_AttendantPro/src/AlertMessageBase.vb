' Base class for alert messages shown in the UI. Message, HelpLink, CanDismiss and
' AlertActionButtonText raise PropertyChanged when set, so bound views update. The read-only ID is
' fixed at construction. DismissAlert and the overridable AlertAction both remove this instance
' from AlertMessageManager.Current, and they can run only while CanDismiss is True.
Imports MicroMvvm
Imports System.Windows.Input
Imports NLog
Imports LocalizedResources

Public MustInherit Class AlertMessageBase
    Inherits ObservableObject
    Friend logger As Logger = LogManager.GetCurrentClassLogger
    Private _message As String

    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
            Me.RaisePropertyChanged("Message")
        End Set
    End Property

    Private _helplink As String

    Public Property HelpLink As String
        Get
            Return _helplink
        End Get
        Set(value As String)
            _helplink = value
            Me.RaisePropertyChanged("HelpLink")
        End Set
    End Property

    Private _candismiss As Boolean

    Public Property CanDismiss As Boolean
        Get
            Return _candismiss
        End Get
        Set(value As Boolean)
            _candismiss = value
            Me.RaisePropertyChanged("CanDismiss")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the localized "Dismiss" text; subclasses with their own action replace it in
    ''' their constructors.
    ''' </summary>
    Private _alertActionButtonText As String = LocalizedStrings._Dismiss

    Public Property AlertActionButtonText As String
        Get
            Return _alertActionButtonText
        End Get
        Set(value As String)
            _alertActionButtonText = value
            Me.RaisePropertyChanged("AlertActionButtonText")
        End Set
    End Property

    Protected _id As Integer
    Public ReadOnly Property ID As Integer
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' An Integer parameter defaulting to Nothing is 0, so alerts built without an ID share ID 0.
    ''' </summary>
    Friend Sub New(message As String, helplink As String, usercandismiss As Boolean, Optional id As Integer = Nothing)
        Me.Message = message
        Me.HelpLink = helplink
        Me.CanDismiss = usercandismiss
        _id = id
    End Sub

    Private Sub DismissAlertExecute()

        AlertMessageManager.Current.RemoveAlertMessage(Me)

    End Sub

    Private Function CanDismissAlertExecute() As Boolean
        Return Me.CanDismiss
    End Function

    ''' <summary>
    ''' A new command is created on each read; its can-execute result follows the current CanDismiss
    ''' value.
    ''' </summary>
    Public ReadOnly Property DismissAlert As ICommand
        Get
            Return New RelayCommand(AddressOf DismissAlertExecute, AddressOf CanDismissAlertExecute)
        End Get
    End Property


    ''' <summary>
    ''' By default the action button does exactly what DismissAlert does; subclasses override this
    ''' to run something else.
    ''' </summary>
    Public Overridable ReadOnly Property AlertAction As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf DismissAlertExecute, AddressOf CanDismissAlertExecute)
        End Get
    End Property
End Class
