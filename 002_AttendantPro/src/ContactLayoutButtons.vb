' Exposes each contact action as a button object with a tooltip and an ICommand, each backed by a
' shared ContactViewModel. The base constructor makes a NotificationChainManager observe that view
' model and sends every dependent-property notification to RaisePropertyChanged on the button. A
' Tooltip or Command getter registers a chain the first time it is read. The chain links the
' button property to the view model property it forwards, so a change there re-raises the button's
' own property for bindings. Tooltips read from localized resources register no chain and never
' raise changes.
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports System.ComponentModel
Imports System.Windows.Input
Imports MicroMvvm
Public Class ContactLayoutButtonStartCallHome
    Inherits ContactLayoutButtonBase

    ''' <summary>
    ''' The base constructor starts observing cvm but does not store it, so each derived constructor
    ''' must assign _cvm or every getter would read from Nothing.
    ''' </summary>
    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub
    ''' <summary>
    ''' Hidden so outside code cannot build a button without a view model; it reaches the base
    ''' parameterless constructor, which observes nothing.
    ''' </summary>
    Private Sub New
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            ' The chain is keyed by the property name, so it is configured on first read rather
            ' than in the constructor; until Tooltip is read once, changes to CallHomeTooltip are
            ' not forwarded.
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)) _
                .Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.CallHomeTooltip))) _
                .Finish()

            ' Read live from the view model, so after CallHomeTooltip changes the raised Tooltip
            ' notification makes bindings fetch the new text here.
            Return _cvm.CallHomeTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As ICommand
        Get
            ' Links this Command to StartCallHome, so replacing that command on the view model
            ' raises Command on this button.
            Dim chain As NotificationChain = myNotificationChainManager.CreateOrGet(NameOf(Command))
            chain.Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.StartCallHome))) _
                .Finish()
            Return _cvm.StartCallHome
        End Get
    End Property

End Class

Public Class ContactLayoutButtonStartIM
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub
    Private Sub New
    End Sub

    ''' <summary>
    ''' Fixed localized text with no chain, unlike the call-home button's tooltip.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip As String
        Get
            'no notification needed
            Return LocalizedResources.LocalizedStrings._IM

        End Get
    End Property

    Public Overrides ReadOnly Property Command As ICommand
        Get
            Dim chain As NotificationChain = myNotificationChainManager.CreateOrGet(NameOf(Command))
            chain.Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.StartIM))) _
                .Finish()
            Return _cvm.StartIM
        End Get
    End Property

End Class

Public Class ContactLayoutButtonSendEmail
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            'no notifications needed
            Return LocalizedResources.LocalizedStrings._SendEmail
        End Get
    End Property

    Public Overrides ReadOnly Property Command As ICommand
        Get
            Dim chain As NotificationChain = myNotificationChainManager.CreateOrGet(NameOf(Command))
            chain.Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.SendEmail))) _
                .Finish()
            Return _cvm.SendEmail
        End Get
    End Property
End Class

Public Class ContactLayoutButtonStartEmailCallBackReminder
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            'no notifications needed
            Return LocalizedResources.LocalizedStrings._SendEmaillCallBackReminder
        End Get
    End Property

    Public Overrides ReadOnly Property Command As ICommand
        Get
            Dim chain As NotificationChain = myNotificationChainManager.CreateOrGet(NameOf(Command))
            chain.Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.StartEmailCallBackReminder))) _
                .Finish()
            Return _cvm.StartEmailCallBackReminder
        End Get
    End Property
End Class

Public Class ContactLayoutButtonOpenOutlookCalendar
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            'no notifications needed
            Return LocalizedResources.LocalizedStrings._OpenCalendar
        End Get
    End Property

    Public Overrides ReadOnly Property Command As ICommand
        Get
            Dim chain As NotificationChain = myNotificationChainManager.CreateOrGet(NameOf(Command))
            chain.Configure(Sub(c As NotificationChain) c.On(NameOf(ContactViewModel.OpenOutlookCalendar))) _
                .Finish()
            Return _cvm.OpenOutlookCalendar
        End Get
    End Property

End Class

Public MustInherit Class ContactLayoutButtonBase
    Inherits ObservableObject


    ''' <summary>
    ''' One manager per button instance; it holds both the observation of the view model and the
    ''' chains registered by the getters.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager
    Public MustOverride ReadOnly Property Tooltip As String
    Public MustOverride ReadOnly Property Command As ICommand
    ''' <summary>
    ''' Assigned by each derived constructor, not by this base class.
    ''' </summary>
    Protected _cvm As ContactViewModel

    Protected Sub New(ByRef cvm As ContactViewModel)
        ' Subscribes to the view model's change notifications so that registered chains can fire.
        myNotificationChainManager.Observe(cvm)
        ' Applies to every chain: a StartIM change on the view model raises "Command" on the IM
        ' button.
        myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                          RaisePropertyChanged(dependentProperty)
                      End Sub)
    End Sub

    ''' <summary>
    ''' A button built through this constructor observes nothing, so its chains never fire.
    ''' </summary>
    Protected Sub New()

    End Sub
End Class
