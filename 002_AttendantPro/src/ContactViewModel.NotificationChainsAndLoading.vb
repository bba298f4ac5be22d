Imports System.Collections.Immutable
Imports System.Threading
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports Microsoft.Lync.Model

Partial Public Class ContactViewModel
    Inherits ObservableObject

#Region "Notification chains"
    ' Each chain follows the properties its dependent property's getter reads.
    Private Sub ConfigureWorkPhoneChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureWorkPhoneDisplayChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureHomePhoneChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureHomePhoneDisplayChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureMobilePhoneChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureMobilePhoneDisplayChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureVoiceMailChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureOtherPhoneChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureOtherPhoneDisplayChain(chain As NotificationChain)
        chain.On(Function() Endpoints)
    End Sub

    Private Sub ConfigureActivityAndDurationChain(chain As NotificationChain)
        chain.On(Function() contactIdleDurationString).On(Function() Availability).On(Function() Activity)
    End Sub

    Private Sub ConfigureContactNoteChain(chain As NotificationChain)
        chain.On(Function() IsOutOfOffice).On(Function() OutOfficeNote).On(Function() PersonalNote)
    End Sub

    Private Sub ConfigurePresenceIconURI_SquareChain(chain As NotificationChain)
        chain.On(Function() PresenceStatus)
    End Sub

    Private Sub ConfigurePresenceStatusChain(chain As NotificationChain)
        chain.On(Function() Availability).On(Function() ActivityId)
    End Sub

    Private Sub ConfigurePresenceIconURI_PhotoChain(chain As NotificationChain)
        chain.On(Function() PresenceStatus)
    End Sub

    Private Sub ConfigureContactTooltipChain(chain As NotificationChain)
        chain.On(Function() DisplayName).On(Function() DepartmentName).On(Function() CompanyName).
            On(Function() contactAttributionString).On(Function() contactCapabilityString).On(Function() Activity).
            On(Function() contactCurrentCalendarState).On(Function() MeetingSubject).On(Function() MeetingLocation).
            On(Function() ContactNote).On(Function() ContactOffice).On(Function() contactTimeZone).
            On(Function() IdleStartTime_UTC).On(Function() contactIdleDurationString)
    End Sub

    Private Sub ConfigureContactIdleDurationStringChain(chain As NotificationChain)
        chain.On(Function() IdleStartTime_UTC)
    End Sub
#End Region

    ''' <summary>
    ''' The contact's Lync endpoint, Nothing until the endpoint list holds one.
    ''' </summary>
    Public ReadOnly Property LyncEndpoint As ContactEndpointViewModel
        Get
            myNotificationChainManager.CreateOrGet(NameOf(LyncEndpoint)).Configure(Sub(c) c.On(Function() Endpoints)).Finish()
            Return Endpoints?.FirstOrDefault(Function(ep) ep.GetEndpointType = ContactCallType.Lync)
        End Get
    End Property

    ''' <summary>
    ''' True once the endpoints have been built from the external contact's data.
    ''' </summary>
    Private Property ContactExternalInitialized As Boolean

    ''' <summary>
    ''' Rebuilds the endpoint list from the external contact's data.
    ''' </summary>
    Private Async Function UpdateXmlmodelAsync() As Task
        Await PopulateExternalContactAsync()
        ContactExternalInitialized = True
    End Function

    ''' <summary>
    ''' The endpoints Lync reports for the contact, read off the calling thread.
    ''' </summary>
    Private Async Function GetContactInformationEndpoints() As Task(Of IImmutableList(Of ContactEndpointViewModel))
        Dim eps = TryCast(Await RetrieveContactInformationFromLyncAsync(ContactInformationType.ContactEndpoints, CancellationToken.None), IEnumerable)
        Return If(eps, New Object() {}).OfType(Of ContactEndpoint)().Select(Function(ce) New ContactEndpointViewModel(ce)).ToImmutableList()
    End Function

    ''' <summary>
    ''' Resolves the Lync contact off the calling thread and makes it this view model's contact. An
    ''' address without a sip: or tel: scheme is an e-mail (SIP) address when it holds an @, else a
    ''' phone number.
    ''' </summary>
    Private Function GetLyncContact(uri As String, token As CancellationToken) As Task(Of Contact)
        Return Task.Run(Function()
                            If Not Text.RegularExpressions.Regex.IsMatch(uri, "^(sip|tel):", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                uri = If(uri.Contains("@"), "sip:", "tel:") & uri
                            End If
                            LyncContact = _mvm.client.ContactManager.GetContactByUri(uri)
                            Return LyncContact
                        End Function, token)
    End Function

    ''' <summary>
    ''' Loads every contact information type into the local cache and raises each one, which also
    ''' builds the endpoint list, then follows the contact's changes.
    ''' </summary>
    Private Async Function InitializeLyncPropertiesAsync(token As CancellationToken) As Task
        Dim types = LyncHelpers.ListOfContactInformationTypes_All().Distinct().ToList()
        Dim info = Await Task.Run(Function() types.ToDictionary(Function(cit) cit, Function(cit) RetrieveContactInformationFromLync(cit)), token)
        UpdateContactCardProperties(types, info)
        AddEventHandlers()
        _contactViewModelInitialized = True
    End Function

    ''' <summary>
    ''' Ends the org chart lookup that FillRelatedPeopleList started (the contact is the async
    ''' state) and fills the managers, peers and direct reports.
    ''' </summary>
    Private Sub InitializeOrgInfo_DirectReportsAndPeers(ar As IAsyncResult)
        Try
            Dim managers As Group.ContactCollection = Nothing
            Dim peers As Group.ContactCollection = Nothing
            Dim directReports As Group.ContactCollection = Nothing
            ar.AsyncState.EndGetOrganizationInformation(managers, peers, directReports, ar)
            SetListOfManagers(managers)
            SetListOfPeers(peers)
            SetListOfDirectReports(directReports)
            _mvm.RefreshContactSubscription()
        Catch ex As Exception
            logger.Error(ex, "Exception in {0}", NameOf(InitializeOrgInfo_DirectReportsAndPeers))
        End Try
    End Sub

End Class
