' Exposes a contact's phone numbers, presence, notes, calendar availability and related-people
' lists to a data-bound UI. Most values come from a Lync contact or from a local immutable
' dictionary of contact-information values. Most computed getters first register their
' notification chain with myNotificationChainManager (CreateOrGet, Configure, Finish) and then
' compute the value. Many of them return String.Empty, Nothing or an Unknown status instead of
' throwing into a binding. Contact details go through GetContactInformation, which prefers
' ContactExternal fields, then the cached dictionary, then a live Lync call. Exchange-backed
' values start async work wrapped in NotifyTaskCompletion, so bindings update when the task
' finishes.
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports Humanizer
Imports MicroMvvm
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Lync.Model
Imports Microsoft.Xrm.Sdk
Imports Nito.AsyncEx
Imports NLog
Imports Polly
Imports MicroMvvm.RelayCommand

Partial Public Class ContactViewModel
    Inherits ObservableObject
    Implements IComparable, IAsyncInitialization

#Region "Collections Exposed to UI"

#Region "Lync Group Management"


    ''' <summary>
    ''' The getter reads the contact setting keyed by 268435456. The setter starts an asynchronous
    ''' change only when CanChangeSetting allows it, so the getter may keep returning the old value
    ''' until the callback has run.
    ''' </summary>
    Public Property TaggedForAvailable As Boolean
        Get
            Return LyncContact.Settings.Item(268435456)
        End Get
        Set(value As Boolean)
            If LyncContact.CanChangeSetting(268435456) Then
                Me.LogUserAction($"Set Status Change Alert Tag: {value}")
                ' The contact is passed as the async state, so the callback can call
                ' EndChangeSetting on the same object that began the change.
                LyncContact.BeginChangeSetting(268435456, value, Sub(ar)
                                                                     Try
                                                                         If ar.IsCompleted Then
                                                                             Dim tempstate As Object = ar.AsyncState
                                                                             If tempstate IsNot Nothing Then
                                                                                 DirectCast(tempstate, Microsoft.Lync.Model.Contact).EndChangeSetting(ar)
                                                                             End If
                                                                         End If
                                                                     Catch ex As Exception
                                                                         Me.LogContactToNLog($"Error changing Status Change Alert Tag.", LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
                                                                         ' Re-raising on failure makes a bound toggle re-read
                                                                         ' the stored setting and drop the value the user
                                                                         ' just chose.
                                                                         Me.RaisePropertyChanged(NameOf(TaggedForAvailable))
                                                                     End Try
                                                                 End Sub, LyncContact)
            End If
            ' This is raised even when the change was not allowed or is still pending. The bound
            ' control then re-reads the getter and shows whatever the setting currently holds.
            Me.RaisePropertyChanged()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The four related-people lists share one lazy pattern. A get starts FillRelatedPeopleList
    ''' only while _relatedlistsfilling is False, then returns the backing list, which may still be
    ''' empty or partly filled.
    ''' </summary>
    Public ReadOnly Property ListOfManagersManager As List(Of ContactViewModel)
        Get
            If Not Me._relatedlistsfilling Then
                Me.FillRelatedPeopleList()
            End If
            Return Me._listofmanagersmanager
        End Get
    End Property

    Public ReadOnly Property ListOfManagers As List(Of ContactViewModel)
        Get
            If Not Me._relatedlistsfilling Then
                Me.FillRelatedPeopleList()
            End If
            Return Me._listofmanagers
        End Get
    End Property

    Public ReadOnly Property ListOfPeers As List(Of ContactViewModel)
        Get
            If Not Me._relatedlistsfilling Then
                Me.FillRelatedPeopleList()
            End If
            Return Me._listofpeers
        End Get
    End Property

    Public ReadOnly Property ListOfDirectReports As List(Of ContactViewModel)
        Get
            If Not Me._relatedlistsfilling Then
                Me.FillRelatedPeopleList()
            End If
            Return Me._listofdirectreports
        End Get
    End Property

    ''' <summary>
    ''' RemoveEventHandlers runs on each entry before the list is emptied. After Clear there would
    ''' be no reference left through which to detach them.
    ''' </summary>
    Private Sub ClearRelatedPeopleList(relatedPeopleList As List(Of ContactViewModel))
        For Each cvm In relatedPeopleList
            cvm.RemoveEventHandlers()
        Next
        relatedPeopleList.Clear()
    End Sub

#End Region

#Region "AsyncInitialization"

    ''' <summary>
    ''' Awaiting Initialization waits on the property-loading task. LyncContactInitialization
    ''' exposes the separate task that produces the contact object itself.
    ''' </summary>
    Public ReadOnly Property Initialization As Threading.Tasks.Task Implements IAsyncInitialization.Initialization
        Get
            Return Me._LyncPropertyInitialization
        End Get
    End Property

    Friend ReadOnly Property LyncContactInitialization As Task(Of Microsoft.Lync.Model.Contact)
        Get
            Return Me._LyncContactInitialization
        End Get
    End Property

#End Region

#Region "Phone Properties"

    ''' <summary>
    ''' Returns the first non-blank of the endpoint's DisplayName and Uri. For example, a blank
    ''' DisplayName with Uri "tel:+100" gives "tel:+100". With no endpoint, both are Nothing,
    ''' FirstOrDefault yields Nothing, and String.Empty is returned.
    ''' </summary>
    Private Function GetEndpointDisplayName(cct As ContactCallType, <CallerMemberName> Optional ByVal memberName As String = Nothing) As String
        Try
            Dim epPhone As ContactEndpoint = Me.GetContactEndpoint(cct)
            Return If(New String() {epPhone?.DisplayName, epPhone?.Uri}.FirstOrDefault(Function(s) Not String.IsNullOrWhiteSpace(s)),
                      String.Empty)
        Catch ex As Exception
            ' CallerMemberName fills memberName with the calling property's name, so the log shows
            ' which phone property failed.
            Me.LogPropertyException(memberName, ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetEndpointDisplayName, this returns only the raw Uri, or String.Empty when the
    ''' endpoint is missing or the lookup throws.
    ''' </summary>
    Private Function GetEndpointUri(cct As ContactCallType, <CallerMemberName> Optional ByVal memberName As String = Nothing) As String
        Try
            Dim epPhone As ContactEndpoint = Me.GetContactEndpoint(cct)
            Return If(epPhone?.Uri,
                      String.Empty)
        Catch ex As Exception
            Me.LogPropertyException(memberName, ex)
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Each phone type has a Uri property built with GetEndpointUri and, except VoiceMail, a
    ''' Display property built with GetEndpointDisplayName. The chain is registered on every get,
    ''' before the value is read.
    ''' </summary>
    Public ReadOnly Property WorkPhone As String
        Get
            myNotificationChainManager.CreateOrGet("WorkPhone").Configure(AddressOf ConfigureWorkPhoneChain).Finish()
            Return Me.GetEndpointUri(ContactCallType.Work)
        End Get
    End Property

    Public ReadOnly Property WorkPhoneDisplay As String
        Get
            myNotificationChainManager.CreateOrGet("WorkPhoneDisplay").Configure(AddressOf ConfigureWorkPhoneDisplayChain).Finish()
            Return Me.GetEndpointDisplayName(ContactCallType.Work)
        End Get
    End Property

    Public ReadOnly Property HomePhone As String
        Get
            myNotificationChainManager.CreateOrGet("HomePhone").Configure(AddressOf ConfigureHomePhoneChain).Finish()
            Return Me.GetEndpointUri(ContactCallType.Home)
        End Get
    End Property

    Public ReadOnly Property HomePhoneDisplay As String
        Get
            myNotificationChainManager.CreateOrGet("HomePhoneDisplay").Configure(AddressOf ConfigureHomePhoneDisplayChain).Finish()
            Return Me.GetEndpointDisplayName(ContactCallType.Home)
        End Get
    End Property


    Public ReadOnly Property MobilePhone As String
        Get
            myNotificationChainManager.CreateOrGet("MobilePhone").Configure(AddressOf ConfigureMobilePhoneChain).Finish()
            Return Me.GetEndpointUri(ContactCallType.Mobile)
        End Get
    End Property

    Public ReadOnly Property MobilePhoneDisplay As String
        Get
            myNotificationChainManager.CreateOrGet("MobilePhoneDisplay").Configure(AddressOf ConfigureMobilePhoneDisplayChain).Finish()
            Return Me.GetEndpointDisplayName(ContactCallType.Mobile)
        End Get
    End Property


    ''' <summary>
    ''' VoiceMail has no Display counterpart, so the UI only ever gets the endpoint Uri for this
    ''' type.
    ''' </summary>
    Public ReadOnly Property VoiceMail As String
        Get
            myNotificationChainManager.CreateOrGet("VoiceMail").Configure(AddressOf ConfigureVoiceMailChain).Finish()
            Return Me.GetEndpointUri(ContactCallType.Voicemail)
        End Get
    End Property


    Public ReadOnly Property OtherPhone As String
        Get
            myNotificationChainManager.CreateOrGet("OtherPhone").Configure(AddressOf ConfigureOtherPhoneChain).Finish()
            Return Me.GetEndpointUri(ContactCallType.Other)
        End Get
    End Property


    Public ReadOnly Property OtherPhoneDisplay As String
        Get
            myNotificationChainManager.CreateOrGet("OtherPhoneDisplay").Configure(AddressOf ConfigureOtherPhoneDisplayChain).Finish()
            Return Me.GetEndpointDisplayName(ContactCallType.Other)
        End Get
    End Property

#End Region

#Region "Lync Contact Property Overrides"

    Public ReadOnly Property ActivityAndDuration As String
        Get
            myNotificationChainManager.CreateOrGet("ActivityAndDuration").Configure(AddressOf ConfigureActivityAndDurationChain).Finish()
            ' By default the format is activity then duration. With no idle duration this yields
            ' the activity plus a trailing space.
            Dim s As String = "{0} {1}"
            Dim duration = contactIdleDurationString
            ' The alternate format is used only for BusyIdle with a non-blank duration. For
            ' example, Activity "Busy" with duration "5 minutes" becomes "Busy  <_Inactive text> 5
            ' minutes", with two spaces after the activity.
            If Not String.IsNullOrWhiteSpace(duration) AndAlso Me.Availability = ContactAvailability.BusyIdle Then
                s = "{0}  {2} {1}"
            End If
            Return String.Format(s, Me.Activity, duration, LocalizedResources.LocalizedStrings._Inactive)
        End Get
    End Property

    Public ReadOnly Property ContactNote As String
        Get
            Try
                myNotificationChainManager.CreateOrGet("ContactNote").Configure(AddressOf ConfigureContactNoteChain).Finish()
                ' The out-of-office note wins only when both the flag is set and the note exists.
                ' Otherwise the personal note is used, or String.Empty.
                If Me.IsOutOfOffice AndAlso Me.OutOfficeNote IsNot Nothing Then
                    ' Only LF characters are replaced, so "Away\nBack soon" becomes "Away Back
                    ' soon". CR characters are left as they are.
                    Return Me.OutOfficeNote.Replace(vbLf, " ")
                Else
                    Return If(Me.PersonalNote,
                              String.Empty)
                End If
            Catch ex As Exception
                Me.LogPropertyException(NameOf(ContactNote), ex)
                Return String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The square and photo icons both derive from PresenceStatus. Any exception falls back to the
    ''' Unknown icon of the same shape rather than returning Nothing.
    ''' </summary>
    Public ReadOnly Property PresenceIconURI_Square As Uri
        Get
            myNotificationChainManager.CreateOrGet("PresenceIconURI_Square").Configure(AddressOf ConfigurePresenceIconURI_SquareChain).Finish()
            Try
                Return LyncHelpers.GetLyncContAvailImageURI(Me.PresenceStatus, PresenceIconType.Square)
            Catch ex As Exception
                Return LyncHelpers.GetLyncContAvailImageURI(PresenceIconStatus.Unknown, PresenceIconType.Square)
            End Try
        End Get
    End Property


    Public ReadOnly Property PresenceStatus As PresenceIconStatus
        Get
            myNotificationChainManager.CreateOrGet("PresenceStatus").Configure(AddressOf ConfigurePresenceStatusChain).Finish()
            Try
                ' The icon status depends on both Availability and ActivityId. The catch
                ' guarantees a status value even when the mapping throws.
                Return LyncHelpers.GetLyncContAvailType(Me.Availability, Me.ActivityId)
            Catch ex As Exception
                Return PresenceIconStatus.Unknown
            End Try
        End Get
    End Property

    Public ReadOnly Property PresenceIconURI_Photo As Uri
        Get
            myNotificationChainManager.CreateOrGet("PresenceIconURI_Photo").Configure(AddressOf ConfigurePresenceIconURI_PhotoChain).Finish()
            Try
                Return LyncHelpers.GetLyncContAvailImageURI(Me.PresenceStatus, PresenceIconType.Photo)
            Catch ex As Exception
                Return LyncHelpers.GetLyncContAvailImageURI(PresenceIconStatus.Unknown, PresenceIconType.Photo)
            End Try
        End Get
    End Property

    Public ReadOnly Property contactTooltip As String
        Get
            myNotificationChainManager.CreateOrGet("contactTooltip").Configure(AddressOf ConfigureContactTooltipChain).Finish()
            Try
                ' Returning Nothing when the setting is off gives the binding no tooltip content
                ' at all, rather than an empty tooltip.
                If Not My.Settings.ShowContactTooltip Then Return Nothing
                Dim sb As New StringBuilder
                sb.Append(Me.DisplayName).AppendLine()
                sb.AppendFormat("Department: {0}", DepartmentName).AppendLine()
                sb.Append(Me.CompanyName).AppendLine()
                sb.AppendFormat("Attribution: {0}", contactAttributionString).AppendLine()
                sb.AppendFormat("Capability: {0}", contactCapabilityString).AppendLine()
                sb.AppendFormat("Availability: {0}", Me.Activity).AppendLine()
                sb.AppendFormat("Calendar state: {0}", contactCurrentCalendarState).AppendLine()
                sb.AppendFormat("Calendar Subject: {0}", Me.MeetingSubject).AppendLine()
                sb.AppendFormat("Calendar Location: {0}", Me.MeetingLocation).AppendLine()
                sb.AppendFormat("Note: {0}", Me.ContactNote).AppendLine()
                sb.AppendFormat("Office: {0}", Me.ContactOffice).AppendLine()
                sb.AppendFormat("TimeZone: {0}", Me.contactTimeZone).AppendLine()
                sb.AppendFormat("Idle Start: {0}", Me.IdleStartTime_UTC).AppendLine()
                ' The last line gets no AppendLine, so the tooltip has no trailing blank line. Any
                ' exception while building it returns Nothing.
                sb.AppendFormat("Time Away: {0}", contactIdleDurationString)
                Return sb.ToString()
            Catch ex As Exception
                Me.LogPropertyException(NameOf(contactTooltip), ex)
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property contactIdleDurationString As String
        Get
            myNotificationChainManager.CreateOrGet("contactIdleDurationString").Configure(AddressOf ConfigureContactIdleDurationStringChain).Finish()
            Try
                Dim tidle As Nullable(Of DateTime) = Me.IdleStartTime_UTC
                If tidle IsNot Nothing Then
                    ' Duration gives the absolute difference, so an idle start slightly in the
                    ' future still yields a positive span.
                    Dim tsIdleDuration As TimeSpan = (DateTime.UtcNow - tidle.Value).Duration
                    ' Rounding is to whole minutes, away from zero. For example, 90 seconds is 1.5
                    ' minutes, which rounds to 2 and humanizes to "2 minutes". Under 30 seconds
                    ' rounds to 0, and the mins > 0 check then returns String.Empty.
                    Dim mins As Double = Math.Round(tsIdleDuration.TotalMinutes, 0, MidpointRounding.AwayFromZero)
                    If mins > 0 Then
                        Return TimeSpan.FromMinutes(mins).Humanize()
                    End If
                End If
                Return String.Empty
            Catch ex As Exception
                Me.LogPropertyException(NameOf(contactIdleDurationString), ex)
                Return String.Empty
            End Try
        End Get
    End Property

#End Region

#Region "Exchange Contact"

    ''' <summary>
    ''' Both EWSContactInSync and EWSContact only store a backing field and raise no change
    ''' notification. Callers that need UI updates must raise them separately.
    ''' </summary>
    Public Property EWSContactInSync As Boolean
        Get
            Return Me._ewsContactInSync
        End Get
        Set(value As Boolean)
            Me._ewsContactInSync = value
        End Set
    End Property

    Public Property EWSContact As Microsoft.Exchange.WebServices.Data.Contact
        Get
            Return Me._ewsContact
        End Get
        Set(value As Microsoft.Exchange.WebServices.Data.Contact)
            Me._ewsContact = value
        End Set
    End Property

    Public Property EWSContactNote As String
        Get
            ' A server read runs only when the note is out of sync and no save task is pending
            ' (none exists, or it has completed). This keeps a read from racing an in-flight save.
            If Not Me.EWSContactInSync AndAlso
                    (Me.ews_savecontactnotetask Is Nothing OrElse Me.ews_savecontactnotetask.IsCompleted) Then
                Me.GetOutlookContactNote()
            End If
            ' Trailing CR and LF characters are stripped from the returned note. A Nothing note
            ' stays Nothing.
            Return Me._ewsContactNote?.TrimEnd(New Char() {ControlChars.Cr, ControlChars.Cr, ControlChars.Lf})
        End Get
        Set(value As String)
            ' An unchanged value returns early, so rebinding the same text neither logs nor
            ' triggers another save.
            If Me._ewsContactNote = value Then
                Return
            End If
            Me.LogUserAction($"{NameOf(EWSContactNote)} - Change Value")
            Me._ewsContactNote = value
            ' The save starts before PropertyChanged is raised. The getter's pending-save check
            ' then suppresses reads while it runs.
            Me.SaveOutlookContactNote(Me._ewsContactNote)
            RaisePropertyChanged($"{NameOf(EWSContactNote)}")
        End Set
    End Property

    Public ReadOnly Property EWSContactDBVM As INotifyTaskCompletion(Of EWSContactDBViewModel)
        Get
            ' A new retrieval task is created when there is no wrapper yet or its Result is
            ' Nothing, so a retrieval that produced Nothing is attempted again on a later get.
            If Me._ewsContactDBVM Is Nothing OrElse Me._ewsContactDBVM.Result Is Nothing Then
                Me._ewsContactDBVM = NotifyTaskCompletion.Create(Me.Retrieve_EWSContactDBViewModel())
            End If
            Return Me._ewsContactDBVM
        End Get
    End Property

    Public ReadOnly Property ContactAvailabilityList As INotifyTaskCompletion(Of List(Of EWSContactAvailability))
        Get
            ' An unset timestamp (DateTime default) or one older than the configured refresh
            ' minutes starts a new lookup. For example, with 5 minutes and a last retrieval at
            ' 10:00 UTC, a get at 10:04 returns the existing wrapper and one at 10:06 starts
            ' another.
            If Me.TimeContactAvailabilityLastRetrieved = Nothing OrElse Me.TimeContactAvailabilityLastRetrieved.AddMinutes(My.Settings.EWSCalendar_AvailabilityRefreshMinutes) < DateTime.UtcNow Then
                ' The timestamp is set before the task starts, so gets made during the fetch reuse
                ' the same pending wrapper instead of starting more.
                Me.TimeContactAvailabilityLastRetrieved = DateTime.UtcNow
                Me._contactAvailabilityList = NotifyTaskCompletion.Create(Me.GetContactAvailability())
            End If
            Return Me._contactAvailabilityList
        End Get
    End Property

    ''' <summary>
    ''' Raising these names makes bindings re-read time-dependent values. For
    ''' ContactAvailabilityList, the re-read is what lets the refresh interval check above start a
    ''' new lookup.
    ''' </summary>
    Friend Sub UpdateContactProperties_FromTimer()
        RaisePropertyChanged("IdleStartTime_UTC")
        RaisePropertyChanged("contactLocalTime")
        RaisePropertyChanged("ContactAvailabilityList")
    End Sub

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' obj must be a ContactViewModel. Ordering uses String.Compare on DisplayName, which is
        ' culture-sensitive and case-sensitive.
        Dim contactobj As ContactViewModel = CType(obj, ContactViewModel)
        Return String.Compare(Me.DisplayName, contactobj.DisplayName)
    End Function

#End Region

#Region "Contact Property Handlers"
    ''' <summary>
    ''' This writes the backing field directly rather than through the EWSContactNote setter. That
    ''' way a note received from the server is shown without being saved back.
    ''' </summary>
    Public Sub RefreshEWSContactNote(note As String)
        If Me._ewsContactNote Is Nothing OrElse Me._ewsContactNote <> note Then
            Me._ewsContactNote = note
            Me.RaisePropertyChanged("EWSContactNote")
        End If
    End Sub

    Private Sub UpdateConfigurableLayoutOnPropertyChanged(propname As String)
        ' IndexOf returning 0 makes this a case-insensitive prefix test. Clearing the chain for
        ' that name means it is configured again on a later get.
        If propname.IndexOf("ConfigurableContactLayout_Text", StringComparison.OrdinalIgnoreCase) = 0 Then
            Me.myNotificationChainManager.Clear(propname)
        End If
        If propname.IndexOf("ConfigurableContactLayout_ButtonList", StringComparison.OrdinalIgnoreCase) = 0 Then
            ' Button-list changes drop the cached list. Every name, matching or not, is then
            ' raised to the UI.
            Me._configurableContactLayout_ButtonList = Nothing
        End If
        Me.RaisePropertyChanged(propname)
    End Sub

    Private Sub ConfigureCustomContactLayoutTemplate(nc As Com.PhilChuang.Utils.MvvmNotificationChainer.NotificationChain,
                                                     cclt As ConfigurableContactLayoutTextLineTemplate)
        ' When nc is Nothing, nc?.IsFinished is Nothing and the comparison is not True, so the
        ' call is skipped. A chain that is already finished is never configured twice.
        If nc?.IsFinished = False Then
            nc.Configure(Sub(nc0) Me.BuildCustomContactLayoutString(cclt)).Finish()
        End If
    End Sub

    Private Function BuildCustomContactLayoutString(cclt As ConfigurableContactLayoutTextLineTemplate) As String
        ' Known fields use "{Name}" tokens and unknown fields use "{_Name}" tokens. For example,
        ' with DisplayName "Sales Desk" and PropertyBag Room="12B", "{DisplayName} ({_Room})"
        ' becomes "Sales Desk (12B)".
        Dim sb As New StringBuilder(cclt.TextLine)
        For Each propName In cclt.KnownFieldList
            Try
                ' Properties are found by reflection. A missing property or a Nothing value passes
                ' Nothing to Replace, which removes the token. Each field has its own Try, so one
                ' failure leaves only that token in place.
                sb.Replace($"{{{propName}}}", Me.GetType().GetProperty(propName)?.GetValue(Me)?.ToString())
            Catch ex As Exception
                Me.LogContactToNLog($"Error building custom layout string.", LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
            End Try
        Next
        For Each propName As String In cclt.UnknownFieldList
            Dim strPropName As String = $"{{_{propName}}}"
            Dim strPropValue As String = String.Empty
            Try
                ' Unknown fields missing from PropertyBag are replaced with String.Empty, so their
                ' tokens never appear in the output. The trace log records whether each one was
                ' found.
                If Me.PropertyBag IsNot Nothing AndAlso Me.PropertyBag.ContainsKey(propName) Then
                    strPropValue = Me.PropertyBag?.Item(propName)
                    Me.LogContactToNLog($"PropertyBag contains {propName} with value of {strPropValue}", LogLevel.Trace, LoggingHelper.LogSource.Sub)
                Else
                    Me.LogContactToNLog($"PropertyBag does not contain {propName}.", LogLevel.Trace, LoggingHelper.LogSource.Sub)
                End If
                sb.Replace(strPropName, strPropValue)
            Catch ex As Exception
                Me.LogContactToNLog($"Error building custom layout string.", LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
            End Try

        Next
        Return sb.ToString()
    End Function
#End Region

#Region "Contact Information Retrieval"

    ''' <summary>
    ''' Expected to be used only coming from a NotificationChain.
    ''' </summary>
    Private Function GetContactInformation_Local_String(cit As ContactInformationType,
                                                        StringToReturnIfNothing As String) As String
        ' Returns the value's ToString, or the caller's fallback when the value is Nothing or the
        ' lookup throws. Failures are logged only at Debug level.
        Try
            Dim value As Object = Me.GetContactInformation(cit)
            If value IsNot Nothing Then
                Return value.ToString
            End If
            Return StringToReturnIfNothing
        Catch ex As Exception
            Me.LogContactToNLog($"{NameOf(GetContactInformation_Local_String)} Error with {cit.ToString()}.", LogLevel.Debug, LoggingHelper.LogSource.Sub, ex)
            Return StringToReturnIfNothing
        End Try
    End Function

    Private Function GetContactInformation_Local_String(cit As ContactInformationType) As String
        Return Me.GetContactInformation_Local_String(cit, String.Empty)
    End Function

    ''' <summary>
    ''' The single-argument overload reads only the local cache and never calls Lync.
    ''' </summary>
    Private Function GetContactInformation(cit As Microsoft.Lync.Model.ContactInformationType) As Object
        Return Me.GetContactInformation(cit, ContactPropertyRetrievalType.LocalCache_SingleMode)
    End Function

    Private Function GetContactInformation(cit As Microsoft.Lync.Model.ContactInformationType,
                                           cprm As ContactPropertyRetrievalType) As Object
        Dim retinfo As Object = Nothing
        ' ContactExternal overrides only fields that appear both in listofContactExternalFields
        ' and in this Select. A listed field without a Case falls through to the cache lookup
        ' below.
        If Me.ContactExternal IsNot Nothing AndAlso listofContactExternalFields.Contains(cit) Then
            Select Case cit
                Case Microsoft.Lync.Model.ContactInformationType.DisplayName
                    ' Display name falls back in order: DisplayName, "First Last", Company, SIP
                    ' address. When both names are Nothing, Join gives " ", which is whitespace
                    ' and is skipped.
                    Return New String() {Me.ContactExternal.DisplayName, String.Join(" ", Me.ContactExternal.FirstName, Me.ContactExternal.LastName), Me.ContactExternal.Company, Me.ContactExternal.LyncSipAddress}.FirstOrDefault(Function(ss) Not String.IsNullOrWhiteSpace(ss))
                Case Microsoft.Lync.Model.ContactInformationType.FirstName
                    Return Me.ContactExternal.FirstName
                Case Microsoft.Lync.Model.ContactInformationType.LastName
                    Return Me.ContactExternal.LastName
                Case Microsoft.Lync.Model.ContactInformationType.EmailAddresses
                    Return Me.ContactExternal.EmailAddress
                Case Microsoft.Lync.Model.ContactInformationType.JobTitle
                    Return Me.ContactExternal.JobTitle
                Case Microsoft.Lync.Model.ContactInformationType.Department
                    Return Me.ContactExternal.Department
                Case Microsoft.Lync.Model.ContactInformationType.Company
                    Return Me.ContactExternal.Company
                Case Microsoft.Lync.Model.ContactInformationType.Location
                    Return Me.ContactExternal.Location
                Case Microsoft.Lync.Model.ContactInformationType.Office
                    Return Me.ContactExternal.Office
            End Select
        End If
        ' Batch and single mode both read only the cached dictionary and leave retinfo as Nothing
        ' on a miss. Any other mode makes a live Lync call.
        Select Case cprm
            Case ContactPropertyRetrievalType.LocalCache_BatchMode
                Me._ContactInformation_Immutable.TryGetValue(cit, retinfo)
            Case ContactPropertyRetrievalType.LocalCache_SingleMode
                If Not Me._ContactInformation_Immutable.TryGetValue(cit, retinfo) Then
                End If
            Case Else
                retinfo = Me.LyncContact.GetContactInformationSafe(cit)
        End Select
        Return retinfo
    End Function

    ''' <summary>
    ''' Fetches live and caches the result, including a Nothing result. An exception returns Nothing
    ''' and caches nothing.
    ''' </summary>
    Private Function RetrieveContactInformationFromLync_AddToLocalDictionary(cit As Microsoft.Lync.Model.ContactInformationType) As Object
        Try
            Dim retinfo As Object = Nothing

            retinfo = Me.RetrieveContactInformationFromLync(cit)
            AddToLocalDictionary(cit, retinfo)
            Return retinfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Performs the actual Lync command to retrieve a particular contact information item.
    ''' </summary>
    Private Function RetrieveContactInformationFromLync(cit As Microsoft.Lync.Model.ContactInformationType) As Object
        Dim lyContact As Microsoft.Lync.Model.Contact = Me.LyncContact
        ' Returns Nothing while the Lync contact is not yet available, rather than failing.
        If lyContact Is Nothing Then Return Nothing
        Return lyContact.GetContactInformationSafe(cit)
    End Function

    Private Function RetrieveContactInformationFromLyncAsync(cit As ContactInformationType, token As Threading.CancellationToken) As Task(Of Object)
        ' Runs the Lync call on the thread pool. The token only prevents the task from starting if
        ' it is already cancelled; a running lookup is not interrupted.
        Return Threading.Tasks.Task.Run(Function() Me.RetrieveContactInformationFromLync(cit), token)
    End Function

    Private Sub AddToLocalDictionary(cit As ContactInformationType, info As Object)
        Try
            ' SetItem returns a new dictionary that overwrites any existing key. Swapping the
            ' reference leaves readers holding the previous snapshot unaffected. Exceptions are
            ' ignored.
            Me._ContactInformation_Immutable = Me._ContactInformation_Immutable.SetItem(cit, info)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdateContactCardProperties(itemsrequested As IList(Of Microsoft.Lync.Model.ContactInformationType), changedItems As IDictionary(Of Microsoft.Lync.Model.ContactInformationType, Object))
        Try
            ' The current cache is copied into a builder so every change is published in one
            ' assignment.
            Dim builder = ImmutableDictionary.CreateBuilder(Of ContactInformationType, Object)()
            builder.AddRange(Me._ContactInformation_Immutable)
            If changedItems.Values IsNot Nothing Then
                ' Only requested items are touched. A requested item present in changedItems is
                ' set; one absent from it has its stale cached value removed. For example,
                ' requesting {JobTitle, Office} with changes {JobTitle:"Manager"} sets JobTitle
                ' and removes Office.
                For Each ci In itemsrequested
                    If changedItems.ContainsKey(ci) Then
                        builder(ci) = changedItems(ci)
                    ElseIf builder.ContainsKey(ci) Then
                        builder.Remove(ci)
                    End If
                Next
                Me._ContactInformation_Immutable = builder.ToImmutable
                ' Notifications are raised after the new dictionary is in place, so handlers read
                ' the updated values. An exception before the assignment leaves the old cache
                ' unchanged.
                For Each cit In itemsrequested
                    RaisePropertyChangedEvents(cit, Threading.CancellationToken.None)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
