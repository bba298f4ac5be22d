Imports System.Collections.Immutable
Imports System.Collections.ObjectModel
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation

Partial Public Class ConversationViewModel
    Inherits ObservableObject

#Region "Notification chains"
    ' Each chain follows the properties its dependent property's getter reads.
    Private Sub ConfigureIMConsultContextMenuItemsChain(chain As NotificationChain)
        chain.On(Of ContactViewModel, IImmutableList(Of ContactEndpointViewModel))(Function() ContactTransferringTo, Function(c) c.Endpoints)
    End Sub

    Private Sub ConfigureCallToastInformation1Chain(chain As NotificationChain)
        chain.On(Function() MainParticipant).On(Of CRMEntityViewModel, String)(Function() FirstCRMContact, Function(c) c.CallToastInfo1)
    End Sub

    Private Sub ConfigureFirstCRMContactChain(chain As NotificationChain)
        chain.On(Function() CRMContactsCollection)
    End Sub

    Private Sub ConfigureStateChain(chain As NotificationChain)
        chain.On(Function() Direction).On(Function() LyncConversation)
    End Sub

    Private Sub ConfigureMainParticipantEndpointCleanedChain(chain As NotificationChain)
        chain.On(Function() MainParticipantEndpoint)
    End Sub

    Private Sub ConfigureMainParticipantEndpointDisplayChain(chain As NotificationChain)
        chain.On(Function() MainParticipant).On(Function() MainParticipantEndpoint)
    End Sub

    Private Sub ConfigureRepresentedByTypeTextChain(chain As NotificationChain)
        chain.On(Function() RepresentedByType)
    End Sub

    Private Sub ConfigureFriendlyOrbitChain(chain As NotificationChain)
        chain.On(Function() CallParkOrbit)
    End Sub

    Private Sub ConfigureSafeRetrieveOrbitUriChain(chain As NotificationChain)
        chain.On(Function() CallParkOrbit)
    End Sub

    Private Sub ConfigureContactTransferringToDisplayNameChain(chain As NotificationChain)
        chain.On(Of ContactViewModel, String)(Function() ContactTransferringTo, Function(c) c.DisplayName)
    End Sub

    Private Sub ConfigureCallRetrievedByVerbiageChain(chain As NotificationChain)
        chain.On(Function() CallRetrieveType).On(Of ContactViewModel, String)(Function() CallRetrievedByContact, Function(c) c.DisplayName)
    End Sub

    Private Sub ConfigureRepresentedByColorChain(chain As NotificationChain)
        chain.On(Function() RepresentedByURI)
    End Sub

    Private Sub ConfigureCallerColorChain(chain As NotificationChain)
        chain.On(Function() MainParticipantEndpoint)
    End Sub

    Private Sub ConfigureParkChain(chain As NotificationChain)
        chain.On(Function() IsParkAvailable)
    End Sub

    Private Sub ConfigureTransferToCurrentChain(chain As NotificationChain)
        chain.On(Function() IsTransferAvailable).On(Of MainViewModel, ConversationViewModel)(Function() _mvm, Function(m) m.CurrentConversation)
    End Sub

    Private Sub ConfigureCanStartVideoChain(chain As NotificationChain)
        chain.On(Function() VideoChannel).On(Function() StartStopVideo)
    End Sub

    Private Sub ConfigureIMConsultTransferorMessagesAllChain(chain As NotificationChain)
        chain.On(Of ObservableCollection(Of InstantMessage), Integer)(Function() IMMessages, Function(m) m.Count)
    End Sub

    Private Sub ConfigureIMConsultTransferorMessagesLastChain(chain As NotificationChain)
        chain.On(Of ObservableCollection(Of InstantMessage), Integer)(Function() IMMessages, Function(m) m.Count)
    End Sub

    Private Sub ConfigureIMConsultTransferTooltipChain(chain As NotificationChain)
        chain.On(Function() IMConsultTransferorEndpoint).On(Of ContactViewModel, String)(Function() ContactTransferringTo, Function(c) c.DisplayName)
    End Sub

    Private Sub ConfigureSendIMMessageChain(chain As NotificationChain)
        chain.On(Function() NextIMMessage)
    End Sub

    Private Sub ConfigureConversationStateCurrentChain(chain As NotificationChain)
        chain.On(Function() ConversationState)
    End Sub

    Private Sub ConfigureConversationStateHoldingChain(chain As NotificationChain)
        chain.On(Function() ConversationState)
    End Sub
#End Region

    ''' <summary>
    ''' The id of the Lync conversation this view model shows, so two view models of the same call
    ''' compare equal.
    ''' </summary>
    Friend ReadOnly Property ConversationWrapper As String
        Get
            Return If(ConversationID_Persisted, ConversationID)
        End Get
    End Property

    ''' <summary>
    ''' True while this call is being transferred by IM consult, answered or not.
    ''' </summary>
    Friend ReadOnly Property IsImConsult As Boolean
        Get
            Return Me.TransferFailedType = AttendantPro.TransferFailedType.IMConsult
        End Get
    End Property

    ''' <summary>
    ''' The Lync contact consulted by IM, whose replies decide the transfer.
    ''' </summary>
    Friend ReadOnly Property IMConsultContact As Contact
        Get
            Return Me.ContactTransferringTo?.LyncContact
        End Get
    End Property

    ''' <summary>
    ''' Looks the other party's number up in CRM, once per conversation that has a number; the
    ''' entities found fill CRMContactsCollection.
    ''' </summary>
    Private Async Sub GetCRMContacts()
        Try
            Dim phone = OtherPartyPhoneNumber
            If gotcrmcontacts OrElse String.IsNullOrWhiteSpace(phone) Then Exit Sub
            gotcrmcontacts = True
            Dim entities = Await CRMManager.Current.LookupPhoneNumber(phone, Direction)
            SyncLock _crmContactslock
                For Each crmentity In entities
                    _crmContacts.Add(crmentity)
                Next
            End SyncLock
            RaisePropertyChanged(NameOf(CRMContactsCollection))
        Catch ex As Exception
            logger.Error(ex, "An error getting crm contacts")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the transfer adviser list with the people the caller was most often and most recently
    ''' transferred to, when the adviser is switched on.
    ''' </summary>
    Private Async Sub UpdateTransferAdvisorContacts()
        Try
            Dim caller = MainParticipant?.CVM
            If Not My.Settings.EnableTransferAdviser OrElse caller Is Nothing Then Exit Sub
            Dim uris = Await caller.GetListofTransferAdviserContactsUris()
            SyncLock _transferAdviserContactslock
                _transferAdviserContacts.Clear()
                For Each uri In uris
                    _transferAdviserContacts.Add(New ContactViewModel(uri, _mvm))
                Next
            End SyncLock
            _mvm.RefreshContactSubscription()
        Catch ex As Exception
            logger.Error(ex, "An error getting the transfer adviser contacts")
        End Try
    End Sub

    ''' <summary>
    ''' Sends an IM in this conversation. connectFirst connects the IM modality first when it can
    ''' be connected, as for an IM typed into a call.
    ''' </summary>
    Friend Async Function SendMessageAsync(message As String, connectFirst As Boolean) As Task
        If connectFirst Then Await ConnectIMModalityAsync()
        Await IMModality.SendMessageAsync(message)
    End Function

    Friend Async Function SendMessageAsync(contents As IDictionary(Of InstantMessageContentType, String), connectFirst As Boolean) As Task
        If connectFirst Then Await ConnectIMModalityAsync()
        Await IMModality.SendMessageAsync(contents)
    End Function

    Private Function ConnectIMModalityAsync() As Task
        Return If(IMModality.CanInvoke(ModalityAction.Connect), IMModality.ConnectAsync(), Task.CompletedTask)
    End Function

    ''' <summary>
    ''' Brings the main window to the front for an incoming call.
    ''' </summary>
    Private Sub SetFocusToMainWindow()
        BringMainWindowToFrontAlways()
    End Sub

    ''' <summary>
    ''' Activates the main window again, restoring it when minimized.
    ''' </summary>
    Private Sub ActivateWindow()
        Application.Current.MainWindow.Activate()
        If Application.Current.MainWindow.WindowState = WindowState.Minimized Then Application.Current.MainWindow.WindowState = WindowState.Normal
    End Sub

    ''' <summary>
    ''' Marks the start of the call time with the program's click sound (when click sounds are on).
    ''' </summary>
    Private Sub PlayTimeSound(callConnected As Boolean)
        If callConnected Then Sounds.PlaySound(Sounds.SoundEnum.Click1)
    End Sub

    ''' <summary>
    ''' Counts the hold from zero and runs the per-call timer now, which checks the hold warnings
    ''' and re-arms itself, also when an earlier tick had stopped it.
    ''' </summary>
    Private Sub StartHoldWarningTimer()
        SecondsElapsed = 0
        trd_timer?.Change(0, -1)
    End Sub

End Class
