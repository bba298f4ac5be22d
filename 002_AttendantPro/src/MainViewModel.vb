' Holds the application's main view-model state as one shared instance, reached through Current,
' which WPF bindings read and which raises change notifications as values are set. Calls are kept
' in the immutable _conversations list, and the incoming, current and holding views are filtered
' out of it by call state on each read. Contact view models are cached in an immutable dictionary
' keyed by URI, so each URI maps to one ContactViewModel instance. Setting a selected contact,
' group or history entry pushes the value into a detail wrapper, a subscription or a view refresh.
Imports TalsaRen.Repo
Imports TalsaRen.Models.AttFirm
Imports System.Collections.Immutable
Imports System.Collections.ObjectModel
Imports System.Runtime.Caching
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Controls
Imports Microsoft.Lync.Model.Extensibility
Imports Nito.AsyncEx
Imports System.Threading
Imports System.Windows.Controls.Primitives
Imports System.Linq
Imports System.Security
Imports MicroMvvm
Imports Com.PhilChuang.Utils.MvvmNotificationChainer

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject
#Region "Variables"
    Private context As SynchronizationContext
    ''' <summary>
    ''' Property names kept as constants; STR_LastDialedNumber is also the registry value name read
    ''' by LastDialedNumber.
    ''' </summary>
    Private Const STR_IncomingCalls As String = "IncomingCalls"
    Private Const STR_HoldingCalls As String = "HoldingCalls"
    Private Const STR_CurrentCall As String = "CurrentCall"
    Private Const STR_LastDialedNumber As String = "LastDialedNumber"

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses can bind to their Tick events.
    ''' </summary>
    Private WithEvents _timerSearch As DispatcherTimer
    Private WithEvents _timerAwayTimeUpdate As DispatcherTimer
    Private _checkForUpdateTimer As Timer
    Private _galDownloadTimer As Timer

#End Region

    ''' <summary>
    ''' Replaced as a whole rather than changed in place, so each reader that captures it works on a
    ''' fixed snapshot.
    ''' </summary>
    Friend _conversations As ImmutableList(Of ConversationViewModel)
    ''' <summary>
    ''' These lock objects are Shared, so they serialize access across the type; with the single
    ''' instance from Current that has the same effect as per-instance locks.
    ''' </summary>
    Private Shared _conversationslock As New Object

    Private Shared _contactgroupslock As New Object

    Private Shared _delegatorclientlistlock As New Object
    Private Shared _incomingCallsLock As New Object
    Private Shared _currentCallsLock As New Object
    Private Shared _holdingCallsLock As New Object
    Private Shared _conversationHistoryLock As New Object

    Private Shared _contactDetailsLock As New Object


#Region "Lynchelper events"

    Friend Event ConversationViewRefresh As ConversationViewRefreshEventHandler
    Friend Event CustomContactTextChanged As CustomContactTextChangedEventHandler


#End Region


    Friend client As LyncClient
    Private _self As Contact
    Private _appPath As String
    Private _automation As Automation
    Private _LastOutboundCallTime As Long
    Friend _repo As IRepository
    Friend AddingNewGroup As Boolean

    Private _contactsubscription As ContactSubscription

    Private logger As NLog.Logger

    ''' <summary>
    ''' One registration client exists for the whole type, built from the endpoint configuration
    ''' named in the constructor argument.
    ''' </summary>
    Friend Shared reg As New LCRegistration.LCRegistrationClient("https_secure")

    Protected ReadOnly myNotificationChainManager As NotificationChainManager
    Private Shared manager As MainViewModel
    Private Shared ReadOnly _syncLock As New Object
    Private _listexternalcontactsV2 As ImmutableList(Of ContactViewModel)
    Private _departmentList As SearchDropdownViewModel
    Private _officeList As SearchDropdownViewModel
    Private _locationList As SearchDropdownViewModel
    Private _titleList As SearchDropdownViewModel
    Private _groupsContacts1 As GroupsContactsViewModel
    Private _groupsContacts2 As GroupsContactsViewModel
    Private _IncomingCalls As ObservableCollection(Of ConversationViewModel)
    Private _CurrentCalls As ObservableCollection(Of ConversationViewModel)
    Private _HoldingCalls As ObservableCollection(Of ConversationViewModel)
    Private _ManagedContactList As ImmutableDictionary(Of String, ContactViewModel)
    Friend _contactgroups As ObservableCollection(Of ContactGroupBase)
    Private _cvsContactGroup As CollectionViewSource
    Private _delegatorclientlist As ObservableCollection(Of DelegatorClientViewModel)
    Private _cvsDelegatorClientList As CollectionViewSource
    Private _conversationHistoryList As ObservableCollection(Of ConversationHistoryViewModel)
    Private _selectedContactHistory As ConversationHistoryViewModel
    Private _selecteddg As ConversationManager
    Private cvmproplist As String
    Private _statusString As String
    Private _authKey_AttendantPro As AuthKeyViewModel
    Private _authKey_CallControlsPro As AuthKeyViewModel
    Private _authKey_CallRecordingPro As AuthKeyViewModel
    Private _focusSearchTextBox As Boolean
    Private _isSearchTextBoxFocusedAtEnd As Boolean
    Private _selectedContact As SearchResult
    Private _selectedGroup As ContactGroupBase
    Private _selectedContact_Global As ContactViewModel
    Private _lastContactUri As String
    Private _lastContact As Contact
    Private _SelfContactVM As ContactViewModel
    Private _currentUserDisplayName As String
    Private _currentUserPhoto As System.IO.Stream
    Private _currentCallTimeCaption As String
    Private _currentUserAvailabilityImageURI As Uri
    Private _currentUserAvailabilityImageURI_Photo As Uri
    Private _LookupURL As String
    Private _KeypadMode As KeypadModeEnum
    Private _GettingKey As Boolean
    Private _ContactSearch As String
    Private _contactSearchListV2 As ContactSearchListViewModelV2
    Private _consultTransferToConversation As ConversationViewModel
    Private _unreadVoicemailCount As Integer
    Private _missedCallCount As Integer
    Private _RepresentedByColors As IDictionary(Of String, String)
    Private _CallerColors As IDictionary(Of String, String)
    Private _SfBWebServicesHostName As String
    Private _ConfigurableContactLayoutTextLineTemplate1 As ConfigurableContactLayoutTextLineTemplate
    Private _ConfigurableContactLayoutTextLineTemplate2 As ConfigurableContactLayoutTextLineTemplate
    Private _ConfigurableContactLayoutTextLineTemplate3 As ConfigurableContactLayoutTextLineTemplate
    Private _ConfigurableContactLayoutButtonListTemplate As List(Of ConfigurableContactLayoutButtonTypes)
    Private semaphore As SemaphoreSlim
    Private _isLoadingDbContacts As Boolean
    Private _selectedContactWrapper As ContactDetailsViewModel
    Private _selectedConversationWrapper As ConversationDetailsViewModel
    Private PreventPanelSaving As Boolean
    Private convHistoryLock As SemaphoreSlim
    Private searchCts As CancellationTokenSource
    Private ct As CancellationTokenSource
    Private _recordingDuration As System.Windows.Duration
    Private _updateAvailable As Boolean
    Private _updatingApp As Boolean
    Private panel As APPanel

    ''' <summary>
    ''' Gives the one instance, created lazily on first read with double-checked locking.
    ''' </summary>
    Public Shared ReadOnly Property Current As MainViewModel
        Get
            ' Fast path: once the instance exists it is returned without taking the lock.
            If manager IsNot Nothing Then
                Return manager
            End If
            SyncLock _syncLock
                ' Checked again inside the lock because two threads can both pass the first check;
                ' only the first to enter creates the instance.
                If manager Is Nothing Then
                    manager = New MainViewModel()
                End If
            End SyncLock
            Return manager
        End Get
    End Property

    Public Property List_OfExternalContactsV2 As ImmutableList(Of ContactViewModel)
        Get
            Return _listexternalcontactsV2
        End Get
        Private Set(value As ImmutableList(Of ContactViewModel))
            _listexternalcontactsV2 = value
            RaisePropertyChanged("List_OfExternalContactsV2")
        End Set
    End Property

    Public Property DepartmentList As SearchDropdownViewModel
        Get
            Return _departmentList
        End Get
        Set(value As SearchDropdownViewModel)
            _departmentList = value
            RaisePropertyChanged("DepartmentList")
        End Set
    End Property

    Public Property OfficeList As SearchDropdownViewModel
        Get
            Return _officeList
        End Get
        Set(value As SearchDropdownViewModel)
            _officeList = value
            RaisePropertyChanged("OfficeList")
        End Set
    End Property

    Public Property LocationList As SearchDropdownViewModel
        Get
            Return _locationList
        End Get
        Set(value As SearchDropdownViewModel)
            _locationList = value
            RaisePropertyChanged("LocationList")
        End Set
    End Property

    Public Property TitleList As SearchDropdownViewModel
        Get
            Return _titleList
        End Get
        Set(value As SearchDropdownViewModel)
            _titleList = value
            RaisePropertyChanged("TitleList")
        End Set
    End Property

    ''' <summary>
    ''' Created on first read and then reused; GroupsContacts2 below works the same way.
    ''' </summary>
    Public ReadOnly Property GroupsContacts1 As GroupsContactsViewModel
        Get
            If _groupsContacts1 Is Nothing Then
                _groupsContacts1 = New GroupsContactsViewModel()
            End If
            Return _groupsContacts1
        End Get
    End Property

    Public ReadOnly Property GroupsContacts2 As GroupsContactsViewModel
        Get
            If _groupsContacts2 Is Nothing Then
                _groupsContacts2 = New GroupsContactsViewModel()
            End If
            Return _groupsContacts2
        End Get
    End Property

    ''' <summary>
    ''' The setter raises no change notification, so bindings follow edits inside the collection but
    ''' not a swap to a new collection; CurrentCalls and HoldingCalls work the same way.
    ''' </summary>
    Public Property IncomingCalls As ObservableCollection(Of ConversationViewModel)
        Get
            Return _IncomingCalls
        End Get
        Set(value As ObservableCollection(Of ConversationViewModel))
            _IncomingCalls = value
        End Set
    End Property

    ''' <summary>
    ''' Filters the current _conversations snapshot by CallState into a new List, so callers can
    ''' enumerate or change the result without affecting the shared list; the two SafeList
    ''' properties below do the same for Current and Holding.
    ''' </summary>
    Public ReadOnly Property IncomingCallsSafeList As List(Of ConversationViewModel)
        Get
            Return _conversations.Where(Function(c) c.CurrentCallState = CallState.Incoming).ToList()
        End Get
    End Property

    Public Property CurrentCalls As ObservableCollection(Of ConversationViewModel)
        Get
            Return _CurrentCalls
        End Get
        Set(value As ObservableCollection(Of ConversationViewModel))
            _CurrentCalls = value
        End Set
    End Property

    Public ReadOnly Property CurrentCallsSafeList As List(Of ConversationViewModel)
        Get
            Return _conversations.Where(Function(c) c.CurrentCallState = CallState.Current).ToList()
        End Get
    End Property

    Public Property HoldingCalls As ObservableCollection(Of ConversationViewModel)
        Get
            Return _HoldingCalls
        End Get
        Set(value As ObservableCollection(Of ConversationViewModel))
            _HoldingCalls = value
        End Set
    End Property

    Public ReadOnly Property HoldingCallsSafeList As List(Of ConversationViewModel)
        Get
            Return _conversations.Where(Function(c) c.CurrentCallState = CallState.Holding).ToList()
        End Get
    End Property

    ''' <summary>
    ''' The first conversation whose state is Current, or Nothing when no call is current.
    ''' </summary>
    Public ReadOnly Property CurrentConversation As ConversationViewModel
        Get
            Return CurrentCallsSafeList.FirstOrDefault()
        End Get
    End Property

    Private Property ManagedContactList As ImmutableDictionary(Of String, ContactViewModel)
        Get
            Return _ManagedContactList
        End Get
        Set(value As ImmutableDictionary(Of String, ContactViewModel))
            _ManagedContactList = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached view model for the contact's Uri, or creates, caches and returns a new
    ''' one; a Nothing contact yields Nothing and nothing is cached.
    ''' </summary>
    Public Function GetOrCreateContactViewModel(contact As Contact) As ContactViewModel
        Dim cvm As ContactViewModel = Nothing
        ' TryGetValue fills cvm on a hit, so a cache hit falls straight through to the Return;
        ' ManagedContactList must already hold a dictionary for this call.
        If contact IsNot Nothing AndAlso Not ManagedContactList.TryGetValue(contact.Uri, cvm) Then
            cvm = New ContactViewModel(contact, Me)
            ' Add returns a new immutable dictionary, so the property is reassigned; for example,
            ' the first call for "sip:a" stores a new entry and a second call returns that same
            ' instance.
            ManagedContactList = ManagedContactList.Add(contact.Uri, cvm)
        End If
        Return cvm
    End Function

    ''' <summary>
    ''' Shares the cache with GetOrCreateContactViewModel, so a view model created here from a URI
    ''' string is the one later returned for a Contact whose Uri is that same string.
    ''' </summary>
    Public Function GetOrCreateContactViewModelByUri(uri As String) As ContactViewModel
        Dim cvm As ContactViewModel = Nothing
        ' A Nothing or empty uri returns Nothing without touching the cache.
        If Not String.IsNullOrEmpty(uri) AndAlso Not ManagedContactList.TryGetValue(uri, cvm) Then
            cvm = New ContactViewModel(uri, Me)
            ManagedContactList = ManagedContactList.Add(uri, cvm)
        End If
        Return cvm
    End Function

    Friend Property CvsContactGroups As CollectionViewSource
        Get
            Return _cvsContactGroup
        End Get
        Set(value As CollectionViewSource)
            _cvsContactGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until a CollectionViewSource has been assigned to CvsContactGroups.
    ''' </summary>
    Public ReadOnly Property ContactGroups As ICollectionView
        Get
            Return CvsContactGroups?.View
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than an empty list when there are no groups, so callers must handle
    ''' Nothing; _contactgroups itself must be set before this is read.
    ''' </summary>
    Public ReadOnly Property ListofContactGroupNames As List(Of String)
        Get
            Dim names As List(Of String) = Nothing
            If _contactgroups.Count > 0 Then
                names = _contactgroups.Select(Function(x) x.GroupName).ToList()
            End If
            Return names
        End Get
    End Property

    Friend Property CvsDelegatorClientList As CollectionViewSource
        Get
            Return _cvsDelegatorClientList
        End Get
        Set(value As CollectionViewSource)
            _cvsDelegatorClientList = value
        End Set
    End Property

    Public ReadOnly Property DelegatorClientList As ICollectionView
        Get
            Return CvsDelegatorClientList?.View
        End Get
    End Property

    ''' <summary>
    ''' Builds the list of conversation managers the user can act through: the user's own manager
    ''' first, then one entry per delegator.
    ''' </summary>
    Public ReadOnly Property DelegatorClientList_String As List(Of APConvMgr)
        Get
            Dim convMgrList As New List(Of APConvMgr)
            ' With no delegators the list stays empty, and even the user's own entry is left out.
            If _delegatorclientlist.Count > 0 Then
                ' For a user "Ann" with delegators "Bob" and "Cy" this gives three entries: "Ann",
                ' "Ann as Bob" and "Ann as Cy".
                convMgrList.Add(New APConvMgr With {.Name = SelfContactVM.DisplayName, .ConvMgr = client.ConversationManager})
                For Each delegatorVm As DelegatorClientViewModel In _delegatorclientlist
                    ' A Nothing delegator or delegate contact still adds an entry, named "Ann as "
                    ' with a Nothing ConvMgr, because of the null-conditional accesses.
                    convMgrList.Add(New APConvMgr With {
                        .Name = String.Format("{0}{1}{2}", SelfContactVM?.DisplayName, " as ", delegatorVm?.DelegateClientContact?.DisplayName),
                        .ConvMgr = If(delegatorVm IsNot Nothing, delegatorVm._delegatorClient?.ConversationManager, Nothing)})
                Next
            End If
            Return convMgrList
        End Get
    End Property

    Public Property ConversationHistoryList As ObservableCollection(Of ConversationHistoryViewModel)
        Get
            Return _conversationHistoryList
        End Get
        Set(value As ObservableCollection(Of ConversationHistoryViewModel))
            _conversationHistoryList = value
            RaisePropertyChanged("ConversationHistoryList")
        End Set
    End Property

    ''' <summary>
    ''' Both branches hand the value to the conversation detail wrapper, including Nothing; only a
    ''' non-Nothing selection also refreshes the conversation detail views.
    ''' </summary>
    Public Property MySelectedContactHistory As ConversationHistoryViewModel
        Get
            Return _selectedContactHistory
        End Get
        Set(value As ConversationHistoryViewModel)
            _selectedContactHistory = value
            If _selectedContactHistory IsNot Nothing Then
                SelectedConversationWrapper?.SetVm(_selectedContactHistory)
                RefreshConversationDetailViews()
            Else
                SelectedConversationWrapper?.SetVm(_selectedContactHistory)
            End If
            RaisePropertyChanged("MySelectedContactHistory")
        End Set
    End Property

    ''' <summary>
    ''' Nothing is ignored and the previous manager is kept, but PropertyChanged is still raised so
    ''' a bound control re-reads and shows the kept value again.
    ''' </summary>
    Public Property SelectedDG As ConversationManager
        Get
            Return _selecteddg
        End Get
        Set(value As ConversationManager)
            If value IsNot Nothing Then
                _selecteddg = value
            End If
            RaisePropertyChanged("SelectedDG")
        End Set
    End Property

    ''' <summary>
    ''' Resets the selection to the user's own client conversation manager, which the setter accepts
    ''' as long as it is not Nothing.
    ''' </summary>
    Friend Sub SetDefaultDelegateClient()
        SelectedDG = client.ConversationManager
    End Sub

    Public ReadOnly Property AppVersion As String
        Get
            Return LocalizedResources.LocalizedStrings._Version & ":" & Application.GetAppVersion().ToString()
        End Get
    End Property

    ''' <summary>
    ''' Pipe-joined names of the public instance properties of SelfContactVM's runtime type, built
    ''' once and cached in cvmproplist; while SelfContactVM is Nothing it returns Nothing and the
    ''' next read tries again.
    ''' </summary>
    Private ReadOnly Property GetListOfObjectProperties As String
        Get
            If cvmproplist Is Nothing AndAlso SelfContactVM IsNot Nothing Then
                cvmproplist = String.Join("|", SelfContactVM.GetType().GetProperties().Select(Function(p) p.Name))
            End If
            Return cvmproplist
        End Get
    End Property

    Public Property StatusString As String
        Get
            ' Each read sets up the notification chain for StatusString through
            ' ConfigureStatusStringChain before the value is returned.
            myNotificationChainManager.CreateOrGet("StatusString").Configure(AddressOf ConfigureStatusStringChain).Finish(False)
            ' A Nothing or empty status falls back to HotKeyDefinitionString, so setting "" shows
            ' the hotkey definitions.
            If Not String.IsNullOrEmpty(_statusString) Then
                Return _statusString
            End If
            Return HotKeyDefinitionString
        End Get
        Private Set(value As String)
            _statusString = value
            RaisePropertyChanged("StatusString")
        End Set
    End Property

    Public Property AuthKeyVM_AttendantPro As AuthKeyViewModel
        Get
            Return _authKey_AttendantPro
        End Get
        Set(value As AuthKeyViewModel)
            _authKey_AttendantPro = value
            RaisePropertyChanged("AuthKeyVM_AttendantPro")
        End Set
    End Property

    Public Property AuthKeyVM_CallControlsPro As AuthKeyViewModel
        Get
            Return _authKey_CallControlsPro
        End Get
        Set(value As AuthKeyViewModel)
            _authKey_CallControlsPro = value
            RaisePropertyChanged("AuthKeyVM_CallControlsPro")
        End Set
    End Property

    Public Property AuthKeyVM_CallRecordingPro As AuthKeyViewModel
        Get
            Return _authKey_CallRecordingPro
        End Get
        Set(value As AuthKeyViewModel)
            _authKey_CallRecordingPro = value
            RaisePropertyChanged("AuthKeyVM_CallRecordingPro")
        End Set
    End Property

    Public Property IsSearchTextBoxFocused As Boolean
        Get
            Return _focusSearchTextBox
        End Get
        Set(value As Boolean)
            _focusSearchTextBox = value
            RaisePropertyChanged("IsSearchTextBoxFocused")
        End Set
    End Property

    Public Property IsSearchTextBoxFocusedAtEnd As Boolean
        Get
            Return _isSearchTextBoxFocusedAtEnd
        End Get
        Private Set(value As Boolean)
            _isSearchTextBoxFocusedAtEnd = value
            RaisePropertyChanged("IsSearchTextBoxFocusedAtEnd")
        End Set
    End Property

    Public Property SelectedContact As SearchResult
        Get
            Return _selectedContact
        End Get
        Set(value As SearchResult)
            _selectedContact = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is ignored; the change notification and the contact subscription refresh run only
    ''' when the group differs by Equals from the current one.
    ''' </summary>
    Public Property SelectedGroup As ContactGroupBase
        Get
            Return _selectedGroup
        End Get
        Set(value As ContactGroupBase)
            If value IsNot Nothing Then
                If _selectedGroup Is Nothing OrElse Not _selectedGroup.Equals(value) Then
                    _selectedGroup = value
                    RaisePropertyChanged("SelectedGroup")
                    ' Called after the new group is stored so that the refreshed subscription can
                    ' use it; selecting the same group again does not subscribe again.
                    RefreshContactSubscription()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from the registry on each access, under the key given by LyncHelpers; an unknown key
    ''' path gives the empty string.
    ''' </summary>
    Public ReadOnly Property LastDialedNumber As String
        Get
            Dim registryPath As String = LyncHelpers.GetLyncClientRegistryString()
            If Not String.IsNullOrEmpty(registryPath) Then
                ' Registry.GetValue returns the default argument, Nothing, when the key exists but
                ' the value does not.
                Return CStr(My.Computer.Registry.GetValue(registryPath, STR_LastDialedNumber, Nothing))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any exception while reading the device, including a null reference when the client or active
    ''' device is missing, yields the empty string.
    ''' </summary>
    Public ReadOnly Property ActiveAudioDevice As String
        Get
            Dim deviceName As String = String.Empty
            Try
                deviceName = client.DeviceManager.ActiveAudioDevice.Name
                Return deviceName
            Catch ex As Exception
                Return deviceName
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Device names joined with CRLF, one per line, with blank names dropped; for example, devices
    ''' "Headset", "" and "Speakers" give "Headset" CRLF "Speakers", and any exception gives the
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property AudioDevices As String
        Get
            Dim deviceNames As String = String.Empty
            Try
                Dim devices As IList(Of Microsoft.Lync.Model.Device.Device) = client.DeviceManager.AudioDevices
                deviceNames = String.Join(vbCrLf, devices.Where(Function(s) Not String.IsNullOrEmpty(s.Name)).Select(Function(d) d.Name))
                Return deviceNames
            Catch ex As Exception
                Return deviceNames
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike MySelectedContactHistory, a Nothing value is not passed to the contact detail
    ''' wrapper, so the wrapper keeps showing the previous contact.
    ''' </summary>
    Public Property SelectedContact_Global As ContactViewModel
        Get
            Return _selectedContact_Global
        End Get
        Set(value As ContactViewModel)
            _selectedContact_Global = value
            If _selectedContact_Global IsNot Nothing Then
                SelectedContactWrapper?.SetCVM(_selectedContact_Global)
                RefreshContactDetailViews()
            End If
            RaisePropertyChanged("SelectedContact_Global")
        End Set
    End Property

    Public Property LastContactUri As String
        Get
            Return _lastContactUri
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing between them raises
            ' no notification and leaves the old value stored.
            If _lastContactUri <> value Then
                _lastContactUri = value
                RaisePropertyChanged("LastContactUri")
            End If
        End Set
    End Property

    Public Property LastContact As Contact
        Get
            Return _lastContact
        End Get
        Set(value As Contact)
            _lastContact = value
            RaisePropertyChanged("LastContact")
        End Set
    End Property

    Public Property SelfContactVM As ContactViewModel
        Get
            Return _SelfContactVM
        End Get
        Set(value As ContactViewModel)
            _SelfContactVM = value
            RaisePropertyChanged("SelfContactVM")
        End Set
    End Property

    ''' <summary>
    ''' Throws if SelfContactVM has not been set yet.
    ''' </summary>
    Public ReadOnly Property CurrentUserPrimaryEmail As String
        Get
            Return SelfContactVM.PrimaryEmail
        End Get
    End Property

    ''' <summary>
    ''' The address from GetSipAddress with its SIP protocol part removed by
    ''' HelperFunctions.RemoveSipProtocolFromString.
    ''' </summary>
    Public ReadOnly Property CurrentUserSipAddress As String
        Get
            Return HelperFunctions.RemoveSipProtocolFromString(GetSipAddress())
        End Get
    End Property

    Public ReadOnly Property CurrentUserSipDomain As String
        Get
            Return GetSipDomainOfCurrentUser()
        End Get
    End Property

    ''' <summary>
    ''' Only code inside this class can set this value; the same holds for CurrentUserPhoto,
    ''' StatusString, IsSearchTextBoxFocusedAtEnd and List_OfExternalContactsV2.
    ''' </summary>
    Public Property CurrentUserDisplayName As String
        Get
            Return _currentUserDisplayName
        End Get
        Private Set(value As String)
            _currentUserDisplayName = value
            RaisePropertyChanged("CurrentUserDisplayName")
        End Set
    End Property

    Public Property CurrentUserPhoto As System.IO.Stream
        Get
            Return _currentUserPhoto
        End Get
        Private Set(value As System.IO.Stream)
            _currentUserPhoto = value
            RaisePropertyChanged("CurrentUserPhoto")
        End Set
    End Property

    Public Property CurrentCallTimeCaption As String
        Get
            Return _currentCallTimeCaption
        End Get
        Set(value As String)
            _currentCallTimeCaption = value
            RaisePropertyChanged("CurrentCallTimeCaption")
        End Set
    End Property

End Class
