' Keeps this contact's bindable properties, logging and right-click menu in step with the Lync
' client. Each constructor stores the main view model. The Lync, URI and deferred external paths
' then set up property chaining and start asynchronous tasks that resolve the Lync contact and
' load its properties. When Lync reports changed contact information, each changed item is copied
' into the local cache and its matching property change is raised on the UI dispatcher. Context
' menus are rebuilt from scratch on each request: a base menu first, then group- or
' search-specific entries, then a checkable tag item. Event subscriptions are always removed
' before being added, so repeated wiring does not stack handlers.
Imports System.Collections.ObjectModel
Imports System.Net.Mail
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Group
Imports MicroMvvm
Imports Nito.AsyncEx

Partial Public Class ContactViewModel
    Inherits ObservableObject
    Implements IComparable
    Implements IAsyncInitialization


#Region "Event Handlers"
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning CA1063 ' Implement IDisposable Correctly
#Region "Contact State Change event"
    '------------------------------------------------------------------------------------------
    ' Contact State Change section
    '------------------------------------------------------------------------------------------
    'Raise property change events on the following properties only
    ''' <summary>
    ''' Raises property change events on properties based on the ContactInformationType parameter
    ''' </summary>
    ''' <param name="cit">ContactInformationType specifying which property to change</param>
    Private Sub RaisePropertyChangedEvents(ByVal cit As ContactInformationType, ByVal token As CancellationToken)
        ' A cancelled token suppresses every notification. OnInformationChanged passes Nothing,
        ' which becomes the default token and is never cancelled.
        If Not token.IsCancellationRequested Then
            Select Case cit
                Case ContactInformationType.Activity
                    RaisePropertyChanged(NameOf(Activity))
                Case ContactInformationType.ActivityId
                    RaisePropertyChanged(NameOf(ActivityId))
                Case ContactInformationType.Capabilities_String
                    ' Several Lync information types map to differently named properties, e.g.
                    ' Capabilities_String to contactAttributionString and Custom0 to
                    ' contactCapabilityString; a new case must name the property the view actually
                    ' binds to.
                    RaisePropertyChanged(NameOf(contactAttributionString))
                Case ContactInformationType.Availability
                    RaisePropertyChanged(NameOf(Availability))
                Case ContactInformationType.Capabilities
                    RaisePropertyChanged(NameOf(contactCapabilityDetails))
                Case ContactInformationType.Custom0 'Custom00 =  ContactInformationType.Custom0
                    RaisePropertyChanged(NameOf(contactCapabilityString))
                Case ContactInformationType.CompanyName
                    RaisePropertyChanged(NameOf(CompanyName))
                Case ContactInformationType.ContactEndpoints
                    ' Endpoint changes raise no notification here; instead the endpoint view model
                    ' list is rebuilt asynchronously and the running task is kept in the field,
                    ' not awaited.
                    _buildContactEndpointVMListTask = BuildContactEndpointViewModelList(token)
                Case ContactInformationType.CurrentCalendarState
                    RaisePropertyChanged(NameOf(contactCurrentCalendarState))
                Case ContactInformationType.DefaultNote
                    RaisePropertyChanged(NameOf(DefaultNote))
                Case ContactInformationType.DepartmentName
                    RaisePropertyChanged(NameOf(DepartmentName))
                Case ContactInformationType.Description
                    RaisePropertyChanged(NameOf(Description))
                Case ContactInformationType.DisplayName
                    RaisePropertyChanged(NameOf(DisplayName))
                Case ContactInformationType.LyncClient6IconStream 'Formerly ContactInformationType.IconStream:
                    RaisePropertyChanged(NameOf(IconStream))
                Case ContactInformationType.IdleStartTime_UTC
                    RaisePropertyChanged(NameOf(IdleStartTime_UTC))
                Case ContactInformationType.IsOutOfOffice
                    RaisePropertyChanged(NameOf(IsOutOfOffice))
                Case ContactInformationType.LyncClient6MeetingLocation 'Formerly ContactInformationType.MeetingLocation
                    RaisePropertyChanged(NameOf(MeetingLocation))
                Case ContactInformationType.LyncClient6MeetingSubject 'Formerly ContactInformationType.MeetingSubject
                    RaisePropertyChanged(NameOf(MeetingSubject))
                Case ContactInformationType.NextCalendarState
                    RaisePropertyChanged(NameOf(contactNextCalendarState))
                Case ContactInformationType.NextCalendarStateStartTime
                    ' Both the raw start time and its string form are raised so bindings to either
                    ' refresh together.
                    RaisePropertyChanged(NameOf(contactNextCalendarStateStartTime))
                    RaisePropertyChanged(NameOf(contactNextCalendarStateStartTime_String))
                Case ContactInformationType.OutOfficeNote
                    RaisePropertyChanged(NameOf(OutOfficeNote))
                Case ContactInformationType.PersonalNote
                    RaisePropertyChanged(NameOf(PersonalNote))
                Case ContactInformationType.PhotoStream
                    RaisePropertyChanged(NameOf(PhotoStream))
                Case ContactInformationType.PrimaryEmailAddress
                    RaisePropertyChanged(NameOf(PrimaryEmail))
                Case ContactInformationType.ContactTimeZone
                    RaisePropertyChanged(NameOf(contactTimeZone))
                Case ContactInformationType.ContactTimeZoneBias 'Custom14 = ContactInformationType.ContactTimeZoneBias
                    RaisePropertyChanged(NameOf(contactTimeZoneBias))
                Case ContactInformationType.Title 'OrganizationalTitle = ContactInformationType.Title
                    RaisePropertyChanged(NameOf(contactTitle))

            End Select
        End If

    End Sub



    ''' <summary>
    ''' A missing level defaults to Info. The event name is padded to 50 characters so messages line
    ''' up, e.g. "OnInformationChanged" (20 characters) gets 30 trailing spaces.
    ''' </summary>
    Private Sub LogEvent(eventname As String, message As String, Optional ll As NLog.LogLevel = Nothing)
        ll = If(ll Is Nothing, NLog.LogLevel.Info, ll)
        LogContactToNLog($"{eventname.PadRight(50)} {message}", ll, LoggingHelper.LogSource.Event)
    End Sub

    Private Sub LogUserAction(message As String, methodname As String)
        ' Produces "methodname - message" and logs it with the User source at Info level.
        LogUserAction($"{methodname} - {message}")
    End Sub

    Private Sub LogUserAction(message As String)
        LogContactToNLog(message, NLog.LogLevel.Info, LoggingHelper.LogSource.User)
    End Sub

    Private Sub LogPropertyException(propertyname As String, ex As Exception)
        ' Property failures are logged at Debug level with the Sub source, carrying the exception.
        LogContactToNLog($"Error in {propertyname} property in {NameOf(ContactViewModel)}", NLog.LogLevel.Debug, LoggingHelper.LogSource.Sub, ex)
    End Sub
    Private Sub LogContactToNLog(message As String, ll As NLog.LogLevel, ls As LoggingHelper.LogSource)
        LogContactToNLog(message, ll, ls, Nothing)
    End Sub
    Private Sub LogContactToNLog(message As String, ll As NLog.LogLevel, ls As LoggingHelper.LogSource, ex As Exception)
        ' A contact with no display name yet is logged with an empty name instead of Nothing.
        LoggingHelper.LogToNLog(logger, message, If(DisplayName, String.Empty), ll, ls, ex)
    End Sub


    ''' <summary>
    ''' Handles Lync's ContactInformationChanged event, whose arguments list only the information
    ''' types that changed, not their values.
    ''' </summary>
    Private Sub OnInformationChanged(ByVal sender As Object, ByVal e As Microsoft.Lync.Model.ContactInformationChangedEventArgs)
        Try
            Dim lcic As IList(Of ContactInformationType) = e.ChangedContactInformation
            Dim captureddata As IDictionary(Of ContactInformationType, Object)
            ' With the retrieval type set to single mode, the loop below runs and each changed
            ' item is fetched and raised one at a time.
            Dim retrievalType As ContactPropertyRetrievalType = ContactPropertyRetrievalType.LocalCache_SingleMode
            Select Case retrievalType
                Case ContactPropertyRetrievalType.LocalCache_BatchMode
                    ' Batch mode would fetch every changed value in one GetContactInformation call
                    ' and apply them together.
                    captureddata = CType(sender, Contact).GetContactInformation(lcic)
                    UpdateContactCardProperties(lcic, captureddata)

                Case ContactPropertyRetrievalType.LocalCache_SingleMode
                    ' The Try wraps the whole loop, so an exception on one item skips every item
                    ' after it and is only logged at Debug level.
                    For Each cit In lcic
                        RetrieveContactInformationFromLync_AddToLocalDictionary(cit)
                        ' Dispatcher.Invoke runs the notification synchronously on the WPF UI
                        ' thread, so bound controls are updated on their own thread before the
                        ' next item is fetched.
                        Application.Current.Dispatcher.Invoke(Sub() RaisePropertyChangedEvents(cit, Nothing))
                    Next
            End Select
        Catch ex As Exception
            ' Exceptions are logged, not rethrown, so a failure never propagates back into the
            ' Lync event source.
            LogContactToNLog($"{NameOf(OnInformationChanged)} Error.", NLog.LogLevel.Debug, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Sub ContactSettingChanged(sender As Object, e As Microsoft.Lync.Model.ContactSettingChangedEventArgs)
        ' Every setting change, whatever the setting, re-raises TaggedForAvailable.
        RaisePropertyChanged(NameOf(TaggedForAvailable))

    End Sub



#End Region


#End Region

#Region "ContextMenu"
    ''' <summary>
    ''' Adds context menu for a group contact
    ''' </summary>
    ''' <param name="source">Where was this called from</param>
    Public Function Add_GroupContact_ContextMenuItems(source As ContextMenuSource) As Boolean
#Disable Warning CA1304 ' Specify CultureInfo
        ' Only personal groups qualify as copy or move targets, sorted by name for display.
        Dim groups = _mvm.client.ContactManager.Groups _
             .Where(Function(g) g.Type = GroupType.PersonalGroup) _
             .OrderBy(Function(g) g.Name)
#Enable Warning CA1304 ' Specify CultureInfo

        Dim relatedgroups As New List(Of ContextMenuItemViewModel)
        Dim addtogroups As New List(Of ContextMenuItemViewModel)

        'Build all the regular endpoints
        'Build the basic context Menu
        BuildContextMenu(source)

        For Each g In groups
            ' Each copy target passes its group as the command parameter.
            relatedgroups.Add(New ContextMenuItemViewModel With {.DisplayName = g.Name, .Command = CopyContactToGroup, .CommandParameter = g})
        Next
        'Copy to
        _contextMenuItems.Add(New ContextMenuItemViewModel With {.DisplayName = LocalizedResources.LocalizedStrings._CopyContactTo, .SubMenu = relatedgroups})

        ' Which remove and move entries appear depends on the group currently selected in the main
        ' view model; with no Lync group selected only the copy submenu and final item are added.
        If _mvm.SelectedGroup IsNot Nothing AndAlso TypeOf _mvm.SelectedGroup Is LyncContactGroup Then
            Dim scg As LyncContactGroup = CType(_mvm.SelectedGroup, LyncContactGroup)

            ' Favorites gets "remove from favorites" here and, through the check further down,
            ' also the remove-from-group and remove-from-contacts-list entries.
            If scg.GroupType = GroupType.FavoritesGroup Then
                _contextMenuItems.Add(New ContextMenuItemViewModel _
                      With {.DisplayName = LocalizedResources.LocalizedStrings._RemoveFromFavorites, .Command = RemoveContactFromGroup, .CommandParameter = scg.Group})

            ElseIf scg.GroupType <> GroupType.ShareContactsGroup AndAlso
                scg.GroupType <> GroupType.AudioVideoQuickDials Then

                'Now build move to group menu
                For Each g In groups
                    ' Move commands receive a two-element array of target group then source group,
                    ' so the handler can add to one and remove from the other.
                    addtogroups.Add(New ContextMenuItemViewModel With {.DisplayName = g.Name, .Command = MoveContactToGroup, .CommandParameter = New Object() {g, scg.Group}})
                Next

                _contextMenuItems.Add(New ContextMenuItemViewModel With {.DisplayName = LocalizedResources.LocalizedStrings._MoveContactTo, .SubMenu = addtogroups})
            End If

            ' Audio/video quick dials get no remove entries at all; shared-contacts groups get the
            ' remove entries but no move submenu.
            If scg.GroupType <> GroupType.AudioVideoQuickDials Then
                _contextMenuItems.Add(New ContextMenuItemViewModel _
                      With {.DisplayName = LocalizedResources.LocalizedStrings._RemoveFromGroup, .Command = RemoveContactFromGroup, .CommandParameter = scg.Group})

                _contextMenuItems.Add(New ContextMenuItemViewModel _
                      With {.DisplayName = LocalizedResources.LocalizedStrings._RemoveFromContactsList, .Command = RemoveContactFromAllGroup})
            End If
        End If

        ' The checkable tag entry is added last so it always ends the menu.
        AddFinalContextMenuItems()

        ' The count includes Nothing entries, so the result reports whether the collection holds
        ' any entry at all.
        Return _contextMenuItems.Count > 0

    End Function
    ''' <summary>
    ''' Adds context menu for a searched contact
    ''' </summary>
    ''' <param name="source">Where was this called from</param>
    Public Function Add_SearchContact_ContextMenuItems(source As ContextMenuSource) As Boolean
#Disable Warning CA1304 ' Specify CultureInfo
        ' The same name-sorted list of personal groups as for a group contact is offered as add
        ' targets.
        Dim groups = _mvm.client.ContactManager.Groups _
               .Where(Function(g) g.Type = GroupType.PersonalGroup) _
               .OrderBy(Function(g) g.Name)
#Enable Warning CA1304 ' Specify CultureInfo

        Dim relatedgroups As New List(Of ContextMenuItemViewModel)


        'Build the basic context Menu
        BuildContextMenu(source)

        For Each g In groups
            ' Unlike the group-contact menu, a searched contact is offered AddContactToGroup with
            ' the group as parameter, rather than copy or move.
            relatedgroups.Add(New ContextMenuItemViewModel With {.DisplayName = g.Name, .Command = AddContactToGroup, .CommandParameter = g})
        Next

        _contextMenuItems.Add(New ContextMenuItemViewModel With {.DisplayName = LocalizedResources.LocalizedStrings._AddToContactsList, .SubMenu = relatedgroups})

        AddFinalContextMenuItems()

        Return _contextMenuItems.Count > 0
    End Function


    ''' <summary>
    ''' Build the base context menu for this contact
    ''' </summary>
    ''' <param name="source">Location where the context menu was called from</param>
    Public Sub BuildContextMenu(source As ContextMenuSource)

        ' A new view source and a new collection are created on each call, so entries from any
        ' earlier menu are dropped rather than duplicated.
        Me._cvsContextMenuItems = New CollectionViewSource()


        Me._contextMenuItems = New ObservableCollection(Of ContextMenuItemViewModel)()

        ' Each endpoint becomes its own call entry, labelled with a friendly form of its URI and
        ' passing the underlying Lync endpoint to StartEndpointCall.
        For Each cep In Endpoints
            _contextMenuItems.Add(New ContextMenuItemViewModel With {.DisplayName = LyncHelpers.ConvertEndpointUriToFriendlyUri(cep),
                .Command = StartEndpointCall,
                .CommandParameter = cep.ContactEndpoint,
                .IconType = LyncHelpers.GetEndpointIconType(cep)})
        Next

        _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = StartIM, .DisplayName = LocalizedResources.LocalizedStrings._IM, .IconType = ContextMenuIcons.ContactOther_StartIM})
        _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = StartVideo, .DisplayName = LocalizedResources.LocalizedStrings._StartVideo, .IconType = ContextMenuIcons.ContactOther_StartVideo})
        ' A Nothing entry is inserted between the call, IM and video entries and the email and
        ' calendar entries.
        _contextMenuItems.Add(Nothing)
        _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = SendEmail, .DisplayName = LocalizedResources.LocalizedStrings._SendEmail, .IconType = ContextMenuIcons.ContactOther_SendEmail})
        ' Exactly one callback-reminder entry is added. The conversation-history source uses the
        ' history variant of the command, and every other source uses the standard one.
        If source <> ContextMenuSource.ConversationHistory Then
            _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = StartEmailCallBackReminder, .DisplayName = LocalizedResources.LocalizedStrings._SendEmaillCallBackReminder, .IconType = ContextMenuIcons.ContactOther_SendEmailCallback})
        ElseIf source = ContextMenuSource.ConversationHistory Then
            _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = StartHistoryEmailCallBackReminder, .DisplayName = LocalizedResources.LocalizedStrings._SendEmaillCallBackReminder, .IconType = ContextMenuIcons.ContactOther_SendEmailCallback})
        End If
        _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = OpenOutlookCalendar, .DisplayName = LocalizedResources.LocalizedStrings._OpenCalendar, .IconType = ContextMenuIcons.ContactOther_OpenCalendar})
        _contextMenuItems.Add(New ContextMenuItemViewModel With {.Command = PopoutContactDetails, .DisplayName = LocalizedResources.LocalizedStrings._OpenContactDetails, .IconType = ContextMenuIcons.ContactOther_OpenContactCard})

        If _contextMenuItems.Count > 0 Then
            ' A second Nothing entry goes before the favorites entry.
            _contextMenuItems.Add(Nothing)
        End If

        ' FirstOrDefault yields Nothing when the client has no favorites group, and
        ' CanAddContactToGroupExecute then decides whether the entry appears.
        Dim favoritesgroup = _mvm.client.ContactManager.Groups.FirstOrDefault(Function(g) g.Type = GroupType.FavoritesGroup)
        If CanAddContactToGroupExecute(favoritesgroup) Then
            _contextMenuItems.Add(New ContextMenuItemViewModel With {.DisplayName = LocalizedResources.LocalizedStrings._AddToFavorites, .Command = AddContactToGroup, .CommandParameter = favoritesgroup})
        End If

        ' The new collection becomes the view source's data only after all base entries are in
        ' place; later additions by the callers go into the same collection.
        CvsContextMenuItems.Source = _contextMenuItems


    End Sub


    Private Sub AddFinalContextMenuItems()
        ' This entry is checkable and has no command, and unlike the other entries it is built
        ' with this contact view model passed to its constructor.
        _contextMenuItems.Add(New ContextMenuItemViewModel(Me) With {.DisplayName = LocalizedResources.LocalizedStrings._TagForStatusChangeAlerts, .IsCheckable = True})

    End Sub
#End Region

    ''' <summary>
    ''' For an already resolved Lync contact, the contact task is a completed task wrapping it.
    ''' Property loading starts at once and cannot be cancelled.
    ''' </summary>
    Public Sub New(pContact As Contact, ByRef mainviewmodel As MainViewModel)
        _mvm = mainviewmodel
        ' Chaining is set up before LyncContact is assigned, so dependent properties are notified
        ' from the first assignment onward.
        SetupPropertyChaining()
        LyncContact = pContact
        _LyncContactInitialization = Task.FromResult(pContact)
        _LyncPropertyInitialization = InitializeContactViewModel(pContact, CancellationToken.None)
    End Sub

    ''' <summary>
    ''' An external contact only stores its data here; chaining and Lync resolution wait for
    ''' InitializeLyncContactAndPropertiesFromContactExternal.
    ''' </summary>
    Public Sub New(pContact As TalsaRen.Model.ContactExternal, ByRef mainviewmodel As MainViewModel)
        _mvm = mainviewmodel
        ContactExternal = pContact
    End Sub

    ''' <summary>
    ''' The string is cached as the display name so the contact shows a label before the lookup
    ''' finishes. The same string is then treated as a URI to resolve.
    ''' </summary>
    Public Sub New(pContact As String, ByRef mainviewmodel As MainViewModel)
        _mvm = mainviewmodel
        SetupPropertyChaining()
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(ContactInformationType.DisplayName, pContact)
        InitializeCVM(pContact, CancellationToken.None)
    End Sub

    Private Sub InitializeCVM(uri As String, token As CancellationToken)
        ' Property loading is given the contact-lookup task itself, so it depends on the lookup
        ' rather than on an already resolved contact.
        _LyncContactInitialization = GetLyncContact(uri, token)
        _LyncPropertyInitialization = InitializeContactViewModel(_LyncContactInitialization, token)
    End Sub

    Public Sub InitializeLyncContactAndPropertiesFromContactExternal(token As CancellationToken)
        logger.Trace($"Enter: {NameOf(InitializeLyncContactAndPropertiesFromContactExternal)}; {NameOf(ContactViewModelInitialized)}: {ContactViewModelInitialized}" & $" {NameOf(ContactExternal)} null: {ContactExternal Is Nothing}")
        ' Runs only for contacts built from external data and only while the view model is not yet
        ' initialized, using the external SIP address as the URI.
        If ContactExternal IsNot Nothing AndAlso Not ContactViewModelInitialized Then
            SetupPropertyChaining()
            InitializeCVM(ContactExternal.LyncSipAddress, token)
        End If
    End Sub

    Friend Sub ResetContactExternalInitialization()
        ' Handlers are removed while LyncContact still refers to the contact they were attached
        ' to; after it is set to Nothing they could no longer be detached.
        If LyncContact IsNot Nothing Then
            RemoveEventHandlers()
            LyncContact = Nothing
        End If
    End Sub

    Private Sub SetupPropertyChaining()
        ' The chain manager watches this object's property changes, and its default call re-raises
        ' PropertyChanged for each dependent property when a property it depends on changes.
        myNotificationChainManager.Observe(Me)
        myNotificationChainManager.AddDefaultCall(Sub(sender, notifyingProperty, dependentProperty) RaisePropertyChanged(dependentProperty))
    End Sub

    Private Sub AddEventHandlers()
        ' Removing first keeps a second call from subscribing twice, since removing a handler that
        ' is not attached does nothing.
        RemoveThisContactsEventHandlers()
        ' The main view model's custom-text event is subscribed even when there is no Lync contact
        ' yet.
        AddHandler _mvm.CustomContactTextChanged, AddressOf RefreshConfigurableContact
        If LyncContact IsNot Nothing Then
            AddHandler LyncContact.SettingChanged, AddressOf ContactSettingChanged
            AddHandler LyncContact.ContactInformationChanged, AddressOf OnInformationChanged
        End If
    End Sub

    Friend Sub RemoveEventHandlers()
        ' Also detaches handlers on related contacts, which the add path above never attaches.
        RemoveThisContactsEventHandlers()
        RemoveRelatedContactsEventHandlers()
    End Sub

    Private Sub RemoveThisContactsEventHandlers()
        RemoveHandler _mvm.CustomContactTextChanged, AddressOf RefreshConfigurableContact
        ' The Lync handlers can only be detached when a contact is present; the main view model
        ' handler is removed in either case.
        If LyncContact IsNot Nothing Then
            RemoveHandler LyncContact.ContactInformationChanged, AddressOf OnInformationChanged
            RemoveHandler LyncContact.SettingChanged, AddressOf ContactSettingChanged
        End If
    End Sub

#Enable Warning CA1063 ' Implement IDisposable Correctly
#Enable Warning IDE0079 ' Remove unnecessary suppression
End Class
