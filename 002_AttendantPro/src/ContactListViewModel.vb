' Holds the ContactViewModel list for one source: a list of URI strings, or a Lync contact group.
' For a group, the list follows the group's ContactAdded and ContactRemoved events. Distribution
' groups are expanded and their members fetched through Lync async callbacks, with Polly retries.
' A generation counter lets callbacks left over from an earlier Fill be ignored. Every change to
' the list is followed by _mvm.RefreshContactSubscription. Each Fill calls Clear first, which
' detaches the group handlers and the contacts' handlers.
Imports Lync = Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports NLog
Imports Polly

Public Class ContactListViewModel
    Inherits ContactListViewModelBase

    Private logger As Logger = logmanager.GetCurrentClassLogger

#Region "Properties"

    Private _lynccontactgroup As LyncContactGroup

    Private _mvm As MainViewModel

    ''' <summary>
    ''' Only ever set to True within this class, when expanding a distribution group or fetching its
    ''' members fails.
    ''' </summary>
    Public Property TryFillAgain As Boolean = False

    ''' <summary>
    ''' Clear increments this counter, and each group Fill captures its value. A distribution-group
    ''' callback fills the list only if the counter is unchanged. Example: Fill(A) captures 1, then
    ''' Fill(B) raises it to 2 and captures 2, so A's late callback sees 1 ≠ 2 and adds nothing.
    ''' </summary>
    Private _fillgeneration As Integer = 0

    Private _mySelectedContact As ContactViewModel
    ''' <summary>
    ''' A non-null value also becomes MainViewModel's global selection. Setting Nothing clears only
    ''' this list's selection.
    ''' </summary>
    Public Property MySelectedContact As ContactViewModel
        Get
            Return _mySelectedContact
        End Get
        Set(value As ContactViewModel)
            _mySelectedContact = value
            Me.RaisePropertyChanged("MySelectedContact")
            If value IsNot Nothing Then
                MainViewModel.Current.SelectedContact_Global = value

            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing rather than an empty list when there are no contacts, so callers must check
    ''' for Nothing.
    ''' </summary>
    Friend Overrides ReadOnly Property ListofContacts As List(Of Lync.Contact)
        Get
            Dim templist As List(Of Lync.Contact) = Nothing
            If _contactlist.Count > 0 Then
                templist = (From x In _contactlist
                            Select x.LyncContact).ToList()
            End If
            Return templist
        End Get

    End Property

    ''' <summary>
    ''' Returns a copy, so callers cannot change _contactlist through it; like ListofContacts, it
    ''' returns Nothing when the list is empty.
    ''' </summary>
    Friend Overrides ReadOnly Property ListofContactViewModels As List(Of ContactViewModel)
        Get
            Dim templist As List(Of ContactViewModel) = Nothing
            If _contactlist.Count > 0 Then

                templist = _contactlist.ToList()
            End If
            Return templist
        End Get

    End Property

#End Region ' Properties

#Region " Constructors & deconstructors "

    ''' <summary>
    ''' No group is stored for a URI fill, so no ContactAdded or ContactRemoved handlers are
    ''' attached, and the list changes only through another Fill or Clear.
    ''' </summary>
    Public Sub Fill(contacts As IEnumerable(Of String), ByRef parentviewmodel As MainViewModel)
        Clear()
        _mvm = parentviewmodel
        For Each contact As String In contacts
            _contactlist.Add(New ContactViewModel(contact, _mvm))
        Next
        _mvm.RefreshContactSubscription()


    End Sub

    Public Sub Fill(group As LyncContactGroup, ByRef parentviewmodel As MainViewModel)

        Clear()

        _mvm = parentviewmodel
        _lynccontactgroup = group
        ' Captured after Clear has incremented the counter, so it identifies this Fill call.
        Dim _generation As Integer = _fillgeneration

        If _lynccontactgroup.Group.Type = Lync.Group.GroupType.DistributionGroup Then
            ' Performance optimization when using distribution groups
            ' DGs perform badly when added using LINQ. So we expand and add members one by one using Lync callbacks.
            Dim _dg As Lync.Group.DistributionGroup = _lynccontactgroup.Group
            logger.trace("{0}: DG Expanded Before: {1}", "Fill", _dg.IsExpanded)

            ' try to expand the DG if it is not expanded.
            If Not _dg.IsExpanded Then
                ' The state argument is Nothing, because the lambda captures _dg and _generation
                ' directly. Members are requested only after EndExpand succeeds, and they carry
                ' the same generation.
                _dg.BeginExpand(
                        Sub(t)
                            ' This runs on a Lync callback thread. A failed expand is
                            ' logged and sets TryFillAgain.
                            Try
                                _dg.EndExpand(t)
                                logger.trace("{0}: DG Expanded After: {1}", "Fill", _dg.IsExpanded)
                                ' once expanded, try to add contacts to contactlist
                                Dim asyncstate = New Object() {_dg, _generation}
                                _dg.BeginGetAllMembers(AddressOf DGGetAllMembersCallback, asyncstate)
                            Catch ex As Exception
                                logger.Error(ex, "{0}: Error while expanding distribution group.", "Fill")
                                TryFillAgain = True
                                Exit Sub
                            End Try
                        End Sub, Nothing)
                ' Logged straight after BeginExpand starts, not after it completes, so it can
                ' still show False.
                logger.trace("{0}: DG Expanded After: {1}", "Fill", _dg.IsExpanded)
            Else
                ' Dg is already expanded. Add contacts to contactlist
                Dim asyncstate = New Object() {_dg, _generation}
                _dg.BeginGetAllMembers(AddressOf DGGetAllMembersCallback, asyncstate)
            End If

        Else
            ' Non-distribution groups are passed straight in as their contact collection and
            ' filled at once on the calling thread.
            FillContactList(_lynccontactgroup.Group)
        End If

        ' Attached for both kinds of group. Clear detaches them on the next Fill.
        AddHandler _lynccontactgroup.Group.ContactAdded, AddressOf group_ContactAdded
        AddHandler _lynccontactgroup.Group.ContactRemoved, AddressOf group_ContactRemoved

    End Sub

    Private Sub DGGetAllMembersCallback(ar As IAsyncResult)
        If ar.IsCompleted Then
            ' The whole body runs through Invoke on the application's dispatcher, so the list
            ' changes on that thread while the Lync callback thread waits.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Try
                                                          ' get the async state, which contains a reference to the group to which ar belongs 
                                                          Dim _fallback As Polly.Fallback.FallbackPolicy = Policy.Handle(Of Microsoft.Lync.Model.NotReadyException)().Fallback(
Sub()
logger.Error("{0}: Could not get distribution group members. Setting TryFillAgain to True. ", "DGGetAllMembersCallback")
TryFillAgain = True
End Sub
)
                                                          ' A NotReadyException is retried after 200 ms and
                                                          ' then after 700 ms, so EndGetAllMembers runs at
                                                          ' most three times.
                                                          Dim _retry As Polly.Retry.RetryPolicy = Policy.Handle(Of Lync.NotReadyException)().WaitAndRetry(New TimeSpan() {TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(700)}, Sub(exception, ts, c)
                                                                                                                                                                                                   logger.Error(exception, "{0}: Error getting distribution group members. Client not ready. Retrying in {1} ms. ", "DGGetAllMembersCallback", ts.TotalMilliseconds)

                                                                                                                                                                                               End Sub)
                                                          ' The fallback sits outside the retry. If the third
                                                          ' attempt still throws NotReadyException, it logs
                                                          ' and sets TryFillAgain instead of rethrowing. Any
                                                          ' other exception reaches the Catch below.
                                                          Dim _policywrap As Polly.Wrap.PolicyWrap = _fallback.Wrap(_retry)
                                                          _policywrap.Execute(Sub()
                                                                                  logger.Trace("{0}: Before get all members.", "DGGetAllMembersCallback")
                                                                                  ' AsyncState is the array built in Fill.
                                                                                  ' Element 0 is the group that started
                                                                                  ' BeginGetAllMembers.
                                                                                  Dim _groupmems As Lync.Group.ContactCollection = CType(DirectCast(ar.AsyncState, Object())(0), Lync.Group.DistributionGroup).EndGetAllMembers(ar)
                                                                                  logger.Trace("{0}: After get all members.", "DGGetAllMembersCallback")
                                                                                  ' Element 1 is the generation captured by Fill.
                                                                                  ' Members arriving after a later Clear or Fill are
                                                                                  ' dropped here, not added to the new list.
                                                                                  If CInt(DirectCast(ar.AsyncState, Object())(1)) = _fillgeneration Then
                                                                                      FillContactList(_groupmems)
                                                                                  End If
                                                                                  logger.Trace("{0}: After fill contact list.", "DGGetAllMembersCallback")

                                                                              End Sub)
                                                      Catch ex As Exception
                                                          logger.Error(ex, "{0}: Error getting all members.", "DGGetAllMembersCallback")
                                                      End Try
                                                  End Sub)

        End If
    End Sub


    ''' <summary>
    ''' Adds one view model per contact, then refreshes the subscription once for the whole batch.
    ''' </summary>
    Private Sub FillContactList(lc As IList(Of Lync.Contact))
        For Each contact In lc

            _contactlist.Add(New ContactViewModel(contact, _mvm))

        Next
        _mvm.RefreshContactSubscription()

    End Sub

    ''' <summary>
    ''' Detaches group handlers and each contact's handlers before emptying the list, so removed
    ''' view models stop receiving Lync events.
    ''' </summary>
    Public Sub Clear()
        If _lynccontactgroup IsNot Nothing Then

            RemoveHandler _lynccontactgroup.Group.ContactAdded, AddressOf group_ContactAdded
            RemoveHandler _lynccontactgroup.Group.ContactRemoved, AddressOf group_ContactRemoved

        End If

        For Each ctc As ContactViewModel In _contactlist
            ctc.RemoveEventHandlers()
        Next

        ' Incremented before the list empties, so any distribution-group callback still pending
        ' from the previous Fill is discarded.
        _fillgeneration += 1
        _contactlist.Clear()
        _lynccontactgroup = Nothing
    End Sub

#End Region ' Constructors & deconstructors

#Region " Private methods "

    ''' <summary>
    ''' Group events are handed to the dispatcher so the list is only changed on that thread, as
    ''' with the member callback.
    ''' </summary>
    Private Sub group_ContactAdded(sender As Object, e As Lync.Group.GroupMemberChangedEventArgs)
        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim ctc As New ContactViewModel(e.Contact, _mvm)

                                                  _contactlist.Add(ctc)
                                                  _mvm.RefreshContactSubscription()
                                              End Sub)

    End Sub

    ''' <summary>
    ''' Finds the first contact whose Uri exactly equals the removed one (a case-sensitive string
    ''' compare). If none matches, nothing is removed, but the subscription is still refreshed.
    ''' </summary>
    Private Sub group_ContactRemoved(sender As Object, e As Lync.Group.GroupMemberChangedEventArgs)

        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim ctc As ContactViewModel = Nothing
                                                  For Each x In _contactlist
                                                      If x.LyncContact.Uri.Equals(e.Contact.Uri) Then
                                                          ctc = x
                                                          Exit For
                                                      End If
                                                  Next
                                                  If ctc IsNot Nothing Then
                                                      ctc.RemoveEventHandlers()
                                                      _contactlist.Remove(ctc)
                                                  End If
                                                  _mvm.RefreshContactSubscription()
                                              End Sub)

    End Sub

#End Region ' Private methods


End Class
