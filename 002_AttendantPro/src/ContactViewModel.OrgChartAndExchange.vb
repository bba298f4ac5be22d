' Loads and saves per-contact data for the view model from two sources: the Lync organization
' chart and the EWSManager service. Each method first awaits _LyncContactInitialization when it is
' set, so LyncContact and its Uri are ready before any request goes out. Note reads and saves keep
' their pending tasks in fields and update EWSContactInSync before raising change notification for
' EWSContactNote. The transfer-adviser lookup waits on EWSContactDBVM and then ranks the recent
' transferors stored there.
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports System.Windows
Imports MahApps.Metro.Controls.Dialogs
Imports MicroMvvm
Imports Microsoft.IdentityModel.Clients.ActiveDirectory
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports Microsoft.Lync.Utilities
Imports Microsoft.Xrm.Sdk
Imports Microsoft.Xrm.Sdk.Query
Imports Nito.AsyncEx
Imports NLog
Imports System.ServiceModel
Imports System.Web

Partial Public Class ContactViewModel
    Inherits ObservableObject
    Implements IComparable, IAsyncInitialization

#Region "Private Methods"

#Region "Lync Set Methods"

    Private Async Sub FillRelatedPeopleList()
        Try
            logger.Trace("{0}-Enter", NameOf(FillRelatedPeopleList))
            ' The flag is set before the first await, so while a fill is in progress a second call
            ' returns at once instead of issuing a duplicate organization request.
            If _relatedlistsfilling Then
                Exit Sub
            End If
            _relatedlistsfilling = True
            logger.Trace("{0}-Running Checks", NameOf(FillRelatedPeopleList))
            If _LyncContactInitialization IsNot Nothing Then
                Await _LyncContactInitialization
                logger.Trace("{0}-Finished Awaiting Contact Init", NameOf(FillRelatedPeopleList))
            End If

            ' None and Invalid contacts are skipped unless the matching setting opts them in; any
            ' other type goes straight to the request.
            If LyncContact.UnifiedCommunicationType = UnifiedCommunicationType.None OrElse LyncContact.UnifiedCommunicationType = UnifiedCommunicationType.Invalid Then
                logger.Trace("{0}-Invalid Contact Type: {1}", NameOf(FillRelatedPeopleList), LyncContact.UnifiedCommunicationType)

                If (LyncContact.UnifiedCommunicationType = UnifiedCommunicationType.None AndAlso My.Settings.GetOrgInfoForUnknownTypeContacts) OrElse
                    (LyncContact.UnifiedCommunicationType = UnifiedCommunicationType.Invalid AndAlso My.Settings.GetOrgInfoForInvalidTypeContacts) Then
                    logger.Trace("{0}-Getting Org Info for {1} Contact Type.", NameOf(FillRelatedPeopleList), LyncContact.UnifiedCommunicationType)
                Else
                    Exit Sub
                End If

            End If

            logger.Trace("{0}-Running:", NameOf(FillRelatedPeopleList))
            ' The request completes asynchronously; its results arrive in
            ' InitializeOrgInfo_DirectReportsAndPeers, with LyncContact passed as the async state.
            ' Errors thrown by the begin call itself are logged by the Catch below.
            LyncContact.BeginGetOrganizationInformation(OrganizationStructureTypes.OrganizationalChart, AddressOf InitializeOrgInfo_DirectReportsAndPeers, LyncContact)

        Catch ex As Exception
            logger.Error(ex, "Exception in {0}", NameOf(FillRelatedPeopleList))
        Finally
            logger.Trace("{0}-Exit", NameOf(FillRelatedPeopleList))
        End Try

    End Sub

#End Region

#Region "LoadOutlookContactNotes"
    Friend Async Sub GetOutlookContactNote()
        If _LyncContactInitialization IsNot Nothing Then
            Await _LyncContactInitialization
        End If

        ews_getcontactnotetask = EWSManager.Current.GetOutlookContactNotes(LyncContact.Uri)
        Dim noteResult = Await ews_getcontactnotetask
        If noteResult IsNot Nothing Then
            EWSContactInSync = noteResult.Item1
            ' The backing field is assigned directly, bypassing the EWSContactNote setter, and
            ' change notification is raised only when the note is reported as in sync.
            _ewsContactNote = noteResult.Item2
            If EWSContactInSync Then RaisePropertyChanged(NameOf(EWSContactNote))
        End If
    End Sub

#End Region

    Private Async Sub SaveOutlookContactNote(note As String)
                If _LyncContactInitialization IsNot Nothing Then
                    Await _LyncContactInitialization
                End If

                ews_savecontactnotetask = EWSManager.Current.SaveOutlookContactNote(LyncContact.Uri, note)
                ' The save result becomes the in-sync flag, and EWSContactNote is re-announced
                ' whether or not the save succeeded.
                EWSContactInSync = Await ews_savecontactnotetask
        RaisePropertyChanged(NameOf(EWSContactNote))
    End Sub

    Private Async Function Retrieve_EWSContactDBViewModel() As Task(Of EWSContactDBViewModel)
        If _LyncContactInitialization IsNot Nothing Then
            Await _LyncContactInitialization
        End If
        ' The null-conditional passes Nothing through when there is no contact instead of throwing
        ' here.
        Return Await EWSManager.Current.GetOutlook_EWSContactDBViewModel(LyncContact?.Uri)

    End Function

    Private Async Function GetContactAvailability() As Task(Of List(Of EWSContactAvailability))
        If _LyncContactInitialization IsNot Nothing Then
            Await _LyncContactInitialization
        End If
        ' Availability is keyed by PrimaryEmail rather than by the contact Uri.
        Return Await EWSManager.Current.GetContactAvailability(PrimaryEmail)
    End Function


#End Region

#Region "Internal Methods"
    Friend Async Function GetListofTransferAdviserContactsUris() As Task(Of IEnumerable(Of String))
            Dim transferadvisers As New List(Of String)

            ' After waiting, only a successful completion is used; a faulted or cancelled load
            ' leaves the result as an empty list.
            If EWSContactDBVM.IsNotCompleted Then Await EWSContactDBVM.TaskCompleted

            ' This query is lazy, so the filter and GetContactByUri run again on every
            ' enumeration: Count, then each of the two queries below.
            Dim recenttransferorsindb = EWSContactDBVM.Result?.RecentTransferors?.Where(Function(r) r.sip IsNot Nothing AndAlso r.Enabled AndAlso LyncClient.GetClient.ContactManager.GetContactByUri(r.sip) IsNot Nothing)

            If EWSContactDBVM.IsSuccessfullyCompleted Then
                If recenttransferorsindb IsNot Nothing AndAlso recenttransferorsindb.Count > 0 Then
                    Dim topfrequentforwarders As New List(Of String)

                    ' Two rankings are combined: the first takes the most frequent transferors,
                    ' with ties broken by latest transfer, and the second takes the most recent,
                    ' with ties broken by count. With settings of 3 and 2, up to five URIs are
                    ' gathered, and a contact that ranks in both lists is added twice.
                    topfrequentforwarders.AddRange(From c In recenttransferorsindb
                                                  Order By c.transfercount Descending, c.lasttransferred Descending
                                                  Take My.Settings.TransferAdvisor_NumberOfMostFrequentTransferorsToReturn Select c.sip)

                    topfrequentforwarders.AddRange(From c In recenttransferorsindb
                                                   Order By c.lasttransferred Descending, c.transfercount Descending
                                                   Take My.Settings.TransferAdvisor_NumberOfMostRecentTransferorsToReturn Select c.sip)



                    If topfrequentforwarders.Count > 0 Then
                        ' Distinct removes that overlap, so the result has fewer entries than the
                        ' two settings added together whenever the rankings share a contact.
                        transferadvisers = (From s In topfrequentforwarders Distinct).ToList
                    End If
                End If
            End If
        Return transferadvisers
    End Function

#End Region


End Class
