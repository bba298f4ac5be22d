' Five button view models for a contact layout, one per call target (smart, voicemail, mobile,
' work, other), each passing through a tooltip string and an ICommand from the shared
' ContactViewModel. Each getter first tells the base class's notification chain manager that its
' own property depends on a named view-model property, then returns that view-model value. A
' change reported under that name can then be forwarded as a change to Tooltip or Command. All
' five classes repeat the same shape and differ only in the view-model members they read.
Imports Com.PhilChuang.Utils.MvvmNotificationChainer

Public Class ContactLayoutButtonStartCallSmart
    Inherits ContactLayoutButtonBase

    ''' <summary>
    ''' Hands the view model to the base constructor and also stores it in _cvm, which every getter
    ''' below reads; the ByRef parameter is never reassigned here, so the caller's variable is left
    ''' as it was.
    ''' </summary>
    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    ''' <summary>
    ''' Private parameterless constructor, so code outside the class cannot create a button without
    ''' a view model.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            ' NameOf yields only the member name, the string "SmartCallTooltip", so the chain
            ' keyed "Tooltip" is tied to that bare name rather than to a property path;
            ' CreateOrGet keys the chain by name, so repeated reads look up the same entry.
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)).Configure(Sub(cn) cn.On(NameOf(_cvm.SmartCallTooltip))).Finish()
            Return _cvm.SmartCallTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As Windows.Input.ICommand
        Get
            ' Same dependency pattern for Command: the chain keyed "Command" is tied to the name
            ' "StartSmartCall", so replacing the command on the view model can surface as a
            ' Command change.
            myNotificationChainManager.CreateOrGet(NameOf(Command)).Configure(Sub(cn) cn.On(NameOf(_cvm.StartSmartCall))).Finish()
            Return _cvm.StartSmartCall
        End Get
    End Property
End Class

Public Class ContactLayoutButtonStartCallVoicemail
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)).Configure(Sub(cn) cn.On(NameOf(_cvm.CallVoicemailTooltip))).Finish()
            Return _cvm.CallVoicemailTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As Windows.Input.ICommand
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Command)).Configure(Sub(cn) cn.On(NameOf(_cvm.StartCallVoicemail))).Finish()
            Return _cvm.StartCallVoicemail
        End Get
    End Property
End Class

Public Class ContactLayoutButtonStartCallMobile
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)).Configure(Sub(cn) cn.On(NameOf(_cvm.CallMobileTooltip))).Finish()
            Return _cvm.CallMobileTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As Windows.Input.ICommand
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Command)).Configure(Sub(cn) cn.On(NameOf(_cvm.StartCallMobile))).Finish()
            Return _cvm.StartCallMobile
        End Get
    End Property
End Class

Public Class ContactLayoutButtonStartCallWork
    Inherits ContactLayoutButtonBase

    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)).Configure(Sub(cn) cn.On(NameOf(_cvm.CallWorkTooltip))).Finish()
            Return _cvm.CallWorkTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As Windows.Input.ICommand
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Command)).Configure(Sub(cn) cn.On(NameOf(_cvm.StartCallWork))).Finish()
            Return _cvm.StartCallWork
        End Get
    End Property
End Class

Public Class ContactLayoutButtonStartCallOther
    Inherits ContactLayoutButtonBase


    Public Sub New(ByRef cvm As ContactViewModel)
        MyBase.New(cvm)
        _cvm = cvm
    End Sub

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property Tooltip As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Tooltip)).Configure(Sub(cn) cn.On(NameOf(_cvm.CallOtherTooltip))).Finish()
            Return _cvm.CallOtherTooltip
        End Get
    End Property

    Public Overrides ReadOnly Property Command As Windows.Input.ICommand
        Get
            ' As in the other four buttons, the Command getter registers the chain before
            ' returning, so the dependency is in place once a binding has read the property.
            myNotificationChainManager.CreateOrGet(NameOf(Command)).Configure(Sub(cn) cn.On(NameOf(_cvm.StartCallOther))).Finish()
            Return _cvm.StartCallOther
        End Get
    End Property
End Class
