' Presents one Lync contact to the UI by turning presence, calendar, profile and related-people
' data into bindable properties. Most simple properties read one ContactInformationType value
' through the shared lookup helpers; the typed ones catch failures, log them through
' LogPropertyException and return a neutral value. Derived properties register their inputs with
' myNotificationChainManager, so a change in an input can also be announced for the property built
' from it. Button lists and the assistant lookup are built on first read and then cached, and they
' rely on _mvm for layout templates and for refreshing the contact subscription.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Immutable
Imports System.Windows.Data
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports Microsoft.Lync.Model
Imports TalsaRen.Model
Imports Nito.AsyncEx
Imports NLog

Partial Public Class ContactViewModel
    Inherits MicroMvvm.ObservableObject
    Implements IComparable, IAsyncInitialization

    Private _ContactCardInformation As String
    Private disposed As Boolean
    ''' <summary>
    ''' Holds contact values keyed by information type, so one contact can hold values of different
    ''' runtime types, such as strings, streams, dates and enum values.
    ''' </summary>
    Private _ContactInformation As Dictionary(Of ContactInformationType, Object)

    Private _mvm As MainViewModel
    Private _t1 As Threading.Timer
    Private _contextMenuItems As ObservableCollection(Of ContextMenuItemViewModel)

    ''' <summary>
    ''' A compile-time constant, so every instance uses the same retrieval mode, and changing it
    ''' means rebuilding.
    ''' </summary>
    Private Const ContactPropertyRetrievalMethod As ContactPropertyRetrievalType = ContactPropertyRetrievalType.LocalCache_SingleMode
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Holds one notification chain per property name; CreateOrGet returns the same chain on every
    ''' read, so each property's dependencies are attached to one shared chain.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As New NotificationChainManager

#Region "Constructors"

    Private _contactViewModelInitialized As Boolean

    Private _lynccontact As Contact

#End Region

#Region "contact properties"

    Private _cvsContextMenuItems As CollectionViewSource

    Private _selectedEndPoint As ContactEndpoint
    Private _showContactNumbers As Boolean

    Private _ep As IImmutableList(Of ContactEndpointViewModel)
    Private _defaultContactLayoutButtonList_Tile As List(Of ContactLayoutButtonBase)
    Private _defaultContactLayoutButtonList_List As List(Of ContactLayoutButtonBase)
    Private _configurableContactLayout_ButtonList As List(Of ContactLayoutButtonBase)

#End Region

#Region "Related People"
    ''' <summary>
    ''' Wraps the assistant lookup task so bindings can watch its status and result. It stays
    ''' Nothing until Assistant is first read.
    ''' </summary>
    Private _assistant As INotifyTaskCompletion(Of List(Of ContactViewModel))
    ''' <summary>
    ''' Set before the lookup starts, so the assistant is fetched at most once per instance.
    ''' </summary>
    Private assistantfilled As Boolean

    Private _listofmanagersmanager As List(Of ContactViewModel)
    Private _listofmanagers As List(Of ContactViewModel)
    Private _listofpeers As List(Of ContactViewModel)
    Private _listofdirectreports As List(Of ContactViewModel)
    ''' <summary>
    ''' Guards the filling of the related-people lists against overlapping runs.
    ''' </summary>
    Private _relatedlistsfilling As Boolean
#End Region

#Region "Async Creation Tasks"
    Private _LyncPropertyInitialization As Task
    Private _LyncContactInitialization As Task(Of Contact)
#End Region

#Region "Exchange Properties"

    Private _ewsContactInSync As Boolean
    Private _ewsContact As Microsoft.Exchange.WebServices.Data.Contact
    Private _ewsContactNote As String
    Private ews_getcontactnotetask As Task(Of Tuple(Of Boolean, String))
    Private ews_savecontactnotetask As Task(Of Boolean)
    Private _ewsContactDBVM As INotifyTaskCompletion(Of EWSContactDBViewModel)

#End Region

#Region "Calendar Presence"
    Private TimeContactAvailabilityLastRetrieved As Date
    Private _contactAvailabilityList As INotifyTaskCompletion(Of List(Of EWSContactAvailability))
    ''' <summary>
    ''' An AsyncLock from Nito.AsyncEx lets async code hold an exclusive section across awaits,
    ''' which a SyncLock block cannot do.
    ''' </summary>
    Private ReadOnly _mutex As New AsyncLock
#End Region

#Region "MainWindow Observable Collections"

    ''' <summary>
    ''' Names the nine profile field types grouped as external fields, from display name through
    ''' office.
    ''' </summary>
    Private listofContactExternalFields As New List(Of ContactInformationType) From {ContactInformationType.DisplayName, ContactInformationType.FirstName, ContactInformationType.LastName, ContactInformationType.EmailAddresses, ContactInformationType.JobTitle, ContactInformationType.Department, ContactInformationType.Company, ContactInformationType.Location, ContactInformationType.Office}
    Private _buildContactEndpointVMListTask As Task

#End Region

    ''' <summary>
    ''' Reads the shared MainViewModel.Current instance on every call rather than the _mvm field.
    ''' </summary>
    Public ReadOnly Property MVM As MainViewModel
        Get
            Return MainViewModel.Current
        End Get
    End Property

    Public ReadOnly Property HasRelatedPeople As Boolean
        Get

            ' Registers the five related-people values as dependencies of HasRelatedPeople, so a
            ' notification for any of them can also notify this property.
            myNotificationChainManager.CreateOrGet(NameOf(HasRelatedPeople)).Configure(
                Sub(chainer As NotificationChain)
                    chainer.AddDependentTaskMonitor(Of List(Of ContactViewModel))(NameOf(ListOfManagers), ListOfManagers).
                        AddDependentTaskMonitor(Of List(Of ContactViewModel))(NameOf(ListOfManagersManager), ListOfManagersManager).
                        AddDependentTaskMonitor(Of List(Of ContactViewModel))(NameOf(ListOfDirectReports), ListOfDirectReports).
                        AddDependentTaskMonitor(Of List(Of ContactViewModel))(NameOf(ListOfPeers), ListOfPeers).
                        AddDependentTaskMonitor(Of List(Of ContactViewModel))(NameOf(Assistant), Assistant)
                End Sub).Finish()

            ' With ?. a missing list yields Nothing, and Nothing > 0 is Nothing, which OrElse
            ' treats as False. So a Nothing list counts as empty here, not as an error.
            If ListOfManagers?.Count > 0 _
                OrElse ListOfManagersManager?.Count > 0 _
                OrElse ListOfDirectReports?.Count > 0 _
                OrElse ListOfPeers?.Count > 0 _
                OrElse Assistant?.Result IsNot Nothing Then

                Return True

            Else
                Return False

            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows calendar info while the availability lookup has no result, or when the result has
    ''' entries. It returns False only when the result is an empty list.
    ''' </summary>
    Public ReadOnly Property HasCalendarInfo As Boolean
        Get

            myNotificationChainManager.CreateOrGet(NameOf(HasCalendarInfo)).Configure(
               Sub(chainer As NotificationChain)
                   chainer.
                               AddDependentTaskMonitor(Of List(Of EWSContactAvailability))(NameOf(ContactAvailabilityList), ContactAvailabilityList)

               End Sub).Finish()

            If ContactAvailabilityList?.Result Is Nothing OrElse ContactAvailabilityList?.Result.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Declared without As, so the property's type is Object boxing the Boolean flag.
    ''' </summary>
    ReadOnly Property ContactViewModelInitialized
        Get
            Return _contactViewModelInitialized

        End Get
    End Property

    ''' <summary>
    ''' Assigning this property raises no change notification, so bindings to LyncContact only see
    ''' the value it had when they first read it.
    ''' </summary>
    Property LyncContact As Contact
        Get
            Return _lynccontact
        End Get
        Private Set(value As Contact)
            _lynccontact = value
        End Set
    End Property

    ''' <summary>
    ''' Has a private setter, so only this class replaces the external contact. PropertyBag and
    ''' AssistantName read through it.
    ''' </summary>
    Property ContactExternal As ContactExternal
        Get
            Return _contactExternal
        End Get
        Private Set(value As ContactExternal)
            _contactExternal = value
            RaisePropertyChanged(NameOf(ContactExternal))
        End Set
    End Property

    ''' <summary>
    ''' Merges the related lists in this order: managers' managers, managers, peers, then direct
    ''' reports. The assistant is left out. Union keeps the first occurrence and drops later entries
    ''' equal under the default comparer. For example, managers [A] and peers [B, A] give [A, B].
    ''' Lists that are Nothing are skipped, so the result is never Nothing.
    ''' </summary>
    ReadOnly Property RelatedPeopleList As List(Of ContactViewModel)
        Get
            ' Starting from an empty list lets each Union be chained without a null check on the
            ' running result.
            Dim l As IEnumerable(Of ContactViewModel) = New List(Of ContactViewModel)

            If _listofmanagersmanager IsNot Nothing Then l = l.Union(_listofmanagersmanager)
            If _listofmanagers IsNot Nothing Then l = l.Union(_listofmanagers)

            If _listofpeers IsNot Nothing Then l = l.Union(_listofpeers)
            If _listofdirectreports IsNot Nothing Then l = l.Union(_listofdirectreports)

            Return l.ToList
        End Get
    End Property

    Property CvsContextMenuItems As CollectionViewSource
        Get
            Return _cvsContextMenuItems
        End Get
        Set(value As CollectionViewSource)
            _cvsContextMenuItems = value
            RaisePropertyChanged(NameOf(CvsContextMenuItems))
        End Set
    End Property

    ''' <summary>
    ''' Exposes the source's view. It is Nothing until CvsContextMenuItems is assigned.
    ''' </summary>
    ReadOnly Property ContextMenuItems As ICollectionView
        Get
            Return CvsContextMenuItems?.View
        End Get
    End Property

#Region "Local Properties"

    Property SelectedEndPoint As ContactEndpoint
        Get

            Return _selectedEndPoint
        End Get
        Set(value As ContactEndpoint)
            ' Assigning Nothing leaves the current selection and the number display as they are.
            If value Is Nothing Then
                'do nothing
            Else

                _selectedEndPoint = value
                ' Picking an endpoint hides the number list. That change raises ShowContactNumbers
                ' before SelectedEndPoint is raised.
                ShowContactNumbers = False

                RaisePropertyChanged(NameOf(SelectedEndPoint))
            End If
        End Set
    End Property

    Property ShowContactNumbers As Boolean
        Get
            Return _showContactNumbers
        End Get
        Set(value As Boolean)
            _showContactNumbers = value
            RaisePropertyChanged(NameOf(ShowContactNumbers))
        End Set
    End Property
#End Region

#Region "Lync Object Extensions"

    Public ReadOnly Property [Uri] As String
        Get
            Try

                ' Any exception, including one from a Nothing LyncContact, is logged and turned
                ' into an empty string.
                Return Me.LyncContact.Uri
            Catch ex As Exception
                LogPropertyException(NameOf([Uri]), ex)
                Return String.Empty

            End Try
        End Get
    End Property

#End Region

#Region "Phone Number/Endpoint"

    ''' <summary>
    ''' The list is immutable, so an update has to assign a whole new list. That assignment is what
    ''' raises the notification.
    ''' </summary>
    Property Endpoints As IImmutableList(Of ContactEndpointViewModel)
        Get
            Return _ep
        End Get
        Private Set(value As IImmutableList(Of ContactEndpointViewModel))
            _ep = value
            RaisePropertyChanged(NameOf(Endpoints))
        End Set
    End Property

#End Region

#Region "Configurable Contact Layout"

    ''' <summary>
    ''' The first read configures the line's chain from template 1 of the main view model. After
    ''' IsFinished becomes True, later reads only rebuild the string from the same template.
    ''' </summary>
    ReadOnly Property ConfigurableContactLayout_TextLine1 As String

        Get
            If myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine1)).IsFinished = False Then
                ConfigureCustomContactLayoutTemplate(myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine1)), _mvm.ConfigurableContactLayoutTextLineTemplate1)
            End If

            Return BuildCustomContactLayoutString(_mvm.ConfigurableContactLayoutTextLineTemplate1)
        End Get

    End Property

    ReadOnly Property ConfigurableContactLayout_TextLine2 As String

        Get
            If myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine2)).IsFinished = False Then
                ConfigureCustomContactLayoutTemplate(myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine2)), _mvm.ConfigurableContactLayoutTextLineTemplate2)
            End If

            Return BuildCustomContactLayoutString(_mvm.ConfigurableContactLayoutTextLineTemplate2)
        End Get

    End Property

    ReadOnly Property ConfigurableContactLayout_TextLine3 As String

        Get
            If myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine3)).IsFinished = False Then
                ConfigureCustomContactLayoutTemplate(myNotificationChainManager.CreateOrGet(NameOf(ConfigurableContactLayout_TextLine3)), _mvm.ConfigurableContactLayoutTextLineTemplate3)
            End If

            Return BuildCustomContactLayoutString(_mvm.ConfigurableContactLayoutTextLineTemplate3)
        End Get

    End Property

#End Region

#Region "Default Contact Layout"
    ''' <summary>
    ''' Built on first read with seven buttons, each bound to this contact, and then cached. Later
    ''' reads return the same list instance.
    ''' </summary>
    ReadOnly Property DefaultContactLayoutButtonList_Tile As List(Of ContactLayoutButtonBase)
        Get
            'primary Call, Voicemail, Mobile, IM, Email, Call Me Back reminder, Calendar

            If _defaultContactLayoutButtonList_Tile Is Nothing Then
                _defaultContactLayoutButtonList_Tile = New List(Of ContactLayoutButtonBase)
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonStartCallSmart(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonStartCallVoicemail(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonStartCallMobile(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonStartIM(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonSendEmail(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonStartEmailCallBackReminder(Me))
                _defaultContactLayoutButtonList_Tile.Add(New ContactLayoutButtonOpenOutlookCalendar(Me))

            End If

            Return _defaultContactLayoutButtonList_Tile

        End Get
    End Property

    ''' <summary>
    ''' Has the same lazy build as the tile list, but with six buttons, because the send-email
    ''' button is left out.
    ''' </summary>
    ReadOnly Property DefaultContactLayoutButtonList_List As List(Of ContactLayoutButtonBase)
        Get
            'primary Call, Voicemail, Mobile, IM, Call Me Back reminder, Calendar

            If _defaultContactLayoutButtonList_List Is Nothing Then
                _defaultContactLayoutButtonList_List = New List(Of ContactLayoutButtonBase)
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonStartCallSmart(Me))
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonStartCallVoicemail(Me))
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonStartCallMobile(Me))
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonStartIM(Me))
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonStartEmailCallBackReminder(Me))
                _defaultContactLayoutButtonList_List.Add(New ContactLayoutButtonOpenOutlookCalendar(Me))

            End If

            Return _defaultContactLayoutButtonList_List

        End Get
    End Property
#End Region

#Region "Configurable Layout"
    ''' <summary>
    ''' Built from the main view model's template in template order. If the template is Nothing or
    ''' empty, the field stays Nothing and this returns Nothing, and the template is checked again
    ''' on the next read. Once a list is built it is not rebuilt, even if the template changes.
    ''' </summary>
    ReadOnly Property ConfigurableContactLayout_ButtonList As List(Of ContactLayoutButtonBase)
        Get
            If _configurableContactLayout_ButtonList Is Nothing Then
                If _mvm.ConfigurableContactLayoutButtonListTemplate?.Count > 0 Then
                    _configurableContactLayout_ButtonList = New List(Of ContactLayoutButtonBase)
                    ' Each entry adds one button, so repeated types add repeated buttons. For
                    ' example, [Email, Smart, Email] gives three buttons.
                    For Each buttontype As ConfigurableContactLayoutButtonTypes In _mvm.ConfigurableContactLayoutButtonListTemplate
                        Select Case buttontype
                            Case ConfigurableContactLayoutButtonTypes.Smart
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallSmart(Me))
                            Case ConfigurableContactLayoutButtonTypes.Voicemail
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallVoicemail(Me))
                            Case ConfigurableContactLayoutButtonTypes.Mobile
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallMobile(Me))
                            Case ConfigurableContactLayoutButtonTypes.IM
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartIM(Me))
                            Case ConfigurableContactLayoutButtonTypes.Email
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonSendEmail(Me))
                            Case ConfigurableContactLayoutButtonTypes.CallBack
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartEmailCallBackReminder(Me))
                            Case ConfigurableContactLayoutButtonTypes.Calendar
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonOpenOutlookCalendar(Me))
                            Case ConfigurableContactLayoutButtonTypes.Work
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallWork(Me))
                            Case ConfigurableContactLayoutButtonTypes.Other
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallOther(Me))
                            Case ConfigurableContactLayoutButtonTypes.Home
                                _configurableContactLayout_ButtonList.Add(New ContactLayoutButtonStartCallHome(Me))
                            ' Button types not listed above add nothing, so the list can be
                            ' shorter than the template.
                            Case Else
                                'do not add any buttons.
                        End Select
                    Next

                End If
            End If
            Return _configurableContactLayout_ButtonList
        End Get
    End Property
#End Region

#Region "Extentions of Lync Objects"

    ReadOnly Property Activity As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Activity)

        End Get
    End Property

    ReadOnly Property ActivityId As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.ActivityId)

        End Get
    End Property

    ''' <summary>
    ''' Returns ContactAvailability.None when no value is stored. A failed cast is logged and also
    ''' returns None.
    ''' </summary>
    ReadOnly Property Availability As ContactAvailability
        Get

            Try
                Dim currentAvailability = ContactAvailability.None
                Dim _avail = GetContactInformation(ContactInformationType.Availability)

                If _avail IsNot Nothing Then
                    ' DirectCast needs the stored object to unbox to ContactAvailability.
                    currentAvailability = DirectCast(_avail, ContactAvailability)
                End If
                Return currentAvailability
            Catch ex As Exception
                LogPropertyException(NameOf(Availability), ex)
                Return ContactAvailability.None

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Depends on the calendar availability list, so a change in that list can re-announce this
    ''' text. The text is the enum member name of Availability.
    ''' </summary>
    ReadOnly Property AvailabilityString As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(AvailabilityString)).Configure(
              Sub(chainer As NotificationChain)
                  chainer.AddDependentTaskMonitor(Of List(Of EWSContactAvailability))(NameOf(ContactAvailabilityList), ContactAvailabilityList)

              End Sub).Finish()

            Return Availability.ToString
        End Get
    End Property

#Region "contact information taken directly from LyncContact object"
    ''' <summary>
    ''' Builds a new list on every read. If reading the groups throws, the exception is logged and
    ''' the names gathered so far are returned.
    ''' </summary>
    ReadOnly Property ContactCustomGroups As List(Of String)
        Get
            Dim grouplist = New List(Of String)
            Try
                If LyncContact.CustomGroups IsNot Nothing AndAlso LyncContact.CustomGroups.Count > 0 Then
                    For Each g As Microsoft.Lync.Model.Group.Group In LyncContact.CustomGroups
                        grouplist.Add(g.Name)
                    Next
                End If
            Catch ex As Exception
                LogPropertyException(NameOf(ContactCustomGroups), ex)
            End Try

            Return grouplist
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns False when no value is stored. A stored value that is not a Boolean makes DirectCast
    ''' throw, and that is logged and also gives False.
    ''' </summary>
    ReadOnly Property IsOutOfOffice As Boolean
        Get
            Try
                Dim outoffice = GetContactInformation(ContactInformationType.IsOutOfOffice)
                If outoffice Is Nothing Then Return False
                Return DirectCast(outoffice, Boolean)

            Catch ex As Exception
                LogPropertyException(NameOf(IsOutOfOffice), ex)
                Return False
            End Try

        End Get
    End Property

    ReadOnly Property OutOfficeNote As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.OutOfficeNote)

        End Get
    End Property

    ReadOnly Property PersonalNote As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.PersonalNote)

        End Get
    End Property

    ReadOnly Property DisplayName As String
        Get
            ' Passes the literal "No Display Name" as the second argument to the lookup.
            Return GetContactInformation_Local_String(ContactInformationType.DisplayName, "No Display Name")

        End Get
    End Property

    ''' <summary>
    ''' TryCast returns Nothing when the stored value is missing or is not a Stream, so callers must
    ''' check for Nothing.
    ''' </summary>
    ReadOnly Property PhotoStream As IO.Stream
        Get

            Try
                'System.IO.Stream
                Dim val = GetContactInformation(ContactInformationType.Photo)

                Return TryCast(val, IO.Stream)
            Catch ex As Exception
                LogPropertyException(NameOf(PhotoStream), ex)
                Return Nothing

            End Try
        End Get
    End Property

    ReadOnly Property IconStream As IO.Stream
        Get
            Try
                'System.IO.Stream
                Dim val = GetContactInformation(ContactInformationType.IconStream)

                Return TryCast(val, IO.Stream)
            Catch ex As Exception
                LogPropertyException(NameOf(IconStream), ex)
                Return Nothing

            End Try
        End Get
    End Property

    ReadOnly Property CompanyName As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Company)

        End Get
    End Property

    ReadOnly Property DefaultNote As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.DefaultNote)

        End Get
    End Property

    ReadOnly Property MeetingSubject As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.MeetingSubject)

        End Get
    End Property

    ''' <summary>
    ''' Chains to MeetingLocation and MeetingSubject, so a change in either can re-announce the
    ''' combined text.
    ''' </summary>
    ReadOnly Property MeetingSubjectExtended As String
        Get
            myNotificationChainManager.CreateOrGet(NameOf(MeetingSubjectExtended)).Configure(
                 Sub(chainer As NotificationChain)
                     chainer.AddDependentPropertyMonitor(Of String)(NameOf(MeetingLocation), MeetingLocation).
                         AddDependentPropertyMonitor(Of String)(NameOf(MeetingSubject), MeetingSubject)
                 End Sub).Finish()

            ' In VB, comparing Nothing to String.Empty with = is True, so a missing subject also
            ' falls back to the current calendar state name.
            If MeetingSubject = String.Empty Then
                Return Me.contactCurrentCalendarState

            Else
                ' No space comes before the parenthesis. For example, subject "Review" and
                ' location "B2" give "Review(Location: B2)".
                Return MeetingSubject & "(Location: " & MeetingLocation & ")"

            End If
        End Get
    End Property

    ReadOnly Property ContactOffice As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Office)

        End Get
    End Property

    'The location of the meeting the person is attending (the place the meeting says the person is meeting at)
    ReadOnly Property MeetingLocation As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.MeetingLocation)

        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string unless the stored value is numeric.
    ''' </summary>
    ReadOnly Property contactNextCalendarState As String
        Get
            Dim value As String = String.Empty
            Dim valueobj = GetContactInformation(ContactInformationType.NextCalendarState)

            If IsNumeric(valueobj) Then
                Dim index As Integer = CInt(valueobj)
                ' Enum.GetName gives the name of the ContactCalendarState member with this value,
                ' such as the member whose value is 2. It gives Nothing if no member has that
                ' value.
                value = System.Enum.GetName(GetType(ContactCalendarState), index)
            End If
            Return value

        End Get
    End Property

    ReadOnly Property contactNextCalendarStateStartTime_String As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.NextCalendarStateStartTime)

        End Get
    End Property

    ''' <summary>
    ''' A missing value returns Nothing. A value of another type throws InvalidCastException to the
    ''' caller, because this getter has no catch.
    ''' </summary>
    ReadOnly Property contactNextCalendarStateStartTime As DateTime?
        Get
            Return DirectCast(GetContactInformation(ContactInformationType.NextCalendarStateStartTime), DateTime?)

        End Get
    End Property

    ReadOnly Property DepartmentName As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Department)

        End Get
    End Property

    ReadOnly Property Description As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Description)

        End Get
    End Property

    ReadOnly Property PrimaryEmail As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.PrimaryEmailAddress)

        End Get
    End Property

    ReadOnly Property contactCapabilityString As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.CapabilityString)

        End Get
    End Property

    ReadOnly Property contactCapabilityDetails As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.CapabilityDetails)

        End Get
    End Property

    ReadOnly Property contactAttributionString As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.Attribution)

        End Get
    End Property

    ReadOnly Property IdleStartTime_UTC As DateTime?
        Get
            Try

                ' A stored value that is not a date is logged, and the getter returns Nothing.
                Return DirectCast(GetContactInformation(ContactInformationType.IdleStartTime), DateTime?)
            Catch ex As Exception
                LogPropertyException(NameOf(IdleStartTime_UTC), ex)

                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Chains to IdleStartTime_UTC, so a change in the UTC idle time can re-announce the local one.
    ''' </summary>
    ReadOnly Property IdleStartTime_Local As DateTime?
        Get
            myNotificationChainManager.CreateOrGet(NameOf(IdleStartTime_Local)).Configure(
                Sub(chainer As NotificationChain)
                    chainer.AddDependentPropertyMonitor(Of DateTime?)(NameOf(IdleStartTime_UTC), IdleStartTime_UTC)

                End Sub).Finish()

            Try
                Dim idlestart_local As DateTime? = Nothing

                Dim idlestart_utc As DateTime? = IdleStartTime_UTC

                Dim _contactTimeZoneBias = GetContactInformation(ContactInformationType.TimeZoneBias)

                ' Converts only when both the bias and the UTC time exist. Otherwise the result
                ' stays Nothing.
                If _contactTimeZoneBias IsNot Nothing _
                AndAlso idlestart_utc IsNot Nothing Then
                    Dim bias As Integer = CInt(_contactTimeZoneBias)
                    ' The bias is in minutes and is subtracted. For example, 14:00 UTC with bias
                    ' 300 gives 09:00, and bias -60 gives 15:00.
                    idlestart_local = idlestart_utc.Value.AddMinutes(bias * -1)

                End If
                Return idlestart_local
            Catch ex As Exception
                LogPropertyException(NameOf(IdleStartTime_Local), ex)

                Return Nothing
            End Try

        End Get
    End Property

    ReadOnly Property contactTitle As String
        Get

            Return GetContactInformation_Local_String(ContactInformationType.Title)

        End Get
    End Property

    ReadOnly Property contactCurrentCalendarState As String
        Get

            Dim value As String = String.Empty
            Dim valueobj = GetContactInformation(ContactInformationType.CurrentCalendarState)

            ' CInt turns the stored value into the enum, and the returned text is that enum
            ' value's name. A missing value gives an empty string.
            If valueobj IsNot Nothing Then
                Dim _calValue As ContactCalendarState = CInt(valueobj)
                value = System.Enum.GetName(GetType(ContactCalendarState), valueobj)

                value = _calValue.ToString

            End If
            Return value

        End Get
    End Property

    ReadOnly Property contactLocationName As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.LocationName)

        End Get
    End Property

    ''' <summary>
    ''' Derived from the current UTC clock each time it is read, so it changes between reads even
    ''' when no notification is raised.
    ''' </summary>
    ReadOnly Property contactLocalTime As DateTime?
        Get
            myNotificationChainManager.CreateOrGet(NameOf(contactLocalTime)).Configure(
                Sub(chainer As NotificationChain)
                    chainer.AddDependentTaskMonitor(Of String)(NameOf(contactTimeZoneBias), contactTimeZoneBias)
                End Sub).Finish()
            Dim timenow As Date? = Nothing
            Dim value = GetContactInformation(ContactInformationType.TimeZoneBias)
            ' With bias 300 at 14:00 UTC, the result is 09:00. With no stored bias, the result is
            ' Nothing.
            If value IsNot Nothing Then
                Dim bias As Integer = CInt(value)

                timenow = Date.UtcNow.AddMinutes(bias * -1)

            End If
            Return timenow

        End Get
    End Property

    ReadOnly Property contactTimeZoneBias As String
        Get

            Return GetContactInformation_Local_String(ContactInformationType.TimeZoneBias)

        End Get
    End Property

    ReadOnly Property contactTimeZone As String
        Get
            Return GetContactInformation_Local_String(ContactInformationType.TimeZone)

        End Get
    End Property
#End Region

#Region "External Lists"
    ''' <summary>
    ''' Returns Nothing until ContactExternal has been set.
    ''' </summary>
    ReadOnly Property PropertyBag As Collections.Generic.IReadOnlyDictionary(Of String, String)
        Get
            Return ContactExternal?.PropertyBag
        End Get
    End Property

    ReadOnly Property AssistantName As String
        Get
            Return ContactExternal?.AssistantName
        End Get
    End Property
#End Region

#Region "EWS people"

    ''' <summary>
    ''' Returns the task wrapper without starting the lookup, so it is Nothing until Assistant has
    ''' been read.
    ''' </summary>
    Friend ReadOnly Property AssistantRetrievalTask As INotifyTaskCompletion(Of List(Of ContactViewModel))
        Get
            Return _assistant
        End Get

    End Property

    ReadOnly Property Assistant As INotifyTaskCompletion(Of List(Of ContactViewModel))
        Get
            ' The flag is set before the task is created, so a read that re-enters during creation
            ' does not start a second lookup.
            If Not assistantfilled Then
                assistantfilled = True
                ' NotifyTaskCompletion raises change notifications when the task completes, so
                ' bindings pick up the result without awaiting it.
                _assistant = NotifyTaskCompletion.Create(GetAssistant())
                ' Asks the main view model to refresh the contact subscription after the assistant
                ' lookup starts.
                _mvm.RefreshContactSubscription()
            End If
            Return _assistant
        End Get
    End Property

#End Region

End Class
