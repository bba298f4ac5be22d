' Rebuilds the Lync contact subscription from the contacts currently shown in the view model, and
' separately sends one activity record. RefreshContactSubscriptionTask gathers
' contact-initialization tasks from the selected group, the search results, the global contact's
' related people and assistants, and each conversation's transfer-adviser and CRM lists. It awaits
' them all, then unsubscribes, clears, refills and resubscribes the shared _contactsubscription. A
' shared semaphore makes each refresh wait for the previous one. LogActivity runs without being
' awaited and swallows its own errors.
Imports System.Collections.Immutable
Imports System.Threading
Imports System.Timers
Imports AttendantPro.HelperFunctions
Imports AttendantPro.MILEVEX
Imports DocumentFormat.OpenXml.Office2010.PowerPoint
Imports GlobalHotKey
Imports Humanizer
Imports HotKeyManagement.WPF.Configuration
Imports Microsoft.Lync.Model
Imports Microsoft.Win32
Imports MicroMvvm
Imports NLog
Imports WindowsInput

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

    Private Async Function RefreshContactSubscriptionTask() As Task

        Me.logger.Trace("RefreshContactSubscription: Enter")
        Try

            Try

                ' Held until the outer Finally, so a second refresh waits until the first has
                ' finished rebuilding the subscription.
                Await semaphore.WaitAsync

                Me.logger.Trace("RefreshContactSubscription: Enter AFter semaphore")

                Dim contactTasks As New List(Of Tasks.Task(Of Microsoft.Lync.Model.Contact))

                Dim lcontactlist As IEnumerable(Of ContactViewModel)
                ' Null-conditional access yields Nothing when no group is selected; the Count
                ' check then skips this source instead of failing.
                lcontactlist = SelectedGroup?.ContactListNoRefresh?.ListofContactViewModels
                If lcontactlist IsNot Nothing AndAlso lcontactlist.Count > 0 Then
                    Me.logger.Trace("  RefreshContactSubscription: ContactGroupListCount: {0}", lcontactlist?.Count)
                    ' Only the initialization tasks are collected here; they are awaited together
                    ' further down, so all sources load in parallel.
                    contactTasks.AddRange(lcontactlist.Select(Function(c) c.LyncContactInitialization))
                End If
                lcontactlist = ContactSearchListV2?.ListofContactViewModels
                If lcontactlist IsNot Nothing AndAlso lcontactlist.Count > 0 Then

                    Me.logger.Trace("  RefreshContactSubscription: ContactSearchListCount: {0}", lcontactlist?.Count)
                    contactTasks.AddRange(lcontactlist.Select(Function(c) c.LyncContactInitialization))
                End If

                lcontactlist = SelectedContact_Global?.RelatedPeopleList
                If lcontactlist IsNot Nothing AndAlso lcontactlist.Count > 0 Then

                    Me.logger.Trace("  RefreshContactSubscription: SelectedContactGlobal.RelatedPeopleListCount: {0}", lcontactlist.Count)
                    contactTasks.AddRange(lcontactlist.Select(Function(c) c.LyncContactInitialization))

                End If

                ' Flattens the transfer-adviser contacts of every conversation, skipping
                ' conversations whose list is Nothing.
                lcontactlist = Me._conversations?.Where(Function(c) c.ListofTransferAdviserContacts IsNot Nothing)?.SelectMany(Function(c) c.ListofTransferAdviserContacts)
                If lcontactlist IsNot Nothing AndAlso lcontactlist.Count > 0 Then

                    Me.logger.Trace("  RefreshContactSubscription: TransferAdviserListCount: {0}", lcontactlist?.Count)
                    contactTasks.AddRange(lcontactlist.Select(Function(c) c.LyncContactInitialization))

                End If

                Dim assistantRetrievalTaskTemp As Nito.AsyncEx.INotifyTaskCompletion(Of List(Of ContactViewModel))
                assistantRetrievalTaskTemp = SelectedContact_Global?.AssistantRetrievalTask

                If assistantRetrievalTaskTemp IsNot Nothing Then
                    ' Waits for the assistant lookup before reading Result; the ?. on Result means
                    ' a Nothing result adds no contacts.
                    Await assistantRetrievalTaskTemp.TaskCompleted
                    If assistantRetrievalTaskTemp?.Result?.Count > 0 Then

                        Me.logger.Trace("  RefreshContactSubscription: SelectedContactGlobal.AssistantCount: {0}", assistantRetrievalTaskTemp?.Result?.Count)
                        contactTasks.AddRange(assistantRetrievalTaskTemp?.Result.Select(Function(c) c.LyncContactInitialization))

                    End If
                End If

                Dim CRMList As IEnumerable(Of CRMEntityViewModel) = Me._conversations?.Where(Function(c) c.ListofCRMContacts IsNot Nothing)?.SelectMany(Function(c) c.ListofCRMContacts)

                If CRMList IsNot Nothing AndAlso CRMList.Count > 0 Then

                    ' CRM entities must finish their own initialization first, because their
                    ' LyncContact is read right afterwards; entities without one are filtered out
                    ' on the next line.
                    Await Task.WhenAll(CRMList.Select(Function(c) c.Initialization))

                    Me.logger.Trace("  RefreshContactSubscription: ListofCRMContactsCount: {0}", CRMList.Count)

                    contactTasks.AddRange(CRMList.Select(Function(c) c.LyncContact).Where(Function(c) c IsNot Nothing).Select(Function(c) c.LyncContactInitialization))
                End If

                ' Yields one Lync Contact per collected view model; a person shown in two sources,
                ' for example the group and the search results, appears twice here until Distinct
                ' is applied when adding.
                Dim Contactlist = Await Task.WhenAll(contactTasks)

                Me.logger.Debug("  RefreshContactSubscription: ListOfDisplayedContacts count: {0}", Contactlist.Count)

                ' Recreates the subscription if it is missing; the following check still guards in
                ' case that initialization left it Nothing.
                If _contactsubscription Is Nothing Then
                    Me.logger.Warn("  RefreshContactSubscription: Cached subscription needed re-initialized")
                    InitializeContactSubscription()
                End If


                If _contactsubscription IsNot Nothing Then
                    ' remove all contacts from subscription
                    Me.logger.Debug("  RefreshContactSubscription: ContactSubCount({0})  Unsubscribe contact subscription", _contactsubscription.Contacts.Count)
                    ' Unsubscribing before changing the contact set, and subscribing again only
                    ' after the new set is added, applies the new set as one subscription.
                    _contactsubscription.Unsubscribe()
                    Me.logger.Debug("  RefreshContactSubscription: ContactSubCount({0})  Remove all Contacts to subscription", _contactsubscription.Contacts.Count)
                    For Each subscribedContact As Contact In _contactsubscription.Contacts
                        _contactsubscription.RemoveContact(subscribedContact)
                    Next

                    Me.logger.Debug("  RefreshContactSubscription: ContactSubCount({0})  Add Contacts to subscription", _contactsubscription.Contacts.Count)
                    _contactsubscription.AddContacts(Contactlist.Distinct)

                    Me.logger.Debug("  RefreshContactSubscription: ContactSubCount({0})  Start subscription again", _contactsubscription.Contacts.Count)
                    ' Resubscribes with a refresh rate cast from the integer 2, requesting every
                    ' contact information type listed by LyncHelpers.
                    _contactsubscription.Subscribe(CType(2, ContactSubscriptionRefreshRate), LyncHelpers.ListOfContactInformationTypes_All())
                End If

                Me.logger.Trace("RefreshContactSubscription: Exit")
            Catch ex As Exception

                ' Errors are logged and not rethrown, so a caller awaiting this task sees it
                ' complete normally.
                Me.logger.Error(ex, "RefreshContactSubscription: Error refreshing contact subscription.")
            End Try
        Finally

            ' Runs on every path out of the inner block, including after a logged error, so later
            ' refreshes are not blocked.
            semaphore.Release()
        End Try

    End Function

    Private Async Sub LogActivity()

        ' Respects the user setting that opts out of sending PC information; nothing is sent when
        ' it is True.
        If My.Settings.DoNotSendPCInfo = True Then Exit Sub

        Try
            My.User.InitializeWithWindowsUser()
            ' Computer name, user name and SIP address pass through the HelperFunctions hashing
            ' helpers before being sent, while the application version is sent unchanged.
            Dim myParams As New LCRegistration.LogInfo_AttendantPro With {.AppVersion = My.Application.Info.Version, .ComputerName = HelperFunctions.GetMd5Hash(My.Computer.Name), .SipAddress = HelperFunctions.GetHashedSipAddress(GetSipAddress()), .UserName = HelperFunctions.GetMd5Hash(My.User.Name)}
            ' As an Async Sub, this cannot be awaited by callers, so any failure here surfaces
            ' only as the Trace entry in the Catch below.
            Dim r = Await reg.LogActivityAsync("AttendantPro", myParams)

        Catch ex As Exception
            Me.logger.Trace(ex, "Error logging activity.")
        End Try

    End Sub

End Class
