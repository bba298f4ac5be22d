' Wraps a Lync delegator client for the views. Each constructor takes the client from an
' AttendantContextProxy, then starts InitializeClientAsync and keeps its task in Initialization.
' That task looks up the delegator's contact by Uri and builds a ContactViewModel for it. Callers
' can await Initialization or poll InitializationComplete before reading DelegateClientCVM. The
' class also filters a notes view so that notes already marked as handled are hidden.
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports AttendantPro.UI.Model.Collaboration
Imports System.ComponentModel
Imports System.Collections.Immutable
Imports System.Windows.Data
Imports System.Windows
Imports InplaceEditBoxLib.ViewModels

'MultiWindow and sync using the dispatcher directly
Public Class DelegatorClientViewModel
    Inherits ObservableObject
    Implements IAsyncInitialization


#Region "Proxy" 'properties
'Availability via the client

#End Region

#Region "Notes"

    Private Property ReceptionistClientVM As ReceptionistClientViewModel
        Get
            Return _receptionistClientVM
        End Get
        Set(value As ReceptionistClientViewModel)
            _receptionistClientVM = value
        End Set
    End Property

    Private _receptionistClientVM As ReceptionistClientViewModel

#End Region

#Region "Informational-ContactInformation--Child/aka Collections of contact information"

    Public Property ContactEndpoints As Object
        Get
            Return _ContactEndpoints
        End Get
        Set(value As Object)
            _ContactEndpoints = value
            ' The name passed here must match the property name exactly, or bindings to
            ' ContactEndpoints will not refresh.
            RaisePropertyChanged("ContactEndpoints")

        End Set

    End Property


#End Region

#Region "Caches of External User Information"

    ''' <summary>
    ''' Returns the stored _contactEndpointsView as it is. Nothing in this method fills it, so a
    ''' caller gets Nothing until something assigns that field.
    ''' </summary>
    Public Function GetEndpointsView() As Object

        'REACHABLE means that communications are allowed.

        'ENDPOINTS is all of the devices that can receive all of the communication
        'channels that someone is reachable by (IM, video, presence, email, calls)
        'all communication events for contacts go through their endpoint.

        Return _contactEndpointsView

    End Function

#End Region

#Region "Lync Client Sub-Object Properties"


    ''' <summary>
    ''' Holds the ContactEndpoint given to its constructor. The parameterless constructor leaves it
    ''' Nothing.
    ''' </summary>
    Public Class EndpointVM

        Private ContactEndpoint As ContactEndpoint

        Public Sub New()

        End Sub


        Public Sub New(ep As ContactEndpoint)
            ContactEndpoint = ep
        End Sub

    End Class

#End Region

#Region "Events"


#End Region

#Region "Notes"


    ''' <summary>
    ''' this is where the UI thread collides with the others 
    ''' </summary>
    ''' <param name="obj"></param>
    Public Sub EWS_OnGetOutlookContactNotes(obj As Object)

        ' The DataContext is set first so that OtherNotes below is read after the new object is
        ' bound.
        ewsbinder.DataContext = obj
        ' GetDefaultView returns the shared view of the collection, so this filter applies to
        ' every control bound to OtherNotes.
        Dim cvOtherNotes = CollectionViewSource.GetDefaultView(ewsbinder.OtherNotes)
        ' Hides string notes that begin with the marker, using an ordinal (case-sensitive) match.
        ' For example, "<!-- handled here. --> called back" is hidden and "called back" is shown.
        ' Items that are not strings always pass.
        cvOtherNotes.Filter = (Function(contactnote)
                                   Dim note = TryCast(contactnote, String)
                                   If note IsNot Nothing AndAlso note.StartsWith("<!-- handled here. -->", StringComparison.Ordinal) Then
                                       Return False
                                   End If
                                   Return True
                               End Function)
        'this doesnt handle the main one, different event

    End Sub

#End Region

#Region "DataChanged"


#End Region

#Region "User Profile"
    Sub CacheCheckUserProfile()

    End Sub
#End Region

#Region "Threading Traversal Objects"
    Public ReadOnly Property TaskException As Exception
        Get
            ' Always returns Nothing.
            Return Nothing
        End Get

    End Property


    Public Event DelegateClientException(ex As Exception)

#End Region

#Region "DelegatorProxy Info"
    Public ReadOnly Property Uri() As String
        Get
            Return _delegatorClient.Uri
        End Get
    End Property
#End Region
#Region "CalendarColors"
    ''' <summary>
    ''' Holds nine slots (0 to 8), shared by all instances.
    ''' </summary>
    Public Shared userColors(0 To 8) As String


#End Region

#Region "Contact Information"
    Dim CommandLastWeekCBGroupTabGetContactNote As RelayCommand

    Private _contactEndpointsView As Object

    ''' <summary>
    ''' On first read this calls GetEndpointsView, which only returns the field, so the result is
    ''' whatever _contactEndpointsView already holds.
    ''' </summary>
    Public ReadOnly Property ContactEndpointsView() As Object
        Get
            If _contactEndpointsView Is Nothing Then
                GetEndpointsView()
            End If
            Return _contactEndpointsView

        End Get
    End Property



#End Region

#Region "UserProfileDictonary"
    Private _UPDICT As Dictionary(Of String, String)

    Public Property ProfileDictionary() As Dictionary(Of String, String)
        Get
            Return _UPDICT
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _UPDICT = value
            RaisePropertyChanged("ProfileDictionary")

        End Set
    End Property

#End Region

#Region "Delgator Proxy Information"

#Region "WrappedClient"

    Public client As ClientDualStackMixin
    Public ReadOnly Property Client2 As ClientDualStackMixin
        Get
            Return client
        End Get
    End Property

#End Region

#Region "caching and saving contact information"


    Public Function GetClient() As Object

        Return client

    End Function

#End Region

#Region "Sub-Object Properties"
    Private _delegatorClient As Microsoft.Lync.Model.DelegatorClient

    Public Property RegisteredDelegator As Microsoft.Lync.Model.DelegatorClient
        Get
            Return _delegatorClient
        End Get

        Set(ByVal value As Microsoft.Lync.Model.DelegatorClient)

            _delegatorClient = value
            RaisePropertyChanged("RegisteredDelegator")

        End Set
    End Property
#End Region

#End Region

#Region "Initialization"
    ''' <summary>
    ''' Set by each constructor to the task from InitializeClientAsync.
    ''' </summary>
    Public Property Initialization As System.Threading.Tasks.Task Implements IAsyncInitialization.Initialization

    Private _delegateclientCVM As ContactViewModel
    Private _ContactEndpoints As Object
    Public Property DelegateClientCVM As ContactViewModel
        Get
            Return _delegateclientCVM
        End Get
        Set(value As ContactViewModel)
            _delegateclientCVM = value
        End Set
    End Property


    Public ReadOnly Property InitializationComplete As Boolean
        Get
            ' True when no task was started, or when the task has finished. IsCompleted is also
            ' true for a faulted or cancelled task, so this does not mean it succeeded.
            Return (Initialization Is Nothing OrElse Initialization.IsCompleted)
        End Get
    End Property

    Public Sub New(pClient As AttendantContextProxy)
        client = DirectCast(pClient.client, ClientDualStackMixin)
        Initialization = InitializeClientAsync()

    End Sub


    Private ewsbinder As EWSBindingViewModel

    Private mainvm As ClientViewModel

    Public Sub New(dc As DelegatorClientViewModel, FrameworkClient As Framework, AttendantContextProxy As AttendantContextProxy)

        client = DirectCast(AttendantContextProxy.client, ClientDualStackMixin)
        ' RegisteredDelegator is copied before InitializeClientAsync starts, because that method
        ' reads _delegatorClient.Uri right away.
        RegisteredDelegator = dc.RegisteredDelegator

        Initialization = InitializeClientAsync()

    End Sub

    Private Async Function InitializeClientAsync() As Task


        ' Resolves the delegator's Uri to a Lync contact through the wrapped client's
        ' ContactManager.
        Dim ContactClient = ((client).ContactManager.GetContactByUri((_delegatorClient.Uri)))
        _delegateclientCVM = New ContactViewModel(ContactClient, mainvm)


        ' Awaiting the contact's own Initialization makes this task finish only after that one
        ' does. Any exception it throws surfaces through this class's Initialization.
        Await _delegateclientCVM.Initialization

    End Function



#End Region



End Class
