' Handles the events raised by the Lync client, its conversation managers, delegator lines and
' contact groups, and keeps the main view model's conversation and group lists in step with them.
' Conversation events are moved onto the WPF dispatcher. A new conversation is wrapped once in a
' ConversationViewModel, added to the immutable _conversations list and sorted into IncomingCalls,
' CurrentCalls or HoldingCalls by the state GetCallStateForConversation derives. Removal unhooks
' the same three handlers before FinishRemoveConversation drops it from every list, and each
' delegator line attaches these handlers to its own conversation manager. It also parses layout
' placeholders from settings, and builds, refreshes and saves the embedded contact and
' conversation detail panels.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Threading
Imports TalsaRen.BulkSearch
Imports TalsaRen.DAL
Imports TalsaRen.Interfaces
Imports TalsaRen.Model
Imports AttendantPro.AttendantCallRouting
Imports AttendantPro.Collections
Imports AttendantPro.LocalizedResources
Imports AttendantPro.MasterDataEditor.ViewModels
Imports AttendantPro.MasterDirectory
Imports AttendantPro.MasterDirectory.EWS
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Win32

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Chain Two - GROUPADDED"

    ''' <summary>
    ''' Runs on a thread-pool task, so the caller can await it without blocking the UI thread. The
    ''' task only compares counts: it resets the error flag when more filtered contacts exist than
    ''' master load records.
    ''' </summary>
    Private Function AddExternalContactsToSearchList(filteredlistofcontacts As IEnumerable(Of ContactExternal)) As Task

        Return Task.Run(Async Function()

                                      'set critical error reporting limit
                                      If FabricLoadRecords.Count > 0 AndAlso filteredlistofcontacts.Count > 0 AndAlso
                                      filteredlistofcontacts.Count > FabricLoadRecords.Count Then
                                          LogEvent("FabricLoadError",
                                                "DeltaSearch" &
                                                ": Master List Count=" & FabricLoadRecords.Count & " no longer matches search list (" & filteredlistofcontacts.Count &
                                                " toregister). Error Reporting Limit Reset.", NLog.LogLevel.Error)
                                          EwsErrorLimitExceeded = False
                                      End If

                                  End Function)
    End Function
#End Region

#Region "Customer Detail Panels Changes"

    ''' <summary>
    ''' Builds the button list from the ConfigurableContactLayout_ButtonList setting. It returns
    ''' True and replaces the stored template only when the parsed list differs from the current
    ''' template.
    ''' </summary>
    Private Function ParseConfigurableContactLayoutButtons() As Boolean
        'parse list of buttons or use Template 

        Dim matches As MatchCollection = Nothing
        Dim lBtns As List(Of ConfigurableContactLayoutButtonTypes)
        Dim changed As Boolean

        If My.Settings.ConfigurableContactLayout_ButtonList IsNot Nothing Then
            ' The enum names joined by | form a regex alternation, so only placeholders whose text
            ' is an enum name are matched. Text between braces that is not an enum name is
            ' ignored.
            Dim buttonNames As String = String.Join("|", [Enum].GetNames(GetType(ConfigurableContactLayoutButtonTypes)))
            ' If the enum has no names, any word in braces matches. TryParse below still drops any
            ' word that is not an enum value.
            If String.IsNullOrWhiteSpace(buttonNames) Then buttonNames = "\w+"
            'search for {Name} {PhoneNumber} {Department} {Title} {Company}
            matches = Regex.Matches(My.Settings.ConfigurableContactLayout_ButtonList,
                                    $"\{{(?<prop>{buttonNames})\}}")
        End If

        ' A Nothing setting leaves matches as Nothing, and the null-propagated comparison is then
        ' not True. That case and a setting with no placeholders both give lBtns = Nothing.
        If matches?.Count > 0 Then
            lBtns = New List(Of ConfigurableContactLayoutButtonTypes)
            For Each m As Match In matches
                Dim param As ConfigurableContactLayoutButtonTypes
                If [Enum].TryParse(Of ConfigurableContactLayoutButtonTypes)(m.Groups?("prop")?.Value, param) Then
                    lBtns.Add(param)
                End If
            Next
        Else
            lBtns = Nothing
        End If


        'set changed flag accordingly 
        changed = (lBtns IsNot Nothing OrElse ConfigurableContactLayoutButtonListTemplate IsNot Nothing)

        'check if an existing button list is different than the template 
        'if not - change. If the same - don't change
        If lBtns IsNot Nothing AndAlso ConfigurableContactLayoutButtonListTemplate IsNot Nothing Then
            ' Order matters. If the setting "{Name}{Title}" parses to the same two values that the
            ' template already holds in that order, changed is False. "{Title}{Name}" gives True
            ' and replaces the template.
            changed = (Not lBtns.SequenceEqual(ConfigurableContactLayoutButtonListTemplate))
        End If


        If changed Then _ConfigurableContactLayoutButtonListTemplate = lBtns
        Return changed

    End Function
    ''' <summary>
    ''' Stores the raw line in the template together with the field names found in it. Known fields
    ''' become KnownFieldList, and {_...} fields become UnknownFieldList.
    ''' </summary>
    Private Sub ConfigureCustomContactLayoutTemplate(parsestring As String, cclt As ConfigurableContactLayoutTextLineTemplate)
        cclt.TextLine = parsestring

        Dim fields = ParseCustomContactLayoutFields(parsestring)
        cclt.KnownFieldList = fields.Item1
        cclt.UnknownFieldList = fields.Item2
    End Sub
    ''' <summary>
    ''' Returns two lists in the order the fields appear, and duplicates are kept. Example:
    ''' "{DisplayName} ({_Extension})" gives known ["DisplayName"] when DisplayName is in the
    ''' property list, and unknown ["Extension"].
    ''' </summary>
    Private Function ParseCustomContactLayoutFields(parsestring As String) As (IEnumerable(Of String), IEnumerable(Of String))
        ' This string is placed inside a regex group as an alternation of property names. When it
        ' is blank, no known fields are collected at all.
        Dim listofobjectpropertiesinstring As String = GetListOfObjectProperties
        Dim knownfields As New List(Of String)
        Dim unknownfields As New List(Of String)

        'parse known fields first
        If Not String.IsNullOrWhiteSpace(listofobjectpropertiesinstring) Then
            Dim matches =
               Regex.Matches(parsestring,
                             $"\{{(?<prop>{listofobjectpropertiesinstring})\}}")
            For Each m As Match In matches
                knownfields.Add(m.Groups("prop").Value)
            Next
        End If


        'now find unknown fields preceded by _ 
        Dim unknownPattern = "\{_(?<prop>[^\{\}]+)\}"
        ' Matches an underscore right after the opening brace, then one or more characters that
        ' are not braces. The underscore itself is left out of the captured name.
        Dim umatches = Regex.Matches(parsestring, unknownPattern)
        For Each m As Match In umatches
            unknownfields.Add(m.Groups("prop").Value)
        Next

        Return (knownfields, unknownfields)
    End Function
#End Region

#Region "CERTIFICATION Hat"
    ' Another version's handler for its certification services (_lccertificationservice,
    ' _adcertificationservice and the counts it shows); this program has none, so it stays out.
#If CertificationServices Then

    ''' <summary>
    ''' Handles all Property Changed Events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            Application.Current.Dispatcher.Invoke(
                Sub()
                    UCCertificationCount = _lccertificationservice.Credentials.Count
                    ADCertificationCount = _adcertificationservice.Credentials.Count

                    UCCertificationInfo = GetLyncCertCounts()
                    ADCertificationInfo = GetADCertCounts()

                End Sub)

        Catch ex As Exception
            logger.Error(ex, $"{NameOf(MyPropertyChanged)}")
        End Try

    End Sub
#End If

#End Region

#Region "Handle Conversation Events"
    ''' <summary>
    ''' Unchecks consult transfer only on conversations in the holding list.
    ''' ClearConsultTransfers_AllCalls does the same for every tracked conversation.
    ''' </summary>
    Public Sub ClearConsultTransfers_HoldingCalls()
        For Each cvm As ConversationViewModel In HoldingCallsSafeList
            If cvm.ConsultTransferIsChecked Then
                cvm.ConsultTransferIsChecked = False
            End If
        Next
    End Sub
    Public Sub ClearConsultTransfers_AllCalls()
        For Each cvm As ConversationViewModel In _conversations
            If cvm.ConsultTransferIsChecked Then
                cvm.ConsultTransferIsChecked = False
            End If
        Next
    End Sub

#End Region

#Region "New Client Events"

    ''' <summary>
    ''' Invoke passes e.NewState as the lambda's argument, so RefreshApp receives the new client
    ''' state on the UI thread.
    ''' </summary>
    Private Sub Client_StateChanged(sender As Object, e As ClientStateChangedEventArgs)
        Application.Current.Dispatcher.Invoke(
            Sub(cs As ClientState)
                RefreshApp(cs)
            End Sub, e.NewState)
    End Sub

    Private Sub Client_ClientDisconnected(sender As Object, e As System.EventArgs)

    End Sub

#End Region

#Region "ConversationManager Events"
    ''' <summary>
    ''' The timestamp is logged before moving to the dispatcher, so it records when the event
    ''' arrived rather than when it was handled.
    ''' </summary>
    Private Sub ConversationManager_ConversationAdded(sender As Object, e As ConversationManagerEventArgs)
        LogEvent($"****{NameOf(ConversationManager_ConversationAdded)}****",
                 Date.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff"))

        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim swtotal = Stopwatch.StartNew
                                                  ' CreateConversationAndRegisterEvents returns the
                                                  ' existing view model if this conversation is
                                                  ' already tracked, so a repeated event does not add
                                                  ' a second entry.
                                                  Dim cvm = CreateConversationAndRegisterEvents(e.Conversation)
                                                  swtotal.Stop()
                                                  logger.Trace($"Time spent in ConversationManager_ConversationAdded {swtotal.ElapsedMilliseconds}")

                                              End Sub)


    End Sub

    ''' <summary>
    ''' Runs on the dispatcher so the lists bound to the UI change on the UI thread. The keypad mode
    ''' is recomputed afterwards, once the conversation is gone.
    ''' </summary>
    Private Sub ConversationManager_ConversationRemoved(sender As Object, e As ConversationManagerEventArgs)
        Try
            Application.Current.Dispatcher.Invoke(
                Sub()
                    ' _conversations is immutable, so FinishRemoveConversation replacing it does
                    ' not disturb this enumeration. Exit For stops the loop after the first match.
                    For Each cvm As ConversationViewModel In _conversations

                        If cvm.LyncConversation.Equals(e.Conversation) Then

                            ' Detaches exactly the three handlers attached in
                            ' CreateConversationAndRegisterEvents, so a removed view model no
                            ' longer raises into this class.
                            RemoveHandler cvm.PropertyChanged, AddressOf UpdateConversationStatus
                            RemoveHandler cvm.TransferModeChanged, AddressOf TransferModeChanged
                            RemoveHandler cvm.ViewStatusChanged, AddressOf Conversation_ViewStatusChanged

                            cvm.MarkedForRemoval = True

                            FinishRemoveConversation(cvm)
                            Exit For
                        End If

                    Next
                End Sub)
            Application.Current.Dispatcher.Invoke(Sub()
                                                      SetKeypadMode()
                                                  End Sub)


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Removes the conversation only when it is both marked and allowed to be removed. Otherwise it
    ''' stays in every list with the mark set, and only the keypad views are refreshed, so a later
    ''' call can complete the removal.
    ''' </summary>
    Public Sub FinishRemoveConversation(conv As ConversationViewModel)
        If conv IsNot Nothing Then
            If conv.MarkedForRemoval AndAlso conv.AllowedToBeRemoved Then
                logger.Trace("Removing conversation from lists")
                ' Remove returns a new immutable collection, so the result must be assigned back.
                ' Otherwise the conversation would remain tracked.
                _conversations = _conversations.Remove(conv)
                conv.DisposeTimers()

                IncomingCalls.Remove(conv)
                HoldingCalls.Remove(conv)
                CurrentCalls.Remove(conv)
            End If
            RefreshConversationViews()
        End If
    End Sub

    ''' <summary>
    ''' Must run on the UI thread, as its callers do. The nested Dispatcher.Invoke then runs inline
    ''' and captures whether the main window was active when the call arrived.
    ''' </summary>
    Private Function CreateConversationAndRegisterEvents(conv As Conversation) As ConversationViewModel
        Dim swtop = StopwatchWrapper.StartNew(logger)

        Dim bmainwindowactive = Application.Current.Dispatcher.Invoke(Function() Application.Current.MainWindow.IsActive)

        ' Matching on the underlying Lync conversation keeps one view model per conversation. An
        ' existing one is returned without registering its handlers again.
        Dim cvm = _conversations.Where(Function(c) c.LyncConversation.Equals(conv)).FirstOrDefault

        If cvm Is Nothing Then

            cvm = New ConversationViewModel(conv, client, Me)
            cvm.mainWindowActiveOnIncomingCall = bmainwindowactive

            _conversations = _conversations.Add(cvm)

            ' Sorts the new conversation into the incoming, current or holding list before its
            ' handlers are attached, so the first placement does not depend on a property-change
            ' event.
            RefreshSingleConversation(cvm)
            Dim swrestOfCreate = StopwatchWrapper.StartNew(logger)

            LogEvent(NameOf(CreateConversationAndRegisterEvents), $"Conversation Count {_conversations?.Count}")

            AddHandler cvm.PropertyChanged, AddressOf UpdateConversationStatus
            AddHandler cvm.ViewStatusChanged, AddressOf Conversation_ViewStatusChanged
            AddHandler cvm.TransferModeChanged, AddressOf TransferModeChanged

            cvm.SetConversationState()
            swrestOfCreate.Stop()
            logger.Trace($"Time spent in swrestOfCreate {swrestOfCreate.ElapsedMilliseconds}")
        End If

        swtop.Stop()
        logger.Trace($"Time spent in CreateConversationAndRegisterEvents {swtop.ElapsedMilliseconds}")

        Return cvm
    End Function

#End Region

#Region "New Group Events"
    ''' <summary>
    ''' Wraps the new delegator line, adds it to the list and subscribes to its conversation
    ''' manager. This way calls on that line go through the same add and remove handlers as the
    ''' user's own calls.
    ''' </summary>
    Private Sub Client_DelegatorClientAdded(sender As Object, e As DelegatorClientCollectionEventArgs)

        Try
            ' The selected manager is captured before the list changes. If the selection is empty
            ' afterwards, the earlier one is put back, or the default line is chosen when there
            ' was none.
            Dim selectedmgr As ConversationManager = SelectedDG

            Dim dg = New DelegatorClientViewModel(e.DelegatorClient, Me)
            _delegatorclientlist.Add(dg)
            ' The delegate choosers in the title bar name the line once its contact is known.
            dg.Initialization.ContinueWith(Sub(t) RaisePropertyChanged(NameOf(DelegatorClientList_String)))

            AddHandler e.DelegatorClient.ConversationManager.ConversationAdded, AddressOf ConversationManager_ConversationAdded

            AddHandler e.DelegatorClient.ConversationManager.ConversationRemoved, AddressOf ConversationManager_ConversationRemoved

            If SelectedDG Is Nothing Then
                If selectedmgr IsNot Nothing Then
                    SelectedDG = selectedmgr
                Else
                    SetDefaultDelegateClient()
                End If

            End If

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Removes the matching line, unsubscribes from its manager and repairs the selection. The
    ''' earlier selection is restored only if it does not belong to the removed line.
    ''' </summary>
    Private Sub Client_DelegatorClientRemoved(sender As Object, e As DelegatorClientCollectionEventArgs)

        Try
            Dim selectedmgr As ConversationManager = SelectedDG

            For Each dg As DelegatorClientViewModel In _delegatorclientlist
                If dg._delegatorClient.Equals(e.DelegatorClient) Then
                    ' Exit For right after the removal ends the enumeration before the changed
                    ' list would be read again.
                    _delegatorclientlist.Remove(dg)
                    Exit For
                End If
            Next

            RemoveHandler e.DelegatorClient.ConversationManager.ConversationAdded,
                AddressOf ConversationManager_ConversationAdded
            RemoveHandler e.DelegatorClient.ConversationManager.ConversationRemoved,
                AddressOf ConversationManager_ConversationRemoved

            If SelectedDG Is Nothing Then
                If selectedmgr IsNot Nothing AndAlso Not selectedmgr.Equals(e.DelegatorClient.ConversationManager) Then
                    SelectedDG = selectedmgr
                Else
                    SetDefaultDelegateClient()
                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "ContactManager Events"
    ''' <summary>
    ''' Lync group events are marshalled to the UI thread. The single group is wrapped in an array
    ''' so it can use the same list-based AddGroups and RemoveGroups as saved searches.
    ''' </summary>
    Private Sub ContactManager_GroupAdded(sender As Object, e As GroupCollectionChangedEventArgs)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  AddGroups({e.Group})
                                              End Sub)

    End Sub
    Private Sub ContactManager_GroupRemoved(sender As Object, e As GroupCollectionChangedEventArgs)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  RemoveGroups({e.Group})
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the thread that changes the saved-search collection. Old items are removed before
    ''' new ones are added, so a replace swaps the wrapper.
    ''' </summary>
    Private Sub SavedSearchListChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.OldItems?.Count > 0 Then
            RemoveGroups(e.OldItems)
        End If
        If e.NewItems?.Count > 0 Then
            AddGroups(e.NewItems)

        End If
    End Sub

    ''' <summary>
    ''' Wrappers are found by reference to their Lync group and collected first, then removed. If
    ''' the selected group survives, it is set again afterwards.
    ''' </summary>
    Private Sub RemoveGroups(groupstoremove As IList)
        Dim previousgroup = Me.SelectedGroup
        Dim parentlist As New List(Of ContactGroupBase)

        For Each g In groupstoremove
            Dim parent = _contactgroups.FirstOrDefault(Function(cg) cg.LyncContactGroup Is g)
            If parent IsNot Nothing Then parentlist.Add(parent)
        Next
        For Each parent In parentlist
            _contactgroups.Remove(parent)
        Next
        If (Not parentlist.Contains(previousgroup)) Then SelectedGroup = previousgroup


    End Sub

    ''' <summary>
    ''' Groups that are already wrapped are skipped. Only the exact types CustomGroup and
    ''' LyncShortcut_ShortcutMenu are wrapped, so any other type is ignored.
    ''' </summary>
    Private Sub AddGroups(groupstoadd As IList)
        Dim previousgroup = Me.SelectedGroup
        Dim cg As ContactGroupBase = Nothing

        For Each group In groupstoadd
            If _contactgroups.Where(Function(c) c.LyncContactGroup Is group).Count = 0 Then
                cg = Nothing
                Dim gt = group.GetType
                If gt = GetType(Microsoft.Lync.Model.Group.CustomGroup) Then
                    Dim grp = CType(group, Microsoft.Lync.Model.Group.Group)
                    cg = New LyncContactGroup(grp, Me)
                ElseIf gt = GetType(LyncShortcut_ShortcutMenu) Then
                    Dim menu = CType(group, LyncShortcut_ShortcutMenu)
                    cg = New SavedSearchContactGroup(menu, Me)

                End If


                If cg IsNot Nothing Then _contactgroups.Add(cg)
            End If
        Next
        ' cg holds the wrapper made for the last group not yet present. If that group's type is
        ' unsupported, cg is Nothing and the selection is left as it is.
        If cg IsNot Nothing Then
            ' A group created through the add-group command is selected at once and opened for
            ' renaming. Otherwise the earlier selection is restored.
            If AddingNewGroup Then
                cg.IsRenaming = True
                SelectedGroup = cg
            Else
                SelectedGroup = previousgroup

            End If
        End If

    End Sub
#End Region

#Region "Detail Panel Elements"
    ''' <summary>
    ''' A transfer-mode change on any conversation recomputes the keypad mode on the UI thread and
    ''' notifies bindings to TransferMode.
    ''' </summary>
    Private Sub TransferModeChanged(sender As ConversationViewModel, e As TransferModeChangedEventArgs)
        Application.Current.Dispatcher.Invoke(
            Sub()
                SetKeypadMode()
                RaisePropertyChanged("TransferMode")
            End Sub)
    End Sub

    Private Sub CallTimeCaptionChanged(CallTimeCaption As String)
        CurrentCallTimeCaption = CallTimeCaption
    End Sub

    Private Sub Conversation_ViewStatusChanged(cvm As ConversationViewModel, e As ConversationViewStatusChangedEventArgs)
        RefreshSingleConversation(cvm)
    End Sub

    Private Sub RefreshSingleConversation(cvm As ConversationViewModel)
        'lookup current state
        Application.Current.Dispatcher.Invoke(Sub()
                                                  CorrectlyShowConversationViewModel(cvm)
                                              End Sub)
    End Sub

    Private Sub RefreshConversationViews()
        Application.Current.Dispatcher.Invoke(AddressOf SetKeypadMode)
    End Sub


    ''' <summary>
    ''' Acts only when the derived state differs from the cached CurrentCallState. It then moves the
    ''' view model into the one list that matches the state, or out of all three.
    ''' </summary>
    Private Sub CorrectlyShowConversationViewModel(cvm As ConversationViewModel)

        Dim cs = GetCallStateForConversation(cvm)

        If cs <> cvm.CurrentCallState Then
            ' The Any check compares ConversationWrapper, so a view model is never added twice to
            ' the same list.
            If cs = CallState.Incoming AndAlso Not IncomingCalls.Any(Function(c) c.ConversationWrapper = cvm.ConversationWrapper) Then
                cvm.CurrentCallState = CallState.Incoming
                IncomingCalls.Add(cvm)
                CurrentCalls.Remove(cvm)
                HoldingCalls.Remove(cvm)
            End If
            If cs = CallState.Current AndAlso Not CurrentCalls.Any(Function(c) c.ConversationWrapper = cvm.ConversationWrapper) Then
                cvm.CurrentCallState = CallState.Current
                CurrentCalls.Add(cvm)
                HoldingCalls.Remove(cvm)
                IncomingCalls.Remove(cvm)
            End If
            If (cs = CallState.Holding) AndAlso Not HoldingCalls.Any(Function(c) c.ConversationWrapper = cvm.ConversationWrapper) Then
                cvm.CurrentCallState = CallState.Holding
                HoldingCalls.Add(cvm)
                CurrentCalls.Remove(cvm)
                IncomingCalls.Remove(cvm)
            End If
            ' Also covers the value that GetCallStateForConversation leaves when no rule matches.
            ' For example, AV state 2 for a delegate call with a routing rule removes it from all
            ' three lists and marks it Invalid.
            If cs = 0 Then
                cvm.CurrentCallState = CallState.Invalid
                HoldingCalls.Remove(cvm)
                CurrentCalls.Remove(cvm)
                IncomingCalls.Remove(cvm)
            End If
        End If

    End Sub

    ''' <summary>
    ''' When one of the seven modes is switched on, every other conversation's transfer state is
    ''' reset to None, so only one conversation is in a mode at a time. Switching a mode off changes
    ''' nothing.
    ''' </summary>
    Private Sub UpdateConversationStatus(sender As Object, e As PropertyChangedEventArgs)
        Try

            Dim conv As ConversationViewModel = CType(sender, ConversationViewModel)
            If ((e.PropertyName = NameOf(conv.TransferIsChecked) AndAlso conv.TransferIsChecked) OrElse
                (e.PropertyName = NameOf(conv.ConsultTransferIsChecked) AndAlso conv.ConsultTransferIsChecked) OrElse
                (e.PropertyName = NameOf(conv.SafeTransferIsChecked) AndAlso conv.SafeTransferIsChecked) OrElse
                (e.PropertyName = NameOf(conv.AddParticipantIsChecked) AndAlso conv.AddParticipantIsChecked) OrElse
                (e.PropertyName = NameOf(conv.ParkForIndividualIsChecked) AndAlso conv.ParkForIndividualIsChecked) OrElse
                (e.PropertyName = NameOf(conv.ParkForGroupIsChecked) AndAlso conv.ParkForGroupIsChecked) OrElse
                (e.PropertyName = NameOf(conv.IMConsultTransferIsChecked) AndAlso conv.IMConsultTransferIsChecked)) Then
                For Each c As ConversationViewModel In _conversations
                    If Not c.Equals(conv) Then
                        c.ConversationTransferState = ConversationTransferStateEnum.None
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Function GetCallStateForConversation(CVM As ConversationViewModel) As CallState
        ' The rules for one conversation are:
        '
        ' ** determine the state based on modality state
        ' **  If not set, then Invalid
        ' ** otherwise...
        '     - if AVmodality State is 5 - it is answered
        '     - if AVmodality State is 7, or Conv State is 2, it is held
        '     - if the AvModality state is 1, it is current
        '     - AVModality state is 2 or 4, it may be ringing Or held, so use the CallRoutingRule
        '       -- if Call Routing Rule is Nothing, it's ringing

        'the cvm.retreive Is checked is needed because if the avmodality is 0, we can't tell if it is held, or set to 0 because it was retrieved
        'and the transfer of the held call from one line to another is underway

        logger.Trace($"{NameOf(GetCallStateForConversation)}: AVModalityState={CVM.AVModality.State}, LyncConversationState={CVM.LyncConversation.State}, {NameOf(CVM.CallParkOrbit)}={CVM.CallParkOrbit}, {NameOf(CVM.KeepOpen)}={CVM.KeepOpen}")

        Dim modalitycallstate As CallState

        ' A conversation is evaluated only if something marks it as live. This can be a non-zero
        ' AV state, conversation state 2, a park orbit, or KeepOpen; any other conversation is
        ' Invalid.
        If CVM.AVModality.State <> 0 OrElse
           CVM.LyncConversation.State = 2 OrElse
           CVM.CallParkOrbit IsNot Nothing OrElse
           CVM.KeepOpen Then

            ' The branch order sets the priority. AV state 5 wins over KeepOpen, KeepOpen over
            ' holding, and RetrieveIsChecked forces Holding even when AV state is 0 during a
            ' retrieve.
            If CVM.AVModality.State = 5 Then
                modalitycallstate = CallState.Current
            ElseIf CVM.KeepOpen Then
                modalitycallstate = CVM.KeepOpenCallState
            ElseIf CVM.AVModality.State = 7 OrElse CVM.LyncConversation.State = 2 OrElse (CVM.AVModality.State = 0 AndAlso CVM.CallParkOrbit IsNot Nothing) Then
                modalitycallstate = CallState.Holding
            ElseIf CVM.RetrieveIsChecked Then
                modalitycallstate = CallState.Holding
            ElseIf CVM.AVModality.State = 1 Then
                modalitycallstate = CallState.Current
            ElseIf CVM.AVModality.State = 2 OrElse CVM.AVModality.State = 4 Then
                'can be ringing or held (e.g. parked or tranfer)

                If CVM.MainParticipant IsNot Nothing Then
                    ' Side effect: refreshes the shared LookupURL from the BaseLookupURL setting.
                    ' It fills in the {phoneno}, {displayname} and {rgsname} placeholders, and it
                    ' is set to empty when the other party has no number.
                    Dim phoneno = CVM.OtherPartyPhoneNumber
                    If Not String.IsNullOrEmpty(phoneno) Then
                        Dim burl As String = My.Settings.BaseLookupURL
                        Dim dic As New Dictionary(Of String, String) From {{"{phoneno}", phoneno},
                                                                    {"{displayname}", CVM?.MainParticipantDisplayName},
                                                                    {"{rgsname}", CVM?.RepresentedByContact?.DisplayName}}

                        LookupURL = HelperFunctions.ReplacePlaceholdersInString(burl, dic)
                    Else
                        LookupURL = String.Empty
                    End If
                End If
                ' Incoming is chosen unless the call has a routing rule and is represented by a
                ' delegate. In that case the variable keeps the default value of CallState, as it
                ' does for AV states not listed here.
                If CVM.MyCallRoutingRule Is Nothing OrElse CVM.RepresentedByType <> RepresentationEnum.Delegate Then
                    'this is rather confusing, but it's done for several reasons
                    'If call is represented by a not a delegate then my use of call routing rules to identify ringing when the state is 2 or 4
                    'is inappropriate, so we indicate that the call is ringing (so that = if RGS call is transferring and then 
                    'the person dials into it forcing ringing, it will display
                    '
                    'We also don't indicate ringing if the call is represented by a delegate and we are using the routing rule to determine
                    'ringing vs. holding. Once the call rings, the modality is set to 1, so it's ringing. If it remains in 2 or 4
                    'it can only be held if we are a delegate because we are transferring or parking the call.

                    modalitycallstate = CallState.Incoming
                End If
            End If

            Return modalitycallstate
        Else
            Return CallState.Invalid
        End If

    End Function

#End Region

#Region "Detail Panels"

    Public Property SelectedContactWrapper As ContactDetailsViewModel
        Get
            Return _selectedContactWrapper
        End Get
        Set(value As ContactDetailsViewModel)
            _selectedContactWrapper = value
            RaisePropertyChanged(NameOf(SelectedContactWrapper))
        End Set
    End Property

    Public Property SelectedConversationWrapper As ConversationDetailsViewModel
        Get
            Return _selectedConversationWrapper
        End Get
        Set(value As ConversationDetailsViewModel)
            _selectedConversationWrapper = value
            RaisePropertyChanged(NameOf(SelectedConversationWrapper))
        End Set
    End Property

    ''' <summary>
    ''' PreventPanelSaving is set while both panels are built, so any layout save they trigger
    ''' passes the flag. It is reset on both the success and the error path.
    ''' </summary>
    Private Sub LoadDetailPanels()
        Try
            logger.Trace($"{NameOf(LoadDetailPanels)}: Enter")
            PreventPanelSaving = True
            SelectedConversationWrapper = New ConversationDetailsViewModel(PanelMode.Embedded)
            SelectedConversationWrapper.SetupEmbeddedVm(MySelectedContactHistory, Me)
            SelectedContactWrapper = New ContactDetailsViewModel(PanelMode.Embedded)
            SelectedContactWrapper.SetupEmbeddedVm(SelectedContact_Global, Me)
            PreventPanelSaving = False
        Catch ex As Exception
            PreventPanelSaving = False
            logger.Error(ex, $"Error in: {NameOf(LoadDetailPanels)}")
        End Try
    End Sub

    ''' <summary>
    ''' Iterates over a snapshot, so items can be disposed and removed from the live list during the
    ''' loop.
    ''' </summary>
    Private Sub ClearConversationHistory()
        logger.Trace($"{NameOf(ClearConversationHistory)}: Enter")
        Dim historylist = ConversationHistoryList?.ToList
        If historylist IsNot Nothing Then
            For Each chvm As ConversationHistoryViewModel In historylist
                chvm.Dispose()
                ConversationHistoryList.Remove(chvm)
            Next
        End If
        MySelectedContactHistory = Nothing
    End Sub

    ''' <summary>
    ''' Each contact's event handlers are detached before the dictionary is emptied. Clear returns a
    ''' new collection, which is assigned back.
    ''' </summary>
    Private Sub ClearManagedContactList()
        logger.Trace($"{NameOf(ClearManagedContactList)}: Enter")
        For Each kvp As KeyValuePair(Of String, ContactViewModel) In ManagedContactList
            kvp.Value.RemoveEventHandlers()
        Next
        ManagedContactList = ManagedContactList.Clear()
    End Sub

    Private Sub ClearDetailPanels()
        logger.Trace($"{NameOf(ClearDetailPanels)}: Enter")
        SelectedContactWrapper?.Clear()
        SelectedConversationWrapper?.Clear()
        RefreshAllPanelViews()
    End Sub

    Public Sub RefreshAllPanelViews()
        logger.Trace($"{NameOf(RefreshAllPanelViews)}: Enter")
        RefreshConversationDetailViews()
        RefreshContactDetailViews()
    End Sub

    ''' <summary>
    ''' Refreshing the panels is followed by saving the layout, which passes PreventPanelSaving to
    ''' SaveLayout.
    ''' </summary>
    Public Sub RefreshConversationDetailViews()
        logger.Trace($"{NameOf(RefreshConversationDetailViews)}: Enter")
        SelectedConversationWrapper?.RefreshViews()
        SaveConversationLayout()
    End Sub

    Public Sub RefreshContactDetailViews()
        logger.Trace($"{NameOf(RefreshContactDetailViews)}: Enter")
        SelectedContactWrapper?.RefreshViews()
        SaveContactDetailsLayout()
    End Sub

    ''' <summary>
    ''' The three contact panel types save the contact details layout. Any other type, Nothing
    ''' included, saves the conversation layout.
    ''' </summary>
    Public Sub SaveDetailPanelLayouts(_type As Type)
        logger.Trace($"{NameOf(SaveDetailPanelLayouts)}: Enter")
        If _type = GetType(CompanyInfoContact) OrElse _type = GetType(RelatedPeopleContact) OrElse _type = GetType(ContactCalendar) Then
            SaveContactDetailsLayout()
        Else
            SaveConversationLayout()
        End If
    End Sub

    Public Sub SaveConversationLayout()
        SelectedConversationWrapper?.SaveLayout(PreventPanelSaving)
    End Sub

    Public Sub SaveContactDetailsLayout()
        SelectedContactWrapper?.SaveLayout(PreventPanelSaving)
    End Sub

#End Region

End Class
