Imports Microsoft.Lync.Model
Imports MicroMvvm
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Threading

Imports System.Collections.Immutable
Imports System.Security.Cryptography
Imports System.IO
Imports Infralution.Localization.Wpf
Imports InplaceEditBoxLib.ViewModels
Imports InplaceEditBoxLib
Imports System.Xml
Imports Humanizer

Partial Public Class ContactViewModel
    Inherits MicroMvvm.ObservableObject
    Implements IComparable, IAsyncInitialization
#Region "Public Shared Methods and Properties And Fields"

#End Region


#Region "Private Constructor"

#Region "Private Constructors"

#End Region

    ''' <summary>
    ''' This overload also sets OCSContact from PhoneCapability, which the main constructor does not
    ''' do, and it leaves MVM unset, so CorrectTimeForContact needs the main constructor.
    ''' </summary>
    Public Sub New(__dispatcher As System.Windows.Threading.Dispatcher, newLyncContact As Microsoft.Lync.Model.Contact)

        LyncContact = newLyncContact


        ' Activity is stored before the full property load so it can be read from the moment the
        ' object exists.
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Activity, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Activity))

        'Start filling in the data on a separate thread.  Otherwise we can fetch everything up front at the beginning
        'of the program which does complicated integrations and that makes it slow to start up.
        _LyncPropertyInitialization = InitializeLyncPropertiesAsync()


        ' Only False is ever assigned here, so the setter's branch that clears OCSContact and
        ' fetches external details does not run from a constructor.
        If LyncContact.CustomGroups.Count > 0 Then  'if the contact exists in your personal directory it lets you assign extensions, external contacts do not
            IsExternalContact = False
        End If

        'can't just attach the change to the contact information or it throws an error and nothing works, same problem as "UserEnabled"
        AttachContactChangedHandler()

        ' OCSContact is True only when PhoneCapability equals 1; any other value, including
        ' Nothing, gives False.
        If LyncContact.GetContactInformation(ContactInformationType.PhoneCapability) = 1 Then
            OCSContact = True
        Else
            OCSContact = False
        End If

    End Sub

#End Region



    ''' <summary>
    ''' Each call adds one more subscription, so calling it twice makes the handler run twice per
    ''' change; RemoveContactChangedHandler removes one per call.
    ''' </summary>
    Sub AttachContactChangedHandler()
        If LyncContact IsNot Nothing Then
            AddHandler LyncContact.ContactInformationChanged, AddressOf LyncContact_ContactInformationChangedAsync
        End If
    End Sub

    Sub RemoveContactChangedHandler()

        'the contact information changed event on the lync API seems to have wide implications 
        'removing the event handler immediately to see if brings the program back to being relatively responsive
        If LyncContact IsNot Nothing Then
            ' The same AddressOf target as in AttachContactChangedHandler is required here, or the
            ' handler stays attached.
            RemoveHandler LyncContact.ContactInformationChanged, AddressOf LyncContact_ContactInformationChangedAsync
        End If
    End Sub




#Region "Public Properties"

#Region "OCSContact"

    Public Property OCSContact As Boolean
        Get
            Return _OCSContact
        End Get
        Private Set(ByVal value As Boolean)
            _OCSContact = value
            RaisePropertyChanged(Function() Me.OCSContact)
        End Set
    End Property

    Private _OCSContact As Boolean

#End Region


#Region "LyncContact_ContactInformationChanged"
    ''' <summary>
    ''' Async Sub, so exceptions from the awaited requests go to the synchronization context and not
    ''' to the Lync event source.
    ''' </summary>
    Private Async Sub LyncContact_ContactInformationChangedAsync(sender As Object, e As ContactInformationChangedEventArgs)

        Dim changedType As ContactInformationType

        ' Only the first changed type is handled when several change together; an empty list gives
        ' the enum's default value.
        changedType = e.ChangedContactInformation.FirstOrDefault()

        Dim contactinformationvalue

        ' Read before any Await, so the cached Activity below is the value at the time of the
        ' event, not after the availability request finishes.
        contactinformationvalue = LyncContact.GetContactInformation(changedType)

        'contact information has changed so request an update


        'the reason it was doing this is because an incoming call was causing disconnects while processing
        'the event.  This way the incoming call can come in and the update will happen after.  This 
        'seems to solve the problem more or less
        Select Case changedType
            Case ContactInformationType.State
                MVM.RefreshContactSubscription()

            Case ContactInformationType.ApplicationData

                'XML data is only present for external contacts, because they aren't managed
                'so it is their application data we are referring to
                Await PopulateExternalContactAsync()

            Case Else
                MVM.RefreshContactSubscription()
        End Select


        ' activty is special case that is updated more often 
        'if we add presence we want it here too probably
        Select Case changedType
            ' Only Activity is kept current here; every other cached type keeps the value from the
            ' initial load.
            Case ContactInformationType.Activity
                'need to update the immutable object with this
                _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(changedType, contactinformationvalue)
        End Select

        ' Raised for every change type, whatever branch ran above.
        RaisePropertyChanged(Function() Me.ContactExternal)
    End Sub

    ''' <summary>
    ''' Unlike the async handler, this one writes the Activity cache first and does not await the
    ''' requests, so it returns before they finish.
    ''' </summary>
    Private Sub LyncContact_ContactInformationChanged(sender As Object, e As ContactInformationChangedEventArgs)

        Dim changedType As ContactInformationType

        'this is only called for singular values not collections
        changedType = e.ChangedContactInformation.FirstOrDefault()


        'need to update the immutable object with this
        If changedType = ContactInformationType.Activity Then

            _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(changedType, LyncContact.GetContactInformation(changedType))

        End If

        'contact information has changed so request an update

        'the reason it was doing this is because an incoming call was causing disconnects while processing
        'the event.  This way the incoming call can come in and the update will happen after.  This 
        'seems to solve the problem more or less
        Select Case changedType
            Case ContactInformationType.State
                MVM.RefreshContactSubscription()

            Case ContactInformationType.ApplicationData

                'XML data is only present for external contacts, because they aren't managed
                'so it is their application data we are referring to
                PopulateExternalContactAsync()

            Case Else
                MVM.RefreshContactSubscription()
        End Select


        RaisePropertyChanged(Function() Me.ContactExternal)
    End Sub

#End Region

#End Region

#Region "IsExternalContact"

    Public Property IsExternalContact As Boolean
        Get
            Return _IsExternalContact
        End Get
        Private Set(ByVal value As Boolean)
            ' Setting True clears OCSContact and starts the external endpoint load without waiting
            ' for it; setting False leaves OCSContact as it is.
            If value Then
                OCSContact = False 'no OCS personal contacts?

                PopulateExternalContactAsync()

            End If

            _IsExternalContact = value
            RaisePropertyChanged(Function() Me.IsExternalContact)
        End Set
    End Property

    Private _IsExternalContact As Boolean

#End Region

#Region "ContactExternal"


    Private _contactExternal As ContactExternal

    Private Async Sub ContactExternal_PropertyChangedAsync(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only refreshes the xml model while ContactExternalInitialized is False, whereas
        ' PropertyChanging below refreshes every time.
        If Not ContactExternalInitialized Then
            Await UpdateXmlmodelAsync()
        End If
    End Sub



    Private Async Sub ContactExternal_ProperyChangingAsync()
        Await UpdateXmlmodelAsync()
    End Sub

#End Region

#Region "ContactReadyCalls"

    Private _ContactReadyCalls As Integer

    Public Property ContactReadyCalls() As Integer
        Get
            Return _ContactReadyCalls
        End Get

        Set(ByVal value As Integer)
            _ContactReadyCalls = value
            RaisePropertyChanged(Function() Me.ContactReadyCalls)

        End Set


    End Property


    Public Sub ContactReadyCallsChanged()
        ' Goes through the property so a change notification is raised; at Integer.MaxValue the
        ' increment throws OverflowException while integer overflow checks are on.
        ContactReadyCalls = ContactReadyCalls + 1
    End Sub

#End Region

#Region "ContactLongTermMissed"

    Private _ContactLongTermMissed As Integer

    Public Property ContactLongTermMissed() As Integer
        Get
            Return _ContactLongTermMissed
        End Get

        Set(ByVal value As Integer)
            _ContactLongTermMissed = value
            RaisePropertyChanged(Function() Me.ContactLongTermMissed)

        End Set


    End Property

    Public Sub ContactLongTermMissedChanged()
        ContactLongTermMissed = ContactLongTermMissed + 1
    End Sub

#End Region

#Region "ContactAnyGroup"
    ''' <summary>
    ''' The number of calls involving any group that the call may or may not be involved with
    ''' </summary>

    Private _ContactAnyGroup As Integer

    Public Property ContactAnyGroup() As Integer
        Get
            Return _ContactAnyGroup
        End Get

        Set(ByVal value As Integer)
            _ContactAnyGroup = value
            RaisePropertyChanged(Function() Me.ContactAnyGroup)
        End Set


    End Property

    Public Sub ContactAnyGroupChanged()
        ContactAnyGroup = ContactAnyGroup + 1
    End Sub



#End Region

#Region "INITIALIZATION"


    Public ReadOnly Property InitializationComplete As Boolean
        Get
            ' True also when no load was ever started.
            Return (_LyncPropertyInitialization Is Nothing OrElse _LyncPropertyInitialization.IsCompleted)
        End Get
    End Property

    ''' <summary>
    ''' Gets or Initializes the Lync Properties of the ContactViewModel.
    ''' Occurs on a separate thread while the program is running to load the additional data from the contact
    ''' i.e. EmailAddress.  This call is put aside to initialize off of the "UI" thread.
    ''' </summary>
    Public ReadOnly Property LyncInitialization As Task
        Get
            If _LyncPropertyInitialization Is Nothing Then
                ' Starts the load on first access only; later reads return the same task, finished
                ' or not.
                _LyncPropertyInitialization = InitializeLyncPropertiesAsync()
            End If
            Return _LyncPropertyInitialization

        End Get

    End Property

    ''' <summary>
    ''' There is no Await in this body, so it runs to the end on the caller's thread and returns an
    ''' already finished task; any exception from the Lync calls is stored in that task rather than
    ''' thrown.
    ''' </summary>
    Private Async Function InitializeLyncPropertiesAsync() As Task


        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.LocationName, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.LocationName))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.DisplayName, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.DisplayName))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.EmailAddresses, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.EmailAddresses))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.FirstName, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.FirstName))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.LastName, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.LastName))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.DisplayNameInternal, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.DisplayNameInternal))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.State, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.State))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Title, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Title))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Department, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Department))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Groups, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Groups))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.PhoneNumber, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.PhoneNumber))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.WorkPhoneNumber, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.WorkPhoneNumber))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.MobilePhoneNumber, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.MobilePhoneNumber))
        ' Cached here, but the constructor that sets OCSContact reads PhoneCapability directly
        ' from the contact.
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.PhoneCapability, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.PhoneCapability))

        ' Overwrites the Activity value that the constructor stored just before.
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Activity, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Activity))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.ContactEndpoints, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.ContactEndpoints))
        ' Read from the cache by ContactPhotoImage, CorrectTimeForContact, Contains and AutomaticLocation.
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Photo, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Photo))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Country, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Country))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.ReachableContactEndpoints, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.ReachableContactEndpoints))
        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.AutomaticLocation, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.AutomaticLocation))

    End Function

    Private Async Function InitializeContactViewModel(contact As Microsoft.Lync.Model.Contact, mvm As MainViewModel) As Task
        ' Replaces the contact the properties are read from; the cache is written into the same
        ' dictionary, so keys not reloaded keep their old values.
        LyncContact = contact

        _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(Microsoft.Lync.Model.ContactInformationType.Activity, LyncContact.GetContactInformation(Microsoft.Lync.Model.ContactInformationType.Activity))

        Await InitializeLyncPropertiesAsync()
    End Function

    Private Async Function InitializeFromContactTaskAsync(contactTask As Task(Of Microsoft.Lync.Model.Contact), mvm As MainViewModel) As Task
        ' A faulted or cancelled contactTask ends this method here, before any property is loaded.
        Dim resolvedContact = Await contactTask

        Await InitializeContactViewModel(resolvedContact, mvm)
    End Function

#Region "comment"



    Public Property ContactImage As Object



    Public ReadOnly Property ContactPhotoImage As System.Windows.Media.Imaging.BitmapImage
        Get
            If _ContactInformation_Immutable(Microsoft.Lync.Model.ContactInformationType.Photo) IsNot Nothing Then

                Return _ContactInformation_Immutable(Microsoft.Lync.Model.ContactInformationType.Photo)
            Else
                Return Nothing

            End If

        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Keeps the latest time ever given: after setting 10:00 and then 09:00 the value stays 10:00.
    ''' The unset value equals DateTime.MinValue, so the first assignment is always taken.
    ''' </summary>
    Public Property ews_LastLoggedCommunication As DateTime
        Get
            Return _ews_LastLoggedCommunication
        End Get
        Set(value As DateTime)
            If _ews_LastLoggedCommunication = Nothing Then
                _ews_LastLoggedCommunication = value
            ElseIf value > _ews_LastLoggedCommunication Then
                _ews_LastLoggedCommunication = value

            End If

        End Set
    End Property
    Private _ews_LastLoggedCommunication As DateTime = Nothing

#Region "Correct time for Contact"

    ''' <summary>
    ''' This can return "less accurate" times if they haven't made a call and there answering machine hasn't been accessed.
    ''' </summary>
    Public ReadOnly Property CorrectTimeForContact() As DateTime 'used for ringing calling
        Get

            ' The result is the current moment in the contact's zone, converted from the
            ' receptionist's own Lync time zone rather than from the Windows zone; with the
            ' receptionist on UTC-5 and the contact on UTC+1, 09:00 becomes 15:00.
            Dim contactTimeZoneName As String = Nothing
            Dim contactCountryName As String = Nothing

            Dim mydateTime As DateTime = DateTime.Now()
            Dim UTCTime As DateTime = DateTime.UtcNow


            ' Needs MVM, which only the main constructor sets.
            Dim myTZName As String = MVM.client.Self.Contact.GetContactInformation(ContactInformationType.MyTimeZone)

            Dim CONTACTcountry = _ContactInformation_Immutable(ContactInformationType.Country)


            Dim contactTimeZoneObject As System.TimeZoneInfo = LyncTimeZoneConverter.GetWindowsTimeZoneFromLyncTimeZone(LyncContact.GetContactInformation(ContactInformationType.TimeZone))

            If contactTimeZoneObject Is Nothing Then

                CultureManager.GetCountrySpecializedName(contactCountryName, CONTACTcountry)

                contactTimeZoneName = LyncContact.GetContactInformation(ContactInformationType.TimeZone) & "Standard Time"
                contactTimeZoneObject = Nothing
            Else

                contactTimeZoneName = LyncContact.GetContactInformation(ContactInformationType.TimeZone) & "Standard Time"
            End If

            Dim mytimezoneinfo As TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById(TimeZoneNameConverter.myMapTimeZoneId(myTZName))

            Dim timeZoneInfo As TimeZoneInfo


            timeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(TimeZoneNameConverter.myMapTimeZoneId(contactTimeZoneName))

            If timeZoneInfo IsNot Nothing Then
                Return TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(mydateTime, DateTimeKind.Unspecified), mytimezoneinfo, timeZoneInfo)

            Else
                Return UTCTime.AddHours(-8.0)

            End If



        End Get


    End Property

    ''' <summary>
    ''' Converts a time read in ctimezone to this machine's zone; 15:00 in a UTC+1 zone on a UTC-5
    ''' machine gives 09:00. TimeZoneInfo.ConvertTime throws ArgumentException when ContactTime has
    ''' Kind Local and ctimezone is not the local zone.
    ''' </summary>
    Public Shared Function ConvertTimeToLocal(ctimezone As TimeZoneInfo, ContactTime As DateTime) As DateTime

        Return TimeZoneInfo.ConvertTime(ContactTime, ctimezone, TimeZoneInfo.Local)

    End Function

#End Region

    Public Property ContactWithHighestRoutingPriority As Integer




    ''' <summary>
    ''' Async Sub, so a failure fetching endpoints surfaces on the synchronization context; the list
    ''' is replaced as a whole so bindings see one change.
    ''' </summary>
    Private Async Sub UpdateEndpointInformation()
        'for delegator contacts that are internal to OCS contacts the availability changes
        'for external contacts the contact information changes
        Endpoints = Await GetContactInformationEndpoints()
        RaisePropertyChanged(Function() Me.Endpoints)
    End Sub


    Public Property EWSContactNote_Updated As String
        Get
            Return If(_ewsContactNote_Updated, _ewsContactNote)
        End Get
        Set(value As String)
            _ewsContactNote_Updated = value
            ' Any assignment, even of unchanged text, marks pending changes; nothing in this class
            ' sets the flag back to False.
            EWSContactPendingChanges = True

        End Set

    End Property

    Private _ewsContactNote_Updated As String


    Public Property EWSContactPendingChanges As Boolean



#Region "GetContactNotes"

    Private Account As String
    Private _personaState As String
    Private contact As Contact

    Public Property contactImageUri As String
        Get
            Return _ContactImageUri
        End Get
        Set(value As String)
            _ContactImageUri = value
        End Set
    End Property

    Public Property _ContactImageUri As String


#End Region



#Region "Get/Set EWS Contact Var"


    ''' <summary>
    ''' Waits for the Lync property load first so the Exchange lookup runs after the contact's data
    ''' is in place.
    ''' </summary>
    Private Async Sub GetEwsContactModelAsync()

        If _lyncContactInitialization IsNot Nothing Then
            Await _lyncContactInitialization
        End If

        'cache all of the ews information if getting it from exchange is slow
        'otherwise call out to exchange directly
        ews_getcontactnotetask = EWSManager.Current.GetOutlookContactNotes(LyncContact.Uri)

        'we want something to update this contactnote.  some kind of intradependency should make a note current
        Dim ewsresults = Await ews_getcontactnotetask

        ' A Nothing result leaves the previous note and sync flag as they were.
        If ewsresults IsNot Nothing Then
            EWSContactInSync = ewsresults.Item1
            _ewsContactNote = ewsresults.Item2

            ' The note text is stored even when out of sync, but the UI is only told about it when
            ' the result says it is in sync.
            If EWSContactInSync Then
                RaisePropertyChanged("EWSContactNote")
            End If

        End If

    End Sub


    ''' <summary>
    ''' The saved text is not copied into _ewsContactNote; only the sync flag follows the save
    ''' result, and the notification is raised whether the save succeeded or not.
    ''' </summary>
    Private Async Sub SaveEwsContactModelAsync(ByVal _contactNote As String)

        If _lyncContactInitialization IsNot Nothing Then
            Await _lyncContactInitialization
        End If

        ews_savecontactnotetask = EWSManager.Current.SaveOutlookContactNote(LyncContact.Uri, _contactNote)

        EWSContactInSync = Await ews_savecontactnotetask

        RaisePropertyChanged("EWSContactNote")

    End Sub


#End Region

    ''' <summary>
    ''' Each source is tried on its own so a failure in one still lets the others add their
    ''' endpoints; if anything escapes, Endpoints keeps its previous list. Order in the list is work
    ''' phone, mobile phone, then Lync and voicemail endpoints.
    ''' </summary>
    Private Async Function PopulateExternalContactAsync() As Task

        Try
            Dim items = ImmutableList.CreateBuilder(Of ContactEndpointViewModel)

            If ContactExternal IsNot Nothing Then

                Try
                    If TypeOf ContactExternal Is ContactExternal_GAL Then
                        Dim galContact = DirectCast(ContactExternal, ContactExternal_GAL)

                        ' PersonaFilled makes the Exchange persona lookup happen at most once per
                        ' GAL contact.
                        If Not galContact.PersonaFilled Then

                            'we are getting this information from exchange
                            galContact = Await EWSManager.Current.GetEWSPersona(galContact, CancellationToken.None)
                            galContact.PersonaFilled = True
                            ' The property's setter tells the views of the filled persona.
                            ContactExternal = galContact

                        End If

                    End If
                Catch ex As Exception
                    'keep trying
                End Try

                Try
                    'these need to happen on the UI thread

                    If Not String.IsNullOrEmpty(ContactExternal.WorkPhone) Then
                        items.Add(New ContactEndpointViewModel(LyncContact.CreateContactEndpoint(ContactExternal.WorkPhone), Microsoft.Lync.Model.ContactEndpointType.WorkPhone))
                    End If
                Catch ex As Exception
                    'keep trying
                End Try

                Try
                    If Not String.IsNullOrEmpty(ContactExternal.MobilePhone) Then
                        items.Add(New ContactEndpointViewModel(LyncContact.CreateContactEndpoint(ContactExternal.MobilePhone), Microsoft.Lync.Model.ContactEndpointType.MobilePhone))

                    End If
                Catch ex As Exception
                    'keep trying
                End Try

                Dim ContactEndpoints = GetContactInformation(ContactInformationType.ContactEndpoints)

                If ContactEndpoints IsNot Nothing Then
                    For Each endpointObject In ContactEndpoints
                        Dim ce = TryCast(endpointObject, ContactEndpoint)

                        If ce IsNot Nothing Then
                            ' When there is external contact data, only Lync and voicemail
                            ' endpoints are taken from Lync, because the phone numbers come from
                            ' the external data above.
                            If ce.Type = ContactEndpointType.Lync OrElse ce.Type = ContactEndpointType.VoiceMail Then
                                items.Add(New ContactEndpointViewModel(ce))
                            End If
                        End If
                    Next

                End If

            Else
                'external contacts don't have to have endpoints, the endpoint in the data structure is for the delegator
                'but if they do then we need to add them here too.
                Dim ContactEndpoints = GetContactInformation(ContactInformationType.ContactEndpoints)

                If ContactEndpoints IsNot Nothing Then

                    For Each endpointObject In ContactEndpoints
                        Dim ce = TryCast(endpointObject, ContactEndpoint)

                        If ce IsNot Nothing Then
                            ' Without external data every endpoint type Lync reports is kept.
                            items.Add(New ContactEndpointViewModel(ce))
                        End If
                    Next
                End If
            End If


            Endpoints = items.ToImmutable

        Catch ex As Exception

        End Try

    End Function


    Public ReadOnly Property LastNameHint As String
        Get
            Return _ContactInformation_Immutable(ContactInformationType.LastName)
        End Get
    End Property
    Public ReadOnly Property FirstNameHint As String
        Get

            Return _ContactInformation_Immutable(ContactInformationType.FirstName)
        End Get
    End Property
#Region "GAL Contact Code"

#Region "Contains and Does Not Contain an Extension"

    ''' <summary>
    ''' Matches by suffix of the endpoint display name, so "1234" also matches "x91234"; an empty
    ''' extension matches any endpoint, Nothing throws ArgumentNullException, and an endpoint with
    ''' no display name throws NullReferenceException.
    ''' </summary>
    Public Function Contains(ByVal extension As String) As Boolean
        Dim ContactReachableEndPoints = _ContactInformation_Immutable(Microsoft.Lync.Model.ContactInformationType.ReachableContactEndpoints)

        If ContactReachableEndPoints IsNot Nothing Then
            If DirectCast(ContactReachableEndPoints, IEnumerable).OfType(Of ContactEndpoint)().Where(Function(cep As ContactEndpoint) cep.DisplayName.EndsWith(extension)).FirstOrDefault IsNot Nothing Then
                Return True
            End If
        End If

        Return False
    End Function
#End Region

#End Region

#Region "AutomaticLocation"
    Public ReadOnly Property AutomaticLocation As AutomaticLocation
        Get
            Return _ContactInformation_Immutable(Microsoft.Lync.Model.ContactInformationType.AutomaticLocation)
        End Get
    End Property
#End Region



    ''' <summary>
    ''' Leaves LyncContact unset; only members that never touch it can be used on such an instance.
    ''' </summary>
    Public Sub New()

    End Sub


#Region "IcomparableCode"


#End Region


#Region "SubSetted Lyncontact Information Collection"
    ''' <summary>
    ''' Reading a key that was never stored through the indexer throws KeyNotFoundException, so only
    ''' types written by the initial load or the Activity updates can be read that way. Every update
    ''' makes a new dictionary, so readers holding the old one never see a half-written change.
    ''' </summary>
    Private _ContactInformation_Immutable As ImmutableDictionary(Of ContactInformationType, Object) = (New Dictionary(Of Microsoft.Lync.Model.ContactInformationType, Object)).ToImmutableDictionary
#End Region

#Region "Dispatcher"

    Private ThreadUI As System.Windows.Threading.Dispatcher
#End Region
End Class
