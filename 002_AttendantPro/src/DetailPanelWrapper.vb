' Defines a pinnable detail panel whose layout is saved and restored with XmlSerializer. The base
' class keeps the persisted type, pin state, order and size, while the derived wrapper adds
' runtime links marked XmlIgnore. The wrapper follows MainViewModel's change events: a new
' selected history entry resets the CRM lookup, and in First mode a new global contact updates
' CVM. GetCrmTask starts GetCRMContacts on demand; it looks up CRM records for the other party's
' phone number under an async lock and fills one shared collection. A serializer-built instance
' has no MainViewModel until SetViewModels is called.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports MicroMvvm
Imports Nito.AsyncEx
Imports NLog

''' <summary>
''' Represents a super detail pane class that will handle all model view items
''' meant to be interactable with a user. For example, ContactViewModel,
''' HistoryDetailsVm, RelatedPeople
''' 
''' This item shall also contain its metadata, do not mix GUI or controllers
''' in here <see cref="IDetailsViewModel"/>
''' 
''' Loads in order of definitions in the XAML 
''' PinnedDetailPanels.xaml <see cref="FirstPanel"/> PinnedDetailPanels.xaml <see cref="SecondPanel"/>
''' </summary>
<Serializable()> _
<XmlInclude(GetType(CompanyInfoDetail))> _
<XmlInclude(GetType(CallInfoDetail))> _
<XmlInclude(GetType(RecordingInfoDetail))> _
<XmlInclude(GetType(CrmInfoDetail))> _
<XmlInclude(GetType(RelatedPeopleContact))> _
<XmlInclude(GetType(CompanyInfoContact))> _
<XmlInclude(GetType(ContactCalendar))> _
Public Class DetailPanelWrapper
    Inherits DetailPanelItem

    ''' <summary>
    ''' Raised whenever the main view model reports a new selected history entry, before
    ''' ConversationVm is updated.
    ''' </summary>
    Public Event HistorySelectionChanged As Action

    ''' <summary>
    ''' Lock handed to WPF so that bound views can read _crmContacts while it is changed from
    ''' another thread.
    ''' </summary>
    Private ReadOnly _crmContactslock As New Object()
    Private logger As Logger = LogManager.GetCurrentClassLogger

    Private detailVm As IDetailsViewModel
    ''' <summary>
    ''' Copied from the details view model. Only a panel in PanelMode.First follows the global
    ''' selected contact.
    ''' </summary>
    Private mode As PanelMode

    ''' <summary>
    ''' Constructor for panels built in code. It hooks MainViewModel changes but, unlike the
    ''' parameterless constructor, not the size-saving handler.
    ''' </summary>
    Sub New(mvm As MainViewModel, detailVm As IDetailsViewModel)
        Me.MVM = mvm
        Me.detailVm = detailVm
        mode = detailVm.Mode
        _crmContacts = New ObservableCollection(Of CRMEntityViewModel)()
        BindingOperations.EnableCollectionSynchronization(_crmContacts, _crmContactslock)
        AddHandler Me.MVM.PropertyChanged, AddressOf MvmPropertyChanged
    End Sub

    ''' <summary>
    ''' XmlSerializer builds instances through this constructor. MVM stays Nothing until
    ''' SetViewModels runs, and until then the size handler saves nothing because of the
    ''' null-conditional call.
    ''' </summary>
    Sub New()
        _crmContacts = New ObservableCollection(Of CRMEntityViewModel)()
        BindingOperations.EnableCollectionSynchronization(_crmContacts, _crmContactslock)
        AddHandler Me.PropertyChanged, AddressOf Me_PropertyChanged
    End Sub

    ''' <summary>
    ''' Always replaces detailVm and mode, but subscribes to MVM only when none was set yet. Calling
    ''' it again therefore adds no second handler, and a different mvm passed later is ignored.
    ''' </summary>
    Public Sub SetViewModels(mvm As MainViewModel, _detailVm As IDetailsViewModel)
        Me.detailVm = _detailVm
        mode = detailVm.Mode
        If Me.MVM Is Nothing Then
            Me.MVM = mvm
            AddHandler Me.MVM.PropertyChanged, AddressOf MvmPropertyChanged
        End If
    End Sub

    Private Sub Me_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only size changes persist the layout. For example, a resize to Width 300 saves layouts
        ' for this panel's type, while Order or Pinned changes do not.
        If e.PropertyName = "Width" OrElse e.PropertyName = "Height" Then
            logger.Trace($"{NameOf(Me_PropertyChanged)}: Enter, propertyname:{NameOf(e.PropertyName)}")
            MVM?.SaveDetailPanelLayouts(Me.GetType())
        End If
    End Sub

    Private Sub MvmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "MySelectedContactHistory" Then
            logger.Trace($"{NameOf(MvmPropertyChanged)}: Enter, propertyname:{NameOf(MVM.MySelectedContactHistory)}")
            RaiseEvent HistorySelectionChanged()
            ConversationVm = MVM.MySelectedContactHistory
            ' Dropping the cached task and raising GetCrmTask makes the binding read the getter
            ' again, which starts a new lookup for the newly selected history entry.
            _getcrmTask = Nothing
            RaisePropertyChanged("GetCrmTask")
        ElseIf e.PropertyName = "SelectedContact_Global" AndAlso mode = PanelMode.First Then 'Only update the Contact if we are the 03. CallInfo Panel
            logger.Trace($"{NameOf(MvmPropertyChanged)}: Enter, propertyname:{NameOf(MVM.SelectedContact_Global)}")
            CVM = MVM.SelectedContact_Global
        End If
    End Sub

    <XmlIgnore>
    Public Property ConversationVm As ConversationHistoryViewModel
        Get
            Return _conversationvm
        End Get
        Set
            _conversationvm = Value
            RaisePropertyChanged("ConversationVm")
        End Set
    End Property

    <XmlIgnore>
    Public Property CVM As ContactViewModel
        Get
            Return _cvm
        End Get
        Set
            _cvm = Value
            RaisePropertyChanged("CVM")
        End Set
    End Property

    <XmlIgnore>
    Public Property MVM As MainViewModel
        Get
            Return _mvm
        End Get
        Set(value As MainViewModel)
            _mvm = value
            RaisePropertyChanged("MVM")
        End Set
    End Property

    <XmlIgnore>
    Public Property HasRecording As Boolean
        Get
            Return _hasRecording
        End Get
        Set
            _hasRecording = Value
            RaisePropertyChanged("HasRecording")
        End Set
    End Property

    <XmlIgnore>
    Public Property HasCrmRecords As Boolean
        Get
            Return _hasCrmRecords
        End Get
        Set
            _hasCrmRecords = Value
            RaisePropertyChanged("HasCrmRecords")
        End Set
    End Property

    Private _conversationvm As ConversationHistoryViewModel
    Private _cvm As ContactViewModel
    Private _mvm As MainViewModel
    Private _hasRecording As Boolean
    Private _hasCrmRecords As Boolean

    Private _crmContacts As ObservableCollection(Of CRMEntityViewModel)
    Private _getcrmTask As INotifyTaskCompletion(Of ObservableCollection(Of CRMEntityViewModel))
    <XmlIgnore>
    Public ReadOnly Property GetCrmTask As INotifyTaskCompletion(Of ObservableCollection(Of CRMEntityViewModel))
        Get
            ' Starts the lookup on the first read after a reset. Later reads return the same
            ' wrapper until MvmPropertyChanged clears it.
            If _getcrmTask Is Nothing Then
                _getcrmTask = NotifyTaskCompletion.Create(Of ObservableCollection(Of CRMEntityViewModel))(GetCRMContacts())
            End If
            Return _getcrmTask
        End Get
    End Property

    Public Function GetCollection() As List(Of DetailPanelWrapper)
        ' Returns Nothing when no details view model has been supplied yet.
        Return detailVm?.GetCollection()
    End Function

    Private Function CanPinItem() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Toggles pinning. maxItems is read after the toggle and before RefreshViews.
    ''' </summary>
    Private Sub PinItemMethod()
        Pinned = Not Pinned
        Dim maxItems As Integer = GetCollection().Count

        ' Unpinning puts the panel at order 0 and restores its default size, which the base
        ' setters raise to at least 25. Pinning places it after the rest: for example, 3 items in
        ' the collection gives order 4.
        If Pinned = False Then
            Order = 0
            Width = DefaultWidth
            Height = DefaultHeight
        Else
            Order = maxItems + 1
        End If

        detailVm.RefreshViews()

        ' After the views refresh, unpinning shifts every item in the collection down by one
        ' order, e.g. orders 1, 2, 3 become 0, 1, 2.
        If Pinned = False Then
            For Each detail In GetCollection()
                detail.Order -= 1
            Next
        End If

    End Sub

    <XmlIgnore>
    Public ReadOnly Property PinItem As ICommand
        Get
            Return New RelayCommand(AddressOf PinItemMethod, AddressOf CanPinItem)
        End Get
    End Property

    ''' <summary>
    ''' One lock per panel, held across the whole lookup including the awaited CRM query.
    ''' </summary>
    Private ReadOnly Property _mutex As New AsyncLock

    Private Async Function GetCRMContacts() As Task(Of ObservableCollection(Of CRMEntityViewModel))
        logger.Trace("Start getting CRM Contacts")

        Dim otherPartyPhoneNumber As String
        Dim direction As CallDirection
        ' One lookup at a time, so a later selection's lookup clears and fills the collection
        ' only after the earlier one has finished filling it.
        Using Await _mutex.LockAsync()
            Try
                ' The same collection instance is cleared, refilled and returned on every lookup,
                ' so views bound to it see new results without rebinding.
                _crmContacts.Clear()
                ' Reads the selection straight from MainViewModel rather than from ConversationVm.
                ' Any exception here, such as one from an unset selection, is caught below and
                ' logged.
                otherPartyPhoneNumber = HelperFunctions.GetOtherPartyPhoneNumber(MVM.MySelectedContactHistory.OtherPartyUri)
                If Not String.IsNullOrWhiteSpace(otherPartyPhoneNumber) Then
                    ' Only the exact value "IN" counts as inbound; anything else, including an
                    ' empty value, is treated as outbound.
                    If MVM.MySelectedContactHistory.CallDetail.CallDirection = "IN" Then
                        direction = CallDirection.Inbound
                    Else
                        direction = CallDirection.Outbound
                    End If
                    Dim existingCrmEntities As IEnumerable(Of CRMEntityViewModel) =
                            Await CRMManager.Current.LookupPhoneNumber(otherPartyPhoneNumber, direction)

                    For Each crmentity In existingCrmEntities
                        _crmContacts.Add(crmentity)
                    Next
                    logger.Trace("Got CRM Contacts")
                    ' HasCrmRecords changes only when a lookup reaches the CRM. A blank number or
                    ' an exception leaves its previous value in place.
                    If _crmContacts.Count > 0 Then
                        HasCrmRecords = True
                    Else
                        HasCrmRecords = False
                    End If
                    Return _crmContacts
                Else
                    Return _crmContacts
                End If
            Catch ex As Exception
                ' After a failure the collection is returned as far as it was filled, possibly
                ' empty, so the task completes with a result instead of faulting.
                logger.Error(ex, "An error getting crm contacts")
            End Try
        End Using

        Return _crmContacts
    End Function

    Private gotcrmcontacts As Boolean = False


End Class

''' <summary>
''' Persisted layout data for a panel. Listing DetailPanelWrapper lets XmlSerializer read and write
''' wrapper instances through this type.
''' </summary>
<Serializable()> _
<XmlInclude(GetType(DetailPanelWrapper))> _
Public Class DetailPanelItem
    Inherits ObservableObject

    Sub New()
        MyBase.New()
    End Sub

    Public Property DetailInfoType As DetailPanelType
        Get
            Return _detailInfoType
        End Get
        Set
            _detailInfoType = Value
            RaisePropertyChanged("DetailInfoType")
        End Set
    End Property

    Private _detailInfoType As DetailPanelType


    Private _pinned As Boolean
    Public Property Pinned As Boolean
        Get
            Return _pinned
        End Get
        Set
            _pinned = Value
            RaisePropertyChanged("Pinned")
        End Set
    End Property

    Private _order As Integer
    Public Property Order As Integer
        Get
            Return _order
        End Get
        Set
            _order = Value
            RaisePropertyChanged("Order")
        End Set
    End Property

    Private _height As Double
    Public Property Height As Double
        Get
            Return _height
        End Get
        Set
            ' Sizes below 25 are raised to 25 before storing: setting 10 stores 25 and still
            ' reports Height as changed.
            If Value < 25 Then
                Value = 25
            End If
            _height = Value
            RaisePropertyChanged("Height")
        End Set
    End Property

    Private _width As Double
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set
            ' Same lower bound as Height, so a panel is never stored narrower than 25.
            If Value < 25 Then
                Value = 25
            End If
            _width = Value
            RaisePropertyChanged("Width")
        End Set
    End Property

    Private _defaultWidth As Double
    ''' <summary>
    ''' Defaults are left out of the saved layout. After loading they stay 0 until set, and
    ''' unpinning would then apply the 25 minimum.
    ''' </summary>
    <XmlIgnore>
    Public Property DefaultWidth As Double
        Get
            Return _defaultWidth
        End Get
        Set
            _defaultWidth = Value
            RaisePropertyChanged("DefaultWidth")
        End Set
    End Property

    Private _defaultHeight As Double
    <XmlIgnore>
    Public Property DefaultHeight As Double
        Get
            Return _defaultHeight
        End Get
        Set
            _defaultHeight = Value
            RaisePropertyChanged("DefaultHeight")
        End Set
    End Property

End Class
