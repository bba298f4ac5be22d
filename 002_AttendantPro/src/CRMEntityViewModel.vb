' Holds one CRM record, a contact or an account, as a bindable view model. Plain properties raise
' PropertyChanged on each set, and each command property returns a new RelayCommand whose ability
' to run depends on one text property. A notification chain ties that text property to the
' command's name, so editing the text re-raises the command property and bindings fetch a fresh
' command. Initialization starts as a completed task; InitializeLyncContact swaps in a search
' whose result lands in LyncContact, and Dispose later detaches that contact's handlers. The note
' and phone-call commands forward entries to CRMManager.Current and then reset their inputs.
Imports System.Windows.Input
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports MicroMvvm
Imports Nito.AsyncEx


Public Class CRMEntityViewModel
    Inherits ObservableObject
    Implements IAsyncInitialization

    ''' <summary>
    ''' Observes this object's own PropertyChanged. Every chain registered by the command getters
    ''' reports back through the default call set in the constructor, which raises PropertyChanged
    ''' for the dependent name.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager()
    ''' <summary>
    ''' Starts completed so callers can await it even when no contact search was ever started.
    ''' InitializeLyncContact replaces the backing field with the running search.
    ''' </summary>
    Public ReadOnly Property Initialization As Task = TaskConstants.Completed Implements IAsyncInitialization.Initialization
    Private _EntityType As String

    Public Sub New(entityType As String)
        ' The manager watches this instance's own change events. The default call then turns each
        ' change of a watched property into a PropertyChanged for the property that depends on it:
        ' for example, a new Email raises SendEmail.
        myNotificationChainManager.Observe(Me)
        myNotificationChainManager.AddDefaultCall(
            Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                RaisePropertyChanged(dependentProperty)
            End Sub)
        _EntityType = entityType
    End Sub

    ReadOnly Property EntityType As String
        Get
            Return _EntityType
        End Get
    End Property


    ''' <summary>
    ''' Address searched for by InitializeLyncContactInt; it is set just before the search starts.
    ''' </summary>
    Private SipAddress As String

    ''' <summary>
    ''' Records the address and replaces Initialization with the search task, so awaiting
    ''' Initialization waits until LyncContact is set. Any failure of the search surfaces through
    ''' that task rather than from this call.
    ''' </summary>
    Friend Sub InitializeLyncContact(_sipaddress As String)
        SipAddress = _sipaddress
        _Initialization = InitializeLyncContactInt()
    End Sub

    ''' <summary>
    ''' Uses whatever Email holds at this moment as the address. A later change to Email does not
    ''' start a new search.
    ''' </summary>
    Friend Sub InitializeLyncContact()
        InitializeLyncContact(Email)
    End Sub

    ''' <summary>
    ''' Only detaches handlers from a contact the search has already returned. If the search is
    ''' still running or was never started, nothing is detached.
    ''' </summary>
    Public Sub Dispose()
        'remove the event handler for changes for this contact
        If LyncContact IsNot Nothing Then
            LyncContact.RemoveEventHandlers()
        End If
    End Sub

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaisePropertyChanged("Name")
        End Set
    End Property

    Private _phone1 As String
    Public Property Phone1 As String
        Get
            Return _phone1
        End Get
        Set(value As String)
            _phone1 = value
            RaisePropertyChanged("Phone1")
        End Set
    End Property

    Private _mobilePhone As String
    Public Property MobilePhone As String
        Get
            Return _mobilePhone
        End Get
        Set(value As String)
            _mobilePhone = value
            RaisePropertyChanged("MobilePhone")
        End Set
    End Property

    Private _entityID As String
    Public Property EntityID As String
        Get
            Return _entityID
        End Get
        Set(value As String)
            _entityID = value
            RaisePropertyChanged("EntityID")
        End Set
    End Property

    Private _openContactFormURL As String
    Public Property OpenContactFormURL As String
        Get
            Return _openContactFormURL
        End Get
        Set(value As String)
            _openContactFormURL = value
            RaisePropertyChanged("OpenContactFormURL")
        End Set
    End Property

    Private _openAccountFormURL As String
    Public Property OpenAccountFormURL As String
        Get
            Return _openAccountFormURL
        End Get
        Set(value As String)
            _openAccountFormURL = value
            RaisePropertyChanged("OpenAccountFormURL")
        End Set
    End Property

    Private _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
            RaisePropertyChanged("Description")
        End Set
    End Property

    Private _email As String
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            _email = value
            RaisePropertyChanged("Email")
        End Set
    End Property

    Private _companyName As String
    Public Property CompanyName As String
        Get
            Return _companyName
        End Get
        Set(value As String)
            _companyName = value
            RaisePropertyChanged("CompanyName")
        End Set
    End Property

    Private _companyDescription As String
    Public Property CompanyDescription As String
        Get
            Return _companyDescription
        End Get
        Set(value As String)
            _companyDescription = value
            RaisePropertyChanged("CompanyDescription")
        End Set
    End Property

    Private _ownerEmailAddress As String
    'primary email address of the owner email address
    Public Property OwnerEmailAddress As String
        Get
            Return _ownerEmailAddress
        End Get
        Set(value As String)
            _ownerEmailAddress = value
            RaisePropertyChanged("OwnerEmailAddress")
        End Set
    End Property

    Private _ownerName As String
    Public Property OwnerName As String
        Get
            Return _ownerName
        End Get
        Set(value As String)
            _ownerName = value
            RaisePropertyChanged("OwnerName")
        End Set
    End Property

    Private _callToastInfo1 As String
    Public Property CallToastInfo1 As String
        Get
            Return _callToastInfo1
        End Get
        Set(value As String)
            _callToastInfo1 = value
            RaisePropertyChanged("CallToastInfo1")
        End Set
    End Property

    ''' <summary>
    ''' Set only by InitializeLyncContactInt, and Dispose reads it to find the handlers to remove.
    ''' </summary>
    Private _lyncContact As ContactViewModel
    Public Property LyncContact As ContactViewModel
        Get
            Return _lyncContact
        End Get
        Private Set(ByVal value As ContactViewModel)
            _lyncContact = value
            RaisePropertyChanged("LyncContact")
        End Set
    End Property

    ''' <summary>
    ''' Picks the display name by the exact entity type passed to the constructor: "contact" gives
    ''' Name, "account" gives CompanyName, and any other value, such as "lead", gives an empty
    ''' string. No PropertyChanged is raised for this property when Name or CompanyName change.
    ''' </summary>
    ReadOnly Property EntityName As String
        Get
            Select Case EntityType
                Case "contact"
                    Return Name
                Case "account"
                    Return CompanyName
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property


    ReadOnly Property OpenContactCRMRecord As ICommand
        Get
            ' Registers a chain under the command's name that watches OpenContactFormURL. Setting
            ' the URL then raises PropertyChanged("OpenContactCRMRecord"), and the binding reads a
            ' new command whose CanExecute sees the new value.
            myNotificationChainManager.CreateOrGet("OpenContactCRMRecord").
                Configure(Function(cn) cn.On(Of String)(Function() OpenContactFormURL)).
                Finish(False)
            ' Hands the URL to Process.Start, which opens it with the system's default handler.
            ' The command is disabled while the URL is null or empty.
            Return New RelayCommand(Sub() Process.Start(OpenContactFormURL), Function() Not String.IsNullOrEmpty(OpenContactFormURL))
        End Get
    End Property

    ReadOnly Property OpenAccountCRMRecord As ICommand
        Get
            ' Same pattern as the contact command, watching OpenAccountFormURL instead.
            myNotificationChainManager.CreateOrGet("OpenAccountCRMRecord").
                Configure(Function(cn) cn.On(Of String)(Function() OpenAccountFormURL)).
                Finish(False)
            Return New RelayCommand(Sub() Process.Start(OpenAccountFormURL), Function() Not String.IsNullOrEmpty(OpenAccountFormURL))
        End Get
    End Property

    ReadOnly Property SendEmail As ICommand
        Get
            myNotificationChainManager.CreateOrGet("SendEmail").
                Configure(Function(cn) cn.On(Of String)(Function() Email)).
                Finish(False)
            ' Disabled until Email holds text. HelperFunctions.GenerateEmail receives the address
            ' as it stands at the moment of the click.
            Return New RelayCommand(Sub() HelperFunctions.GenerateEmail(Email), Function() Not String.IsNullOrEmpty(Email))
        End Get
    End Property


    'properties for the CRM Note being added for the Contact
    Private _NoteToAdd As String
    Public Property NoteToAdd As String
        Get
            Return _NoteToAdd
        End Get
        Set(value As String)
            _NoteToAdd = value
            RaisePropertyChanged("NoteToAdd")
        End Set
    End Property

    'properties for the CRM Phone Record being added for the Contact
    Private _PhoneCallToAdd As String
    Public Property PhoneCallDescriptionToAdd As String
        Get
            Return _PhoneCallToAdd
        End Get
        Set(value As String)
            _PhoneCallToAdd = value
            RaisePropertyChanged("PhoneCallDescriptionToAdd")
        End Set
    End Property

    Private _leftVoicemail As Boolean
    Public Property LeftVoicemail As Boolean
        Get
            Return _leftVoicemail
        End Get
        Set(value As Boolean)
            _leftVoicemail = value
            RaisePropertyChanged("LeftVoicemail")
        End Set
    End Property

    ReadOnly Property AddNote As ICommand
        Get
            ' Watching NoteToAdd means typing a note enables the command, and clearing it after
            ' saving disables it again.
            myNotificationChainManager.CreateOrGet("AddNote").
                Configure(Function(cn) cn.On(Of String)(Function() NoteToAdd)).
                Finish(False)
            Return New RelayCommand(
                Sub()
                    ' EntityType and EntityID identify the record the note is attached to; the
                    ' last argument is always an empty string here.
                    CRMManager.Current.AddNoteToEntity(EntityType, EntityID, NoteToAdd, String.Empty)
                    ' Clearing the text empties the input and, through the chain, raises AddNote,
                    ' so the command stays off until a new note is typed.
                    NoteToAdd = String.Empty
                End Sub,
                Function()
                    Return Not String.IsNullOrEmpty(NoteToAdd)
                End Function)
        End Get
    End Property

    ReadOnly Property AddPhoneCall As ICommand
        Get
            myNotificationChainManager.CreateOrGet("AddPhoneCall").
                Configure(Function(cn) cn.On(Of String)(Function() PhoneCallDescriptionToAdd)).
                Finish(False)
            Return New RelayCommand(
                Sub()
                    ' CallDirection and OtherPartyNumber are read as they stand at click time.
                    ' Their setters raise no notification, so they are taken from whatever code
                    ' last assigned them.
                    CRMManager.Current.AddPhoneCallToEntity(EntityType,
                                                            EntityID,
                                                            PhoneCallDescriptionToAdd,
                                                            LeftVoicemail,
                                                            OtherPartyNumber,
                                                            CallDirection,
                                                            String.Empty)
                    ' Both inputs are reset after the call is saved. Clearing the description
                    ' disables the command again through its chain, and LeftVoicemail returns to
                    ' False for the next entry.
                    PhoneCallDescriptionToAdd = String.Empty
                    LeftVoicemail = False
                End Sub,
                Function()
                    Return Not String.IsNullOrEmpty(PhoneCallDescriptionToAdd)
                End Function)
        End Get
    End Property

    ''' <summary>
    ''' Call data for the phone-call record. Unlike the other properties, these setters raise no
    ''' PropertyChanged, so a binding to them will not refresh when code changes them.
    ''' </summary>
    Private _CallDirection As CallDirection
    Public Property CallDirection As CallDirection
        Get
            Return _CallDirection
        End Get
        Set(ByVal value As CallDirection)
            _CallDirection = value
        End Set
    End Property
    Private _OtherPartyNumber As String
    Public Property OtherPartyNumber As String
        Get
            Return _OtherPartyNumber
        End Get
        Set(ByVal value As String)
            _OtherPartyNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Awaits the search for SipAddress through MainViewModel.Current and stores the result.
    ''' Storing it raises PropertyChanged("LyncContact") for bindings.
    ''' </summary>
    Private Async Function InitializeLyncContactInt() As Task

        LyncContact = Await MainViewModel.Current.SearchForSingleContactBasic(SipAddress)
    End Function

End Class
