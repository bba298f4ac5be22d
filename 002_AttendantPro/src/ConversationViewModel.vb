' Wraps one Lync conversation as a bindable view model for the attendant window. The constructor
' builds the transfer-adviser, CRM and IM collections with cross-thread binding locks, captures
' the IM and audio/video modalities and channels, and seeds a call detail record. It then resolves
' the main participant and representation, optionally picks an intelligent call routing rule,
' subscribes to conversation, modality and channel events, and starts a background thread. A
' notification chain manager observes this object so that computed properties raise
' PropertyChanged whenever the properties they depend on change.
Imports System.Collections.Immutable
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Web.HttpUtility
Imports System.Windows.Data
Imports System.Windows.Media
Imports AttendantPro.EnumWindowsHelper
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Xrm.Sdk.Client
Imports Microsoft.Xrm.Tooling.Connector
Imports NLog

Partial Public Class ConversationViewModel
    Inherits ObservableObject

    Private Const EnableConvDebugs As Boolean = False
    Private Const STR_CONNECT As String = "CONNECT"
    Private Const STR_FORWARD As String = "FORWARD"
    Private Const STR_HOLD As String = "HOLD"
    Private Const STR_RETRIEVE As String = "RETRIEVE"
    Private Const STR_DISCONNECT As String = "DISCONNECT"
    Private Const DefaultBannerVisibleTime As Integer = 2200

    ''' <summary>
    ''' The hold and call start times are both seeded with the moment of construction in New, so any
    ''' elapsed time read from them before they are set again counts from when the view model was
    ''' created.
    ''' </summary>
    Private _TimeStartHold As Date
    Private _TimeStartCall As Date
    Private _TimeStartIMConsult As Date
    Private trd As Thread
    Private trd_timer As Timer
    Private allowedToCloseTimer As Timer
    Private convclosetimer As Timer
    Private call_window_suppressed As Boolean = False
    Private call_toast_suppressed As Boolean = False
    Private callWasConnected As Boolean = False
    Friend mainWindowActiveOnIncomingCall As Boolean
    Private _mvm As MainViewModel
    Private _callparkorbit As CallParkOrbit
    ''' <summary>
    ''' A single logger shared by every conversation instance, since the field is Shared.
    ''' </summary>
    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()
    Private callconnected As Boolean = False
    Private incomingcall As Boolean = False
    Private _countdownToClose As Boolean
    ''' <summary>
    ''' ReadOnly, so it is built exactly once in New from the conversation Id, the tenant SIP
    ''' domain, the attendant's SIP address and the construction time.
    ''' </summary>
    Private ReadOnly cdr As TalsaRen.Model.CallDetailRecord
    Private cdrLogged As Integer
    ''' <summary>
    ''' Started in New at construction, so it measures time since the view model was created rather
    ''' than since any Lync state change.
    ''' </summary>
    Private ReadOnly RingingStopWatch As Stopwatch
    Private HoldingStopWatch As Stopwatch
    Private mainwindowalreadyfocused As Boolean


    ''' <summary>
    ''' Subscribes to this object's own PropertyChanged in InitializeNotificationChainer and
    ''' re-raises PropertyChanged for each dependent computed property.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New Com.PhilChuang.Utils.MvvmNotificationChainer.NotificationChainManager
    ''' <summary>
    ''' Decided once in New from the running application and its registration state; see the worked
    ''' cases there.
    ''' </summary>
    Private RestrictCallLength As Boolean = False
    Private StartDisconnectCountdown As Date?

    ''' <summary>
    ''' Each lock object below is passed to BindingOperations.EnableCollectionSynchronization with
    ''' its collection, so WPF takes the same lock when it reads the collection; code that changes
    ''' the collection off the UI thread must SyncLock the same object.
    ''' </summary>
    Private _transferAdviserContacts As ObservableCollection(Of ContactViewModel)
    Private _transferAdviserContactslock As New Object
    Private _crmContactslock As New Object
    ''' <summary>
    ''' Set only in New when intelligent call routing is enabled; it stays Nothing otherwise, and
    ''' also when no rule matches the caller.
    ''' </summary>
    Friend MyCallRoutingRule As IntelligentCallRoutingRule
    ''' <summary>
    ''' Started in New alongside the routing rule lookup, so it is Nothing whenever routing is
    ''' disabled.
    ''' </summary>
    Private ForwardingStopWatch As Stopwatch

#Region "Properties"

#Region "Private Fields"

#Region "Im Consult Fields"
    Private _imConsultTransferorMessages As ObservableCollection(Of InstantMessage)
    Private _imConsultTransferorMessageslock As New Object
#End Region 'IMConsult Fields

    ''' <summary>
    ''' Exposes the IM consult message collection. Cross-thread access was registered on the
    ''' instance created in New, so a collection assigned later through this setter is not covered
    ''' by that registration unless it is registered as well.
    ''' </summary>
    Public Property IMMessages As ObservableCollection(Of InstantMessage)
        Get
            Return _imConsultTransferorMessages
        End Get
        Set(value As ObservableCollection(Of InstantMessage))
            _imConsultTransferorMessages = value
            RaisePropertyChanged(NameOf(IMMessages))
        End Set
    End Property


#Region "Lync Fields"
    Private _client As LyncClient
    Private _LyncConversation As Microsoft.Lync.Model.Conversation.Conversation
    Private _IMModality As InstantMessageModality
    Private _AVModality As AVModality
    Private _audioChannel As AudioChannel
    Private _videoChannel As VideoChannel
#End Region

    Public Property Client As LyncClient
        Get
            Return _client
        End Get
        Set(value As LyncClient)
            _client = value
        End Set
    End Property

    Public Property LyncConversation As Microsoft.Lync.Model.Conversation.Conversation
        Get
            Return _LyncConversation
        End Get
        Set(value As Microsoft.Lync.Model.Conversation.Conversation)
            _LyncConversation = value
        End Set
    End Property

    ''' <summary>
    ''' Filled once in New from the conversation's InstantMessage modality; there is no setter.
    ''' </summary>
    Public ReadOnly Property IMModality As InstantMessageModality
        Get
            Return _IMModality
        End Get
    End Property

    ''' <summary>
    ''' Filled once in New from the conversation's AudioVideo modality; AudioChannel and
    ''' VideoChannel are taken from this object.
    ''' </summary>
    Public ReadOnly Property AVModality As AVModality
        Get
            Return _AVModality
        End Get
    End Property

    Public Property AudioChannel As AudioChannel
        Get
            Return _audioChannel
        End Get
        Set(value As AudioChannel)
            _audioChannel = value
        End Set
    End Property

    Public Property VideoChannel As VideoChannel
        Get
            Return _videoChannel
        End Get
        Set(value As VideoChannel)
            _videoChannel = value
        End Set
    End Property

    Private _CvsTransferAdviserContacts As CollectionViewSource
    Private Property CvsTransferAdviserContacts As CollectionViewSource
        Get
            Return _CvsTransferAdviserContacts
        End Get
        Set(value As CollectionViewSource)
            _CvsTransferAdviserContacts = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the view of the CollectionViewSource over _transferAdviserContacts, so sorting or
    ''' filtering applied to the view never reorders the underlying collection; it is Nothing only
    ''' before the source is created in New.
    ''' </summary>
    Public ReadOnly Property TransferAdviserContacts As ICollectionView
        Get
            Return CvsTransferAdviserContacts?.View
        End Get
    End Property


    Private _imConsultContextMenuItems As IImmutableList(Of ContextMenuItemViewModel)

    ''' <summary>
    ''' Built lazily on first read once ContactTransferringTo is set and then cached; only the
    ''' private setter replaces the cached list. For a contact with two endpoints the list has five
    ''' entries: two endpoint transfer items, a Nothing entry, Start IM and the email callback
    ''' reminder.
    ''' </summary>
    Public Property IMConsultContextMenuItems As IImmutableList(Of ContextMenuItemViewModel)
        Get
            If _imConsultContextMenuItems Is Nothing AndAlso ContactTransferringTo IsNot Nothing Then
                Dim items As New List(Of ContextMenuItemViewModel)
                For Each endpoint As ContactEndpointViewModel In ContactTransferringTo?.Endpoints
                    ' Each endpoint item runs TransferToEndpoint with the Lync ContactEndpoint as
                    ' its parameter, not the wrapping view model.
                    items.Add(New ContextMenuItemViewModel With {
                        .DisplayName = LyncHelpers.ConvertEndpointUriToFriendlyUri(endpoint),
                        .Command = TransferToEndpoint,
                        .CommandParameter = endpoint.ContactEndpoint,
                        .IconType = LyncHelpers.GetEndpointIconType(endpoint)
                    })
                Next
                ' A Nothing entry sits between the endpoint items and the contact actions, so
                ' anything that consumes this list must accept a null element.
                items.Add(Nothing)
                items.Add(New ContextMenuItemViewModel With {
                    .Command = ContactTransferringTo.StartIM,
                    .DisplayName = LocalizedResources.LocalizedStrings._IM,
                    .IconType = ContextMenuIcons.ContactOther_StartIM
                })
                items.Add(New ContextMenuItemViewModel With {
                    .Command = ContactTransferringTo.StartEmailCallBackReminder,
                    .DisplayName = LocalizedResources.LocalizedStrings._SendEmaillCallBackReminder,
                    .IconType = ContextMenuIcons.ContactOther_SendEmailCallback
                })
                ' Stored as an immutable list so the cached menu cannot be altered by whoever
                ' binds to it.
                _imConsultContextMenuItems = ImmutableList.CreateRange(Of ContextMenuItemViewModel)(items)
            End If
            Return _imConsultContextMenuItems
        End Get
        Private Set(value As IImmutableList(Of ContextMenuItemViewModel))
            _imConsultContextMenuItems = value
            RaisePropertyChanged(NameOf(IMConsultContextMenuItems))
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list copied from the collection, or Nothing rather than an empty list when
    ''' there are no advisers, so callers must check for Nothing.
    ''' </summary>
    Friend ReadOnly Property ListofTransferAdviserContacts As List(Of ContactViewModel)
        Get
            Dim result As List(Of ContactViewModel) = Nothing
            If _transferAdviserContacts.Count > 0 Then
                result = _transferAdviserContacts.ToList()
            End If
            Return result
        End Get
    End Property

    Private _crmContacts As ObservableCollection(Of CRMEntityViewModel)

    Public Property CRMContactsCollection As ObservableCollection(Of CRMEntityViewModel)
        Get
            Return _crmContacts
        End Get
        Private Set(value As ObservableCollection(Of CRMEntityViewModel))
            _crmContacts = value
            RaisePropertyChanged(NameOf(CRMContactsCollection))
        End Set
    End Property


    Private _CvsCRMContacts As CollectionViewSource
    Private Property CvsCRMContacts As CollectionViewSource
        Get
            Return _CvsCRMContacts
        End Get
        Set(value As CollectionViewSource)
            _CvsCRMContacts = value
        End Set
    End Property

    ''' <summary>
    ''' A view over _crmContacts, in the same arrangement as TransferAdviserContacts.
    ''' </summary>
    Public ReadOnly Property CRMContacts As ICollectionView
        Get
            Return CvsCRMContacts?.View
        End Get
    End Property

    ''' <summary>
    ''' Reads the Exchange contact note only after the EWS lookup has completed successfully. Any
    ''' missing link in the chain makes the If fall back to False, which gives an empty string. A
    ''' completed lookup whose Result or ContactNote is Nothing still returns Nothing.
    ''' </summary>
    Public ReadOnly Property ExchangeNote As String
        Get
            Dim note As String
            If If(MainParticipant?.CVM?.EWSContactDBVM?.IsSuccessfullyCompleted, False) Then
                note = MainParticipant?.CVM?.EWSContactDBVM?.Result?.ContactNote
            Else
                note = String.Empty
            End If
            Return note
        End Get
    End Property

    ''' <summary>
    ''' Prefers the Exchange contact note and falls back to the first CRM contact's CallToastInfo1
    ''' when the note is empty or Nothing. For example, a completed lookup with an empty note and
    ''' one CRM contact returns that contact's CallToastInfo1; with no CRM contacts the result is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property CallToastInformation1 As String
        Get
            Dim info As String = String.Empty
            If If(MainParticipant?.CVM?.EWSContactDBVM?.IsSuccessfullyCompleted, False) Then
                info = MainParticipant?.CVM?.EWSContactDBVM?.Result?.ContactNote
            End If
            If String.IsNullOrEmpty(info) Then
                info = FirstCRMContact?.CallToastInfo1
            End If
            Return info
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the CRM collection is empty; the first entry is taken in collection order.
    ''' </summary>
    Public ReadOnly Property FirstCRMContact As CRMEntityViewModel
        Get
            Return _crmContacts?.FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Same contract as ListofTransferAdviserContacts: a copy, or Nothing when empty.
    ''' </summary>
    Friend ReadOnly Property ListofCRMContacts As List(Of CRMEntityViewModel)
        Get
            Dim result As List(Of CRMEntityViewModel) = Nothing
            If _crmContacts.Count > 0 Then
                result = _crmContacts.ToList()
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Starts as NotSet until the direction of the call is determined.
    ''' </summary>
    Private _direction As CallDirection = CallDirection.NotSet
    Private _recordingConversationID As String
    Private _DTMF_SendOnConnect As String
    Private _localLyncConversationState As ConversationState

    Private _MainParticipant As ConversationContact
    Private _MainParticipantDisplayName As String
    Private _convTransferState As ConversationTransferStateEnum

    Private _convState As CallState

    Private _isRepresentedCall As Boolean
    Private _representedByType As RepresentationEnum
    Private _representedByURI As String

    Private _representedByContact As ConversationContact

    Private _onHold_mainparticipant As Boolean

    Private _isAnonymous As Boolean
    Private _RetrieveIsChecked As Boolean
    Private _transferFailType As TransferFailedType
    Private _HoldSecondsElapsed As Integer
    Private _CallTimeCaption As String
    Private _HoldingCaption As String
    ''' <summary>
    ''' Holding starts with a white brush.
    ''' </summary>
    Private _holdBrush As Brush = Brushes.White
    Private _TotalCallSecondsElapsed As Integer
    Private _InCallTimeCaption As String

    Private _contactTransferringTo As ContactViewModel

    Private _CallRetrieveType As CallRetrieveTypeEnum
    Private _callRetrievedByContact As ContactViewModel
    Private callerEndedBool As Boolean = False
    Private _callPopFiredForCall As Boolean
    Private _rgsIsConnecting As Boolean
    Private _ShouldStartRecordingAgain As Boolean
    Private _ActivelyRecordingCall As Boolean
    Private _RecordingFileName As String

    Private _KeepOpenTillConvEnds As Boolean

#End Region 'private fields

#Region "Formatting"

#End Region

#Region "Events"
    Public Event TransferModeChanged(ByVal sender As ConversationViewModel, ByVal e As TransferModeChangedEventArgs)
    Public Event ViewStatusChanged(ByVal sender As ConversationViewModel, ByVal e As ConversationViewStatusChangedEventArgs)
#End Region

#End Region

#Region "Participant Management"
    ''' <summary>
    ''' An immutable list, so readers always see a complete snapshot while updates swap in a new
    ''' list.
    ''' </summary>
    Private _participantList As ImmutableList(Of Participant) = ImmutableList.Create(Of Participant)()
    ''' <summary>
    ''' An async-compatible lock which, unlike SyncLock, can be held across an Await.
    ''' </summary>
    Private __mutex As New Nito.AsyncEx.AsyncLock

#End Region

    Private gotcrmcontacts As Boolean = False
    Private convTransferTimer As Timer

#Region "Im Consult"

#Region "Private Fields"
    Private _holdTimerStatus As HoldTimerStates
    Private _IMConsultNumber As Integer
    Private _imConsultState As IMConsultStates
    Private _imConsultStateColor As String
    Private _imConsultTransferorEndpoint As ContactEndpoint
    ''' <summary>
    ''' Starts empty; being immutable, every change produces a new list instead of mutating one that
    ''' is shared.
    ''' </summary>
    Private IMConsultPrivateIM As ImmutableList(Of String) = ImmutableList.Create(Of String)()
    Private _imConsultTransferConvID As String
    Private _imConsultTransferConversation As ConversationViewModel
    Private _NextIMMessage As String
#End Region

#End Region


    ''' <summary>
    ''' Wires one Lync conversation to this view model. The conversation must not be Nothing:
    ''' although the Id lookup uses ?., the modality lookups that follow dereference it directly.
    ''' </summary>
    Sub New(ByRef conversation As Microsoft.Lync.Model.Conversation.Conversation, ByRef client As LyncClient, ByRef parentviewmodel As MainViewModel)

        ' The stopwatch wrappers only time each stage of construction for trace logging and do not
        ' affect behaviour.
        Dim swParent As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
        _mvm = parentviewmodel
        ' The chainer starts observing before any property is assigned, so assignments made later
        ' in New, such as IMMessages, already trigger dependent notifications.
        InitializeNotificationChainer()
        _transferAdviserContacts = New ObservableCollection(Of ContactViewModel)
        _CvsTransferAdviserContacts = New CollectionViewSource
        CvsTransferAdviserContacts.Source = _transferAdviserContacts
        ' Registers the lock so WPF can enumerate the collection while background threads add
        ' advisers.
        BindingOperations.EnableCollectionSynchronization(_transferAdviserContacts, _transferAdviserContactslock)

        _crmContacts = New ObservableCollection(Of CRMEntityViewModel)
        _CvsCRMContacts = New CollectionViewSource
        CvsCRMContacts.Source = _crmContacts
        BindingOperations.EnableCollectionSynchronization(_crmContacts, _crmContactslock)
        IMMessages = New ObservableCollection(Of InstantMessage)
        BindingOperations.EnableCollectionSynchronization(IMMessages, _imConsultTransferorMessageslock)

        ' The timestamp includes ten-thousandths of a second so that conversations created close
        ' together can be told apart in the log.
        LogEvent("****New Conversation****", Date.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"))
        swParent.Stop()
        logger.Trace($"time spent in sw1 {swParent.ElapsedMilliseconds}")
        Dim sw1 = StopwatchWrapper.StartNew(logger)

        LyncConversation = conversation
        _client = client
        _mvm = parentviewmodel
        ' The ?. chain yields Nothing when the conversation has no Properties, and that value
        ' flows into the detail record's CallIdentification.
        RecordingConversationID = LyncConversation?.Properties?.Item(ConversationProperty.Id)
        cdr = New TalsaRen.Model.CallDetailRecord With {
            .CallIdentification = RecordingConversationID,
            .TenantDomain = _mvm.CurrentUserSipDomain,
            .AttendantUser = _mvm.CurrentUserSipAddress,
            .StartDateTime = Microsoft.VisualBasic.Now()
        }
        ' Restricts call length only in AttendantPro and only when its auth key is not registered.
        ' A missing key view model counts as not registered, so it restricts too. Any other
        ' application never restricts.
        RestrictCallLength = If(Application.AppIs(Application.Apps.AttendantPro), Not If(_mvm?.AuthKeyVM_AttendantPro?.Registered, False), False)
        ' Both casts assume the conversation exposes IM and audio/video modalities; the channels
        ' and event subscriptions below depend on these fields.
        _IMModality = CType(LyncConversation.Modalities(ModalityTypes.InstantMessage), InstantMessageModality)
        _AVModality = CType(LyncConversation.Modalities(ModalityTypes.AudioVideo), AVModality)
        ' The channels are captured here because their handlers are attached further down through
        ' these fields.
        _audioChannel = AVModality.AudioChannel
        _videoChannel = AVModality.VideoChannel

        _callparkorbit = Nothing
        _TimeStartHold = Microsoft.VisualBasic.Now()
        _TimeStartCall = Microsoft.VisualBasic.Now()
        RingingStopWatch = Stopwatch.StartNew()
        sw1.Stop()
        logger.Trace($"time spent in sw2 {sw1.ElapsedMilliseconds}")
        Dim swMainParticipant As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
        ' Must run before the routing lookup below, which reads MainParticipantEndpoint.
        UpdateMainParticipant()
        swMainParticipant.Stop()
        logger.Trace($"time spent in swMainParticipant {swMainParticipant.ElapsedMilliseconds}")
        Dim swRepresentation As StopwatchWrapper = StopwatchWrapper.StartNew(logger)
        UpdateRepresentationInfo()
        swRepresentation.Stop()
        logger.Trace($"time spent in swRepresentation {swRepresentation.ElapsedMilliseconds}")
        Dim swRestOfNew = StopwatchWrapper.StartNew(logger)
        ' The rule is looked up once per conversation at creation; a caller who changes later
        ' keeps the rule that was matched here.
        If My.Settings.IntelligentCallRouting_Enabled Then
            MyCallRoutingRule = GetForwardCallToUri(MainParticipantEndpoint)
            ForwardingStopWatch = Stopwatch.StartNew()
        End If
        'Listen to self-mute status so that the view for displaying mute status properly reflects the actual mute status
        RegisterSelfMuteChangeEvent(LyncConversation.SelfParticipant)

        ' Participants already present get their handlers here, while later arrivals are expected
        ' through the ParticipantAdded subscription below.
        For Each participant In conversation.Participants
            RegisterParticipantEvents(participant)
        Next
        ' Handlers are attached only after the fields they read have been populated, so an early
        ' event does not see an unset modality or detail record.
        AddHandler LyncConversation.StateChanged, AddressOf Conversation_StateChanged
        AddHandler LyncConversation.ParticipantAdded, AddressOf Conversation_ParticipantAdded
        AddHandler LyncConversation.ParticipantRemoved, AddressOf Conversation_ParticipantRemoved
        AddHandler LyncConversation.ActionAvailabilityChanged, AddressOf Conversation_ActionAvailabilityChanged
        AddHandler LyncConversation.PropertyChanged, AddressOf Conversation_PropertyChanged

        AddHandler AVModality.ActionAvailabilityChanged, AddressOf AVModality_ActionAvailabilityChanged
        AddHandler AVModality.ModalityStateChanged, AddressOf AVModality_ModalityStateChanged
        AddHandler AVModality.AVModalityPropertyChanged, AddressOf AVModality_AVModalityPropertyChanged

        AddHandler _audioChannel.ActionAvailabilityChanged, AddressOf AudioChannel_ActionAvailabilityChanged

        AddHandler _audioChannel.StateChanged, AddressOf AudioChannel_StateChanged
        AddHandler _videoChannel.ActionAvailabilityChanged, AddressOf VideoChannel_ActionAvailabilityChanged
        AddHandler _videoChannel.StateChanged, AddressOf VideoChannel_StateChanged


        ' A background thread does not keep the process alive when the application exits.
        trd = New Thread(AddressOf ThreadTask) With {.IsBackground = True}
        trd.Start()

        swRestOfNew.Stop()
        logger.Trace($"Time spent in swRestOfNew {swRestOfNew.ElapsedMilliseconds}")
    End Sub


    ''' <summary>
    ''' Registers one chain per computed property. Each Configure method declares which properties
    ''' it depends on, and the default call re-raises PropertyChanged for the dependent property
    ''' whenever one of them changes. Adding a new computed property that must refresh automatically
    ''' needs its own CreateOrGet entry here.
    ''' </summary>
    Private Sub InitializeNotificationChainer()
        myNotificationChainManager.Observe(Me)
        myNotificationChainManager.AddDefaultCall(
            Sub(sender, notifyingProperty, dependentProperty)
                RaisePropertyChanged(dependentProperty)
            End Sub)
        myNotificationChainManager.CreateOrGet(NameOf(IMConsultContextMenuItems)).Configure(Sub(chain) ConfigureIMConsultContextMenuItemsChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(CallToastInformation1)).Configure(Sub(chain) ConfigureCallToastInformation1Chain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(FirstCRMContact)).Configure(Sub(chain) ConfigureFirstCRMContactChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(State)).Configure(Sub(chain) ConfigureStateChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(MainParticipantEndpoint_Cleaned)).Configure(Sub(chain) ConfigureMainParticipantEndpointCleanedChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(MainParticipantEndpoint_Display)).Configure(Sub(chain) ConfigureMainParticipantEndpointDisplayChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(RepresentedByTypeText)).Configure(Sub(chain) ConfigureRepresentedByTypeTextChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(FriendlyOrbit)).Configure(Sub(chain) ConfigureFriendlyOrbitChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(SafeRetrieveOrbitUri)).Configure(Sub(chain) ConfigureSafeRetrieveOrbitUriChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(ContactTransferringTo_DisplayName)).Configure(Sub(chain) ConfigureContactTransferringToDisplayNameChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(CallRetrievedBy_Verbiage)).Configure(Sub(chain) ConfigureCallRetrievedByVerbiageChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(RepresentedByColor)).Configure(Sub(chain) ConfigureRepresentedByColorChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(CallerColor)).Configure(Sub(chain) ConfigureCallerColorChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(Park)).Configure(Sub(chain) ConfigureParkChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(TransferToCurrent)).Configure(Sub(chain) ConfigureTransferToCurrentChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(CanStartVideo)).Configure(Sub(chain) ConfigureCanStartVideoChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(IMConsultTransferorMessages_All)).Configure(Sub(chain) ConfigureIMConsultTransferorMessagesAllChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(IMConsultTransferorMessages_Last)).Configure(Sub(chain) ConfigureIMConsultTransferorMessagesLastChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(IMConsultTransferTooltip)).Configure(Sub(chain) ConfigureIMConsultTransferTooltipChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(SendIMMessage)).Configure(Sub(chain) ConfigureSendIMMessageChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(ConversationState_Current)).Configure(Sub(chain) ConfigureConversationStateCurrentChain(chain)).
            Finish(False)
        myNotificationChainManager.CreateOrGet(NameOf(ConversationState_Holding)).Configure(Sub(chain) ConfigureConversationStateHoldingChain(chain)).
            Finish(False)
    End Sub

    ''' <summary>
    ''' Returns the first rule, in settings order, whose regex matches the endpoint, so rule order
    ''' decides any overlap between rules. It returns Nothing when routing is disabled, when the
    ''' endpoint is empty or whitespace, or when no rule matches.
    ''' </summary>
    Private Function GetForwardCallToUri(mainpartendpoint As String) As IntelligentCallRoutingRule
        Dim result As IntelligentCallRoutingRule = Nothing
        If My.Settings.IntelligentCallRouting_Enabled AndAlso Not String.IsNullOrWhiteSpace(mainpartendpoint) Then
            For Each rule In My.Settings.IntellgentCallRouting_Rules
                ' A new Regex is constructed for every rule on each call. An invalid or null
                ' CallerMatchRegex throws here and stops evaluation of the remaining rules.
                Dim regex As New Text.RegularExpressions.Regex(rule.CallerMatchRegex)
                ' IsMatch searches the whole string, so a pattern without anchors matches anywhere
                ' in the endpoint. For example, 44 matches tel:+4412345, while ^tel:\+1 does not.
                If regex.IsMatch(mainpartendpoint) Then
                    result = rule
                    Exit For
                End If
            Next
        End If
        Return result
    End Function

End Class 'ConversationViewModel
