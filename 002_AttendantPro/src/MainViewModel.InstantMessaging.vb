' Keeps the main view model's shared state in step with the Lync client: the conversation history
' list, the contact group list, contact searches, conversations in transfer or IM consult state,
' and the conversation windows. Searches turn the client's callback-based BeginSearch into tasks
' through a TaskCompletionSource. Incoming IM text is matched against open IM consults by sender,
' and leading digits are parsed as a call number and an action. Window handling combines Win32
' calls with simulated keystrokes, which depend on the target window being brought to the
' foreground first. FillContactGroupsList must run before SelectDefaultContactGroup, which
' searches the list it builds.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports AttendantPro.ContactTypes
Imports Humanizer
Imports TalsaRen.Model
Imports System.Collections.ObjectModel
Imports System.Collections.Immutable
Imports MelteTro
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Group
Imports Microsoft.Lync.Model.Extensibility
Imports System.Windows.Input
Imports LocalizedResources

Partial Public NotInheritable Class MainViewModel
    Inherits MicroMvvm.ObservableObject

#Region "Properties and Fields"

    ''' <summary>
    ''' Adds the conversation history to the ConversationHistoryList ObservableCollection.
    ''' </summary>
    Public Sub AddConversationHistoryRecord(convHistory As ConversationHistoryViewModel)
        ' The whole body runs under convHistoryLock, so concurrent adds cannot both pass the
        ' capacity check. The lock is released on the normal path and again in the catch, so a
        ' failure does not leave it held.
        Try
            logger.Trace($"Enter method - {NameOf(AddConversationHistoryRecord)}")
            convHistoryLock.Wait()

            ' The test is for equality, so one slot is freed only when the list is exactly at the
            ' configured maximum. For example, with a maximum of 50 and 50 entries, one is removed
            ' and the new record brings the count back to 50.
            If ConversationHistoryList.Count = My.MySettings.Default.MaxConversationDetailsToShow Then
                ' Sorting newest-first and then taking the last element picks the record with the
                ' earliest CreatedDate. It is disposed before it leaves the collection.
                Dim ConvToRemove As ConversationHistoryViewModel = ConversationHistoryList.OrderByDescending(Function(c) c.CallDetail.CreatedDate).LastOrDefault
                ConvToRemove.Dispose()
                logger.Trace($"Conversation list exceeded settings max count of {My.MySettings.Default.MaxConversationDetailsToShow}, so removing one to make room.")
                ConversationHistoryList.Remove(ConvToRemove)
            End If

            ' Duplicates are found with Equals. A duplicate record is disposed instead of added,
            ' so the caller must not use convHistory after passing it in.
            If Not ConversationHistoryList.Any(Function(c) c.Equals(convHistory)) Then
                ConversationHistoryList.Add(convHistory)
            Else
                convHistory.Dispose()
            End If
            convHistoryLock.Release()
        Catch ex As Exception
            convHistoryLock.Release()
            logger.Error(ex, $"An error occurred while trying to add to the ConversationHistoryList. {convHistory}")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds _contactgroups from scratch in a fixed order: the client's contact groups, then one
    ''' group per saved search shortcut, then the optional transfer adviser group last.
    ''' </summary>
    Private Sub FillContactGroupsList()
        _contactgroups.Clear()

        For Each groupitem In client.ContactManager.Groups
            Dim lcg As New LyncContactGroup(groupitem, Me)
            _contactgroups.Add(lcg)
        Next

        For Each searchitem In ShortcutManager.Current.SavedSearchShortcutList
            Dim ss As New SavedSearchContactGroup(searchitem, Me)
            _contactgroups.Add(ss)
        Next

        If My.MySettings.Default.EnableTransferAdviser Then
            ' The interpolation yields the search string "_transferadviser:()".
            ' SelectDefaultContactGroup finds this group again by the "_transferadviser" marker in
            ' that string.
            Dim savedsearch As New SavedSearch() With {
                .SearchString = $"{"_transferadviser"}:()"
            }
            Dim lyncshortcut As New LyncShortcut_ShortcutMenu() With {
                .Action = savedsearch,
                .Name = " Transfer Adviser"
            }
            ' Unlike the saved search groups above, this one is built with True as its third
            ' argument.
            _contactgroups.Add(New SavedSearchContactGroup(lyncshortcut, Me, True))
        End If

    End Sub

    ''' <summary>
    ''' The configured DefaultContactGroup name is tried first. If it matches nothing and the
    ''' transfer adviser is enabled, the group whose search string holds the marker is used. If
    ''' neither is found, SelectedGroup keeps its current value.
    ''' </summary>
    Private Sub SelectDefaultContactGroup()
        Dim ctdefault As ContactGroupBase = _contactgroups.FirstOrDefault(Function(contactgroup) contactgroup.GroupName = My.MySettings.Default.DefaultContactGroup)
        If ctdefault Is Nothing AndAlso My.MySettings.Default.EnableTransferAdviser Then
            'check SavedSearches for the TransferAdviser
            ctdefault = _contactgroups.OfType(Of SavedSearchContactGroup).FirstOrDefault(Function(ss) ss.SearchString.IndexOf("_transferadviser") >= 0)
        End If
        If ctdefault IsNot Nothing Then
            SelectedGroup = ctdefault
        End If
    End Sub

    ''' <summary>
    ''' Task.Run with a function that returns a task gives back the inner search task. The token
    ''' only stops the work from starting; it is not passed to the client search.
    ''' </summary>
    Friend Function SearchForUnknownSourceContacts(searchterm As String, token As System.Threading.CancellationToken) As Task(Of List(Of ContactViewModel))
        Return Task.Run(
            Function()
                Return SearchPhoneNumber(searchterm)
            End Function, token)
    End Function

    Private Function SearchPhoneNumber(phonenumber As String) As System.Threading.Tasks.Task(Of List(Of ContactViewModel))
        logger.Trace("   SearchPhoneNumber:  {0}", phonenumber)

        Dim lc_Tsk_Completion_Source = New Tasks.TaskCompletionSource(Of List(Of ContactViewModel))()
        ' OnSearchComplete is expected to complete the TaskCompletionSource, so the returned task
        ' finishes only when the client invokes this callback. -1 sets every bit of the
        ' SearchFields value, and the search asks for at most 10 results.
        client.ContactManager.BeginSearch(phonenumber, SearchProviders.Default, CType(-1, SearchFields), CType(2, SearchOptions), 10, Sub(ar) OnSearchComplete(ar, lc_Tsk_Completion_Source), client.ContactManager)
        Return lc_Tsk_Completion_Source.Task
    End Function

    Public ReadOnly Property AdvancedSearch As Boolean
        Get
            ' The comparison is exact and case-sensitive; any other setting value means a
            ' non-advanced search.
            Return My.MySettings.Default.Search_SearchType = "Advanced"
        End Get
    End Property

    Friend Function SearchForContact_AdvancedV2(ByVal ls As ContactSearchAdvanced, canceltoken As System.Threading.CancellationToken, Optional skipCount As Int32 = 0, Optional toReturn As Int32 = 20) As Task(Of List(Of ContactViewModel))
        Dim lstr_SearchTerm = ls.SearchValue
        logger.Trace("Advanced Search: Begin   {0}", lstr_SearchTerm)
        Try
            ' The early exit needs a blank search value and both filter dictionaries present with
            ' only blank values. If SearchFilters or either dictionary is Nothing, the "= True"
            ' test fails and the search goes ahead.
            If String.IsNullOrEmpty(ls.SearchValue) AndAlso
                    ls.SearchFilters?.KnownSearchFilters?.Values.All(Function(st) String.IsNullOrEmpty(st)) = True AndAlso
                    ls.SearchFilters?.UnknownSearchFilters?.Values.All(Function(st) String.IsNullOrEmpty(st)) = True Then
                LogMVMToNLog("SearchTerm and PropertySearches all blank. Returning nothing.", NLog.LogLevel.Trace, LoggingHelper.LogSource.Sub)
                ' A blank search yields a completed task whose result is Nothing, not an empty
                ' list.
                Return Task.FromResult(Of List(Of ContactViewModel))(Nothing)
            End If

            ' Cancellation or failure inside this body is reported through the returned task
            ' rather than through the handlers below, which only see errors raised while setting
            ' it up.
            'usage:  search for contact name "LastName, FirstName" or Email = "EmailAddress" or PhoneNumberMobile is "Number" or ??...
            Return GenericSearchForContactAdvanced(ls, lstr_SearchTerm, canceltoken)
        Catch ae As AggregateException
            ' Each inner exception is logged on its own. Cancellations are logged at trace level
            ' and real errors at error level.
            For Each ex As Exception In ae.InnerExceptions
                If TypeOf ex Is OperationCanceledException Then
                    logger.Trace($"Advanced Search 4: Search Canceled - {lstr_SearchTerm}")
                Else
                    logger.Error(ex, $"Error: Advanced Search - {lstr_SearchTerm}")
                End If
            Next
            ' The catch paths return Nothing instead of a task, so callers have to check the
            ' returned value before awaiting it.
            Return Nothing
        Catch oc As OperationCanceledException
            logger.Trace($"Advanced Search 2: Search Canceled - {lstr_SearchTerm}")
            Return Nothing
        Catch ex As Exception
            logger.Error(ex, $"Error: Advanced Search - {lstr_SearchTerm}")
            Return Nothing
        End Try
    End Function
#End Region 'Wrappers around Client method

#Region "Conversations related"
    ''' <summary>
    ''' Maps each ConsultState to a predicate on the transfer state and returns the first matching
    ''' conversation in collection order. A state not listed leaves fc as Nothing, and the property
    ''' returns Nothing. For example, with conversations in states None, ConsultativeTransfer and
    ''' another transfer state, AnyTransferState returns the second and OtherThanConsult returns the
    ''' third.
    ''' </summary>
    Friend ReadOnly Property ConversationInTransferState(ByVal cs As ConsultState) As ConversationViewModel
        Get
            Dim fc As Func(Of ConversationViewModel, Boolean) = Nothing
            Select Case cs
                Case ConsultState.AnyTransferState
                    fc = Function(c) c.ConversationTransferState <> ConversationTransferStateEnum.None
                Case ConsultState.JustConsult
                    fc = Function(c) c.ConversationTransferState = ConversationTransferStateEnum.ConsultativeTransfer
                Case ConsultState.OtherThanConsult
                    fc = Function(c) c.ConversationTransferState <> ConversationTransferStateEnum.None _
                        AndAlso c.ConversationTransferState <> ConversationTransferStateEnum.ConsultativeTransfer
            End Select
            If fc IsNot Nothing Then
                Dim tmpconvs = _conversations.Where(fc)
                ' Count runs the filter once just for the log line, and FirstOrDefault runs it
                ' again.
                logger.Trace("Calls in Transfer Mode {0}: {1}", cs, tmpconvs.Count)
                Return tmpconvs.FirstOrDefault
            End If
            Return Nothing
        End Get
    End Property
    Friend ReadOnly Property CanAnswerCalls As Boolean
        Get
            ' True only when no conversation passes CanStartAnotherConversation.
            Return (_conversations?.Where(AddressOf CanStartAnotherConversation)?.Count = 0)
        End Get
    End Property
#End Region 'Conversations related


#Region "Instant Message related"

    Public ReadOnly Property Duration() As Duration
        Get
            ' The span is critical minus warning seconds. For example, a critical setting of 120
            ' and a warning of 90 give 30 seconds. A warning larger than the critical value makes
            ' the span negative, and the branch below clamps it to zero.
            Dim lspanDuration = TimeSpan.FromSeconds(My.MySettings.Default.HoldTimeAlertCriticalSeconds) - TimeSpan.FromSeconds(My.MySettings.Default.HoldTimeAlertWarningSeconds)
            If lspanDuration.Ticks < 0 Then
                logger.Warn("HoldWarningDuration", String.Format("The Hold Tolerance = {0}, Hold Warning = {1}. These are invalid values so setting the duration to 0.", My.MySettings.Default.HoldTimeAlertCriticalSeconds, My.MySettings.Default.HoldTimeAlertWarningSeconds))
                Return New Duration(TimeSpan.FromSeconds(0))
            Else
                Return New Duration(lspanDuration)
            End If
        End Get
    End Property

    Public Property RecordingDuration As Duration
        Get
            Return _recordingDuration
        End Get
        Set
            _recordingDuration = Value
            ' The change notification is raised on every set, even when the value is unchanged.
            RaisePropertyChanged(NameOf(RecordingDuration))
        End Set
    End Property

    ''' <summary>
    ''' Consult numbers are counted per contact SIP address: the next number is one more than the
    ''' highest already open to that address, or 1 if none is open. For example, open consults
    ''' numbered 1 and 3 lead to 4. If either argument is Nothing, no consult is set up and Nothing
    ''' is returned instead of a task.
    ''' </summary>
    Private Function StartIMConsult(lContactViewModel As ContactViewModel, convToTransfer As ConversationViewModel) As Task
        If lContactViewModel IsNot Nothing AndAlso convToTransfer IsNot Nothing Then
            Dim sipaddress = lContactViewModel.Uri
            Dim imconsultnum As Int32 = 1

            Dim tmpconvs = GetImConsultConvs(sipaddress)
            If tmpconvs IsNot Nothing AndAlso tmpconvs.Count > 0 Then
                imconsultnum = tmpconvs.Max(Function(c) c.IMConsultNumber) + 1
            End If
            convToTransfer.SetIMConsultProperties(lContactViewModel, TransferFailedType.IMConsult, imconsultnum)
            Return GenerateIMConsultMessage(sipaddress)
        Else
            Return Nothing
        End If
    End Function

    Private Function NotWhiteSpaceStringSelector(strings As IEnumerable(Of String)) As String
        ' Returns the first string that is not blank; String.Empty covers an empty sequence or one
        ' with only blank entries.
        Dim lstr = strings.FirstOrDefault(Function(s) Not String.IsNullOrWhiteSpace(s))
        If lstr IsNot Nothing Then
            Return lstr
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' This function returns if the message that came in is an IMConsolt and its updated message after replies are stripped
    ''' </summary>
    Friend Function HandleIMConsultTransferResponse(immodality As Microsoft.Lync.Model.Conversation.InstantMessageModality, messageText As String) As Tuple(Of Boolean, String)
        ' The tuple's Boolean says whether the text should still be treated as a message, and its
        ' string is what remains to show. Senders are matched to consults by reference on the
        ' Contact object.
        Dim lbIsIMConsult As Boolean = False
        Dim lstrAction As String = Nothing

        Dim lcontact As Contact = immodality.Participant?.Contact
        Dim lIMConsults = _conversations.Where(Function(c) c.IsImConsult AndAlso c.IMConsultContact Is lcontact)
        ' With no IM consult open to the sender the message is no consult reply: it goes to the chat as received.
        If lIMConsults.Count = 0 Then Return Tuple.Create(True, messageText)
        If lIMConsults.Count > 0 AndAlso Not String.IsNullOrEmpty(messageText) Then
            ' The greedy call group backtracks, so the last leading digit is always the action.
            ' "23 hello" gives call "2", action "3" and remaining text "hello". "3 ok" gives no
            ' call number and action "3". Text that starts with no digit leaves both groups empty,
            ' so no action runs.
            Dim prefixPattern = New Regex("^(?<call>\d+)?(?<action>\d)")
            Dim match = prefixPattern.Match(messageText)
            Dim replacedstring = Regex.Replace(messageText, "^(?<call>\d+)?(?<action>\d)", String.Empty).Trim
            lstrAction = match.Groups?("action")?.Value
            Dim strCallNumber = match.Groups?("call")?.Value

            Dim lIMConsult As ConversationViewModel = Nothing
            If IsNumeric(lstrAction) Then
                If Not IsNumeric(strCallNumber) Then
                    'if the call number is not specified, and if there's more than one call present, then only two actions can be taken:
                    'Press 0 - Cancel the IMConsult (And return to call on hold)
                    'Press 2 – Decline the call 0 and no more 
                    'If Pressing 1 or 3 with no callnumber, then do nothing to the IMConsults.
                    'if there's just one call present, and an number is pressed, then do the action.
                    If (lstrAction = 0 OrElse lstrAction = 2) Then
                        For Each lc In lIMConsults
                            lc.HandleIMConsultTransferResponse(lstrAction)
                        Next
                        Return Tuple.Create(lbIsIMConsult, replacedstring)
                    End If
                End If
                ' With exactly one consult, any action applies to it whether or not a call number
                ' was given. With several consults and no call number, actions 1 and 3 find no
                ' target and are dropped.
                If lIMConsults.Count = 1 Then
                    lIMConsult = lIMConsults.FirstOrDefault
                ElseIf IsNumeric(strCallNumber) Then
                    'it must be a specific number and there's more than one IMConsult up. 
                    'look for specific IMConsult based upon the call id (which is the index of the iconsult + 1
                    lIMConsult = lIMConsults.FirstOrDefault(Function(c) c.IMConsultNumber = CInt(strCallNumber))
                End If
                If lIMConsult IsNot Nothing Then
                    lIMConsult.HandleIMConsultTransferResponse(lstrAction)
                    lbIsIMConsult = True
                End If
            End If
            ' Text left after the prefix is passed on as a message. A message that was only a
            ' prefix returns an empty string.
            If Not String.IsNullOrWhiteSpace(replacedstring) Then
                Return Tuple.Create(True, replacedstring)
            End If
        End If
        Return Tuple.Create(lbIsIMConsult, String.Empty)
    End Function

    Private Function GetImConsultConvs(sipaddress As String) As IEnumerable(Of ConversationViewModel)
        ' Matching is by SIP URI string, unlike the Contact reference match in
        ' HandleIMConsultTransferResponse.
        Return _conversations.Where(Function(c) c.IsImConsult AndAlso c.IMConsultContact?.Uri = sipaddress)
    End Function

    ''' <summary>
    ''' The window is restored and then made the foreground window before any keys are sent.
    ''' SendKeys delivers keystrokes to whichever window has focus.
    ''' </summary>
    Private Sub OpenIMPanel(cw As Extensibility.ConversationWindow, Optional ShouldOpenIMPanel As Boolean = False)
        If cw IsNot Nothing Then
            Dim cwhandle = cw.Handle
            RestoreIMWindow(cwhandle)

            Win32Interop.SetForegroundWindow(cwhandle)
            If ShouldOpenIMPanel Then
                System.Windows.Forms.SendKeys.SendWait("^w") 'closes the IM Window
                System.Windows.Forms.SendKeys.SendWait("^+m") 'opens the IM Window
            End If
        End If
    End Sub

    ''' <summary>
    ''' This method should not work if the cwhandle is invalid, to avoid restoring a wrong IM window. 
    ''' </summary>
    Private Sub RestoreIMWindow(cwhandle As IntPtr)
        If cwhandle <> IntPtr.Zero Then
            Dim lwindow = New EnumWindowsHelper.EnumWindowsItem(cwhandle)
            If lwindow?.Visible Then
                If lwindow.Iconic Then
                    ' ShowNormal restores the minimized window to normal size; a visible
                    ' window that is not minimized is left as it is.
                    Win32Interop.ShowWindow(lwindow.Handle, Win32Interop.ShowWindowEnum.ShowNormal)
                End If
            Else 'the lync ui is hidden. That's why the windowhandle of the conversation is zero. 
                ' When the conversation window is hidden, the tabbed frame host is looked up by
                ' window class name. It is restored only if exactly one is found and it is both
                ' visible and minimized. The warning is logged for any other count, including
                ' none.
                Dim frameHostWindows = New FindWindow(IntPtr.Zero, 0, New Regex("LyncTabFrameHostWindowClass"), Nothing)
                If frameHostWindows.Handles.Count = 1 Then
                    Dim lwindow2 = New EnumWindowsHelper.EnumWindowsItem(frameHostWindows.Handles(0))
                    If lwindow2?.Visible AndAlso lwindow2?.Iconic Then
                        Win32Interop.ShowWindow(lwindow2.Handle, Win32Interop.ShowWindowEnum.ShowNormal)
                    End If
                Else
                    'show message not exactly 1 LyncTabFrameHostWindowClass found
                    logger.Warn($"{NameOf(RestoreIMWindow)}: More then 1 {"LyncTabFrameHostWindowClass"} window found.")
                End If
            End If
        End If
    End Sub

    Public Sub OpenIMPanel(conv As Microsoft.Lync.Model.Conversation.Conversation, Optional ShouldOpenIMPanel As Boolean = False)
        ' Resolves the Lync conversation to its window through the automation object, then uses
        ' the window overload.
        Dim cw = GetConversationWindowFromConversation(conv)
        OpenIMPanel(cw, ShouldOpenIMPanel)
    End Sub

    Public Function GetConversationWindowFromConversation(conv As Microsoft.Lync.Model.Conversation.Conversation) As Extensibility.ConversationWindow
        Return _automation.GetConversationWindow(conv)
    End Function

    ''' <summary>
    ''' Brings the window forward and sends Ctrl+0 through InputSimulator. It then waits 500 ms so
    ''' the keystroke is handled before the window is hidden; hiding it first would send the keys
    ''' elsewhere.
    ''' </summary>
    Private Sub HideIMWindow(cw As Extensibility.ConversationWindow)
        If cw IsNot Nothing Then
            Dim cwhandle = cw.Handle
            Win32Interop.SetForegroundWindow(cwhandle)
            Dim inputsimulator As New WindowsInput.InputSimulator()
            inputsimulator.Keyboard.ModifiedKeyStroke(WindowsInput.Native.VirtualKeyCode.CONTROL, WindowsInput.Native.VirtualKeyCode.VK_0)
            System.Threading.Thread.Sleep(500)

            Win32Interop.ShowWindow(cwhandle, Win32Interop.ShowWindowEnum.Hide)
        End If
    End Sub
#End Region 'Instant Message related

#Region "Video and IM Call related"
    Public Function StartVideoAsync(sipuri As String) As Task(Of String)
        ' Wraps the single URI in a list for the multi-party overload.
        Return StartVideoAsync(New List(Of String)({sipuri}))
    End Function
    Public Function StartIMAsync(sipUri As String, Optional OpenIMPanelOnExistingPhoneCall As Boolean = False) As Task(Of ConversationViewModel)
        ' Starts a plain IM with no first message or subject and does not hide the conversation
        ' window.
        Return StartIMAsync(New String() {sipUri}, String.Empty, String.Empty, False, OpenIMPanelOnExistingPhoneCall)
    End Function

    Public Function StartHtmlIMAsync(sipUris As IEnumerable(Of String), FirstMessage As String, Subject As String, Optional HideConversationWindow As Boolean = False, Optional OpenIMPanelOnExistingPhoneCall As Boolean = False) As Task(Of ConversationViewModel)
        ' Line breaks become <br/> because the first message is sent as HTML content. FirstMessage
        ' must not be Nothing, since Replace is called on it.
        Dim lDict As New Dictionary(Of InstantMessageContentType, String) From {
                            {InstantMessageContentType.Html, FirstMessage.Replace(Environment.NewLine, "<br/>")}
                        }
        Return StartIMAsync(sipUris, lDict, Subject, HideConversationWindow, OpenIMPanelOnExistingPhoneCall)
    End Function

    ''' <summary>
    ''' Start a Video Call .... and don't complete a transfer if in call transfer mode, regardless of if the user has the keypress indicator checked. 
    ''' </summary>
    Public Sub StartCall_NoTransfer(endpoint As Microsoft.Lync.Model.ContactEndpoint, DTMF As String)
        ' The contact is left as Nothing, so no transferor is recorded, and False keeps a pending
        ' transfer from completing.
        Dim cvm As ContactViewModel = Nothing
        StartCall(New List(Of Tuple(Of ContactEndpoint, ContactViewModel))({Tuple.Create(endpoint, cvm)}), False, DTMF)
    End Sub

    ''' <summary>
    ''' Start an Audio Call .... contact Displayname passed for RightClick on BusyAlert for InCall Contacts. 
    ''' </summary>
    Public Sub StartCall(endpoint As Microsoft.Lync.Model.ContactEndpoint, contact As ContactViewModel, TransferCallIfChecked As Boolean, DTMF As String)
        ' The transferor is recorded on the transferring conversation before the call starts.
        If contact IsNot Nothing Then
            SetTransferorForCallInTransferMode(contact)
        End If
        StartCall(New List(Of Tuple(Of ContactEndpoint, ContactViewModel))({Tuple.Create(endpoint, contact)}), TransferCallIfChecked, DTMF)
    End Sub

    ''' <summary>
    ''' Acts only on the first conversation in any transfer state, and only when that transfer is
    ''' not consultative. The contact is then recorded as its transferor with the SafeTransfer
    ''' failure type.
    ''' </summary>
    Private Sub SetTransferorForCallInTransferMode(contact As ContactViewModel)
        Dim convTransfer = ConversationInTransferState(ConsultState.AnyTransferState)
        If convTransfer IsNot Nothing AndAlso convTransfer.ConversationTransferState <> ConversationTransferStateEnum.ConsultativeTransfer Then
            convTransfer?.SetTransferor(contact, TransferFailedType.SafeTransfer)
        End If
    End Sub

#End Region 'Video and IM Call related

End Class
