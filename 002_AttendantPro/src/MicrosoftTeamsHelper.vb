' Loads the Microsoft Teams the user has joined, with their members, from Microsoft Graph, and
' presents each team as a contact group. GetTeams records the user's address, then gets or builds
' one shared Graph client whose authentication callback fetches a bearer token for every request.
' It calls the beta joinedTeams endpoint and then each team's members endpoint. TeamsContactGroup
' wraps a returned Team and builds its contact list from member addresses the first time that list
' is read.
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Data
Imports LocalizedResources
Imports Microsoft.Graph
Imports NLog

Public Class TeamsContactGroup
    Inherits ContactGroupBase
    ''' <summary>
    ''' The main view model is kept for filling the contact list later, and the group name is copied
    ''' once from the team's display name.
    ''' </summary>
    Public Sub New(ByVal joinedTeam As Team, ByRef mvm As AttendantPro.MainViewModel)
        Team = joinedTeam
        _mvm = mvm
        _groupname = Team.displayName
    End Sub

    Public Property Team As Team

    Private _contactList As ContactListViewModelBase

    Public Overrides ReadOnly Property ContactList As ContactListViewModelBase
        Get
            ' The list is built once and cached, and ContactListNoRefresh returns this same cached
            ' list.
            If _contactList Is Nothing Then
                Dim clvm As New ContactListViewModel()
                _contactList = clvm
                ' For each member, the first IM address is used if there is one; if imAddresses is
                ' Nothing or empty, the mail property is used instead.
                clvm.Fill(Team.TeamMembers.value.Select(Function(tm) If(tm.imAddresses?.FirstOrDefault(), tm.mail)).ToList(), _mvm)
            End If
            Return _contactList
        End Get
    End Property


    Public Overrides ReadOnly Property ContactListNoRefresh As ContactListViewModelBase
        Get
            Return ContactList
        End Get
    End Property
    Public Overrides Function BuildContextMenu() As Boolean
        _cvsContextMenuItems = New CollectionViewSource()
        _contextMenuItems = New ObservableCollection(Of ContextMenuItemViewModel)
        ' Registering the shared lock lets the collection be changed from threads other than the
        ' UI thread without breaking its bindings.
        BindingOperations.EnableCollectionSynchronization(_contextMenuItems, ContactGroupBase._contextMenuItemslock)

        _contextMenuItems.Add(New ContextMenuItemViewModel() With {.Command = StartGroupIM, .DisplayName = LocalizedStrings._IM, .IconUri = New Uri("/images/EndpointIcons/IM-icon.png", UriKind.RelativeOrAbsolute)})
        _contextMenuItems.Add(New ContextMenuItemViewModel() With {.Command = StartGroupCall, .DisplayName = LocalizedStrings._StartAConferenceCall, .IconUri = New Uri("/images/EndpointIcons/IM-icon.png", UriKind.RelativeOrAbsolute)})

        CvsContextMenuItems.Source = _contextMenuItems

        ' Two items are always added above, so this returns True.
        Return _contextMenuItems.Count > 0
    End Function
    ''' <summary>
    ''' When given a Team, this compares the wrapped team with it, so a group can be matched against
    ''' its raw Team. Any other object matches only by reference.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is Team Then
            Return Team.Equals(obj)
        End If
        Return Object.ReferenceEquals(Me, obj)
    End Function
End Class

Public Class MicrosoftTeamsHelper

    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()


    ''' <summary>
    ''' The Graph base address is read from settings once, and the relative request paths below are
    ''' resolved against it.
    ''' </summary>
    Private Shared baseurl As String = My.Settings.O365_GraphEndpoint
    Private Shared graphclient As GraphServiceClient
    Private Shared usersipaddress As String

    ''' <summary>
    ''' The client is created on first use and then reused. Its delegate runs before each
    ''' authenticated request, so a new token is requested every time.
    ''' </summary>
    Private Shared Function GetAuthClient() As GraphServiceClient
        If graphclient Is Nothing Then
            logger.Trace("Create new Graph client.")
            graphclient = New GraphServiceClient(
                New DelegateAuthenticationProvider(
                    Async Function(requestMessage)
                        Dim token = Await GetTokenForUser()
                        requestMessage.Headers.Authorization = New AuthenticationHeaderValue("bearer", token)
                    End Function), Nothing)
            Return graphclient
        Else
            Return graphclient
        End If
    End Function


    ''' <summary>
    ''' A non-empty alternate user name setting overrides the address stored by GetTeams. The value
    ''' is read when the token is requested, not when the client is created.
    ''' </summary>
    Private Shared Function GetTokenForUser() As Task(Of String)
        Dim user = usersipaddress
        If Not String.IsNullOrEmpty(My.Settings.MSTeams_AlternateUserName) Then
            user = My.Settings.MSTeams_AlternateUserName
        End If
        logger.Trace("Get token for {0} for URL: {1}", user, baseurl)
        Return O365AuthHelper.GetOAuthTokenAsync(O365AuthHelper.AppType.UCWA_or_Teams, baseurl, user, "")
    End Function

    Friend Shared Async Function GetTeams(sipaddress As String) As Task(Of List(Of Team))
        logger.Trace("Get Microsoft Teams groups for: {0}", sipaddress)
        ' This must be set before any request, because the token callback reads it.
        usersipaddress = sipaddress
        Dim client = GetAuthClient()
        Dim request = client.Groups.Request()
        logger.Trace("Getting groups from Graph")
        Dim results = Await request.GetAsync()
        ' joinedTeams is sent as a raw HTTP request on the beta path, so it has to be
        ' authenticated by hand through the client's provider.
        Dim requestMessage = New HttpRequestMessage(HttpMethod.Get, New Uri(New Uri(baseurl), "beta/me/joinedTeams"))
        Await client.AuthenticationProvider.AuthenticateRequestAsync(requestMessage)
        Dim teams As List(Of Team) = New List(Of Team)
        logger.Trace("Getting list of joined Microsoft Teams")
        Dim response As HttpResponseMessage = Await client.HttpProvider.SendAsync(requestMessage)
        ' A failed status returns an empty list instead of raising an error.
        If response.IsSuccessStatusCode Then
            Dim content = Await response.Content.ReadAsStringAsync()
            For Each joinedTeam In client.HttpProvider.Serializer.DeserializeObject(Of TeamsCollection)(content)?.value
                ' Members are fetched one team at a time, each with its own authenticated request.
                Dim membersRequest = New HttpRequestMessage(HttpMethod.Get, New Uri(New Uri(baseurl), String.Format("beta/groups/{0}/members", joinedTeam.id)))
                Await client.AuthenticationProvider.AuthenticateRequestAsync(membersRequest)
                logger.Trace("Getting members for team: {0} - {1}", joinedTeam.displayName, joinedTeam.id)
                Dim tresponse As HttpResponseMessage = Await client.HttpProvider.SendAsync(membersRequest)
                ' Teams whose member request fails are left out of the result.
                If tresponse.IsSuccessStatusCode Then
                    Dim tcontent = Await tresponse.Content.ReadAsStringAsync()
                    joinedTeam.TeamMembers = client.HttpProvider.Serializer.DeserializeObject(Of TeamMembers)(tcontent)
                    teams.Add(joinedTeam)
                End If
            Next
        End If

        Return teams
    End Function
End Class
''' <summary>
''' Matches Graph's collection response shape, where the items sit in a "value" array.
''' </summary>
Public Class TeamsCollection
    Public Property value As List(Of Team)
End Class

Public Class Team
    Public Property id As String
    Public Property displayName As String
    Public Property description As String
    ''' <summary>
    ''' Filled in by GetTeams from the separate members request, not from the joinedTeams response.
    ''' </summary>
    Public Property TeamMembers As TeamMembers
End Class
Public Class TeamMembers
    Public Property value As List(Of DirectoryObject)
End Class
