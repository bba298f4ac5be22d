' Builds the related-people data for a contact view model: an assistant lookup and the manager,
' manager-chain, peer and direct-report lists. GetAssistant depends on GetAssistantName, which
' reads the name locally or finds it through a directory search. Each list setter creates its list
' once, clears it, refills it from a Lync contact collection and then raises a property change so
' bindings refresh.
Imports System.Threading
Imports TalsaRen
Imports TalsaRen.Extensions
Imports TalsaRen.Model
Imports MelteTro
Imports MicroMvvm
Imports Microsoft.Lync.Model

Partial Public Class ContactViewModel
    Inherits ObservableObject
    Implements IComparable, IAsyncInitialization

#Region "Mvm (MainViewModel) Notifications"
    Private Async Function GetAssistantName() As Task(Of String)

        ' An attached external contact already carries the assistant name, so no search is needed.
        If Not ContactExternal Is Nothing Then
            Return AssistantName
        Else
            Dim ContactAssistant As ContactViewModel = Nothing
            ' The SIP prefix is stripped from Uri before it is used as the search value.
            Dim sortedContacts As List(Of ContactViewModel) = Await (MVM.SearchForContact_AdvancedV2(New ContactSearchAdvanced With {.SearchValue = HelperFunctions.RemoveSipProtocolFromString(Uri), .SearchFilters = Nothing}, CancellationToken.None, 0, 20))
            ' Only GAL-backed results are kept. Descending order puts contacts with an assistant
            ' name ahead of those without one.
            Dim FilteredSortedContacts As IOrderedEnumerable(Of ContactViewModel) = From c In sortedContacts Where c.ContactExternal IsNot Nothing AndAlso TypeOf c.ContactExternal Is ContactExternal_GAL Order By c.AssistantName Descending
            If Not FilteredSortedContacts Is Nothing AndAlso FilteredSortedContacts.Count > 0 Then
                ContactAssistant = FilteredSortedContacts(0)
                ContactAssistant.InitializeLyncContactAndPropertiesFromContactExternal(CancellationToken.None)
            End If

            If Not ContactAssistant Is Nothing Then
                ' The GAL data is hydrated before AssistantName is read, so the returned value
                ' reflects directory data.
                Await ContactAssistant.HydrateContactExternalGAL(CancellationToken.None)
                Return ContactAssistant.AssistantName
            Else
                ' No GAL match yields Nothing, which GetAssistant still passes on to
                ' GetContactAsList.
                Return Nothing
            End If
        End If
    End Function
    Private Async Function GetAssistant() As Task(Of List(Of ContactViewModel))
        Dim AssistantString As String = Await GetAssistantName()
        Return Await MainViewModel.Current.GetContactAsList(AssistantString)
    End Function

    Friend Sub SetListOfManagers(cs As Group.ContactCollection)

        ' The lists are created only once and then cleared, so later calls reuse the same
        ' instances.
        If _listofmanagers Is Nothing Then
            _listofmanagers = New List(Of ContactViewModel)()
        End If

        If _listofmanagersmanager Is Nothing Then
            _listofmanagersmanager = New List(Of ContactViewModel)()
        End If

        ClearRelatedPeopleList(_listofmanagers)
        ClearRelatedPeopleList(_listofmanagersmanager)

        ' The first contact becomes the manager, and the rest go to the managers-manager list in
        ' reverse order. For example, a collection of A, B and C gives managers A and
        ' managers-manager C, B.
        If cs.Count > 0 Then
            'Get Managers Manager
            Dim mgr As Contact = cs(0)
            _listofmanagers.Add(New ContactViewModel(mgr, _Mvm))
            For Each c In (From x In cs.Reverse Where Not x.Equals(mgr))
                _listofmanagersmanager.Add(New ContactViewModel(c, _Mvm))
            Next
        End If
        RaisePropertyChanged("ListOfManagers")
        RaisePropertyChanged("ListOfManagersManager")
    End Sub
    Friend Sub SetListOfPeers(cs As Group.ContactCollection)

        If _listofpeers Is Nothing Then
            _listofpeers = New List(Of ContactViewModel)()
        End If

        ClearRelatedPeopleList(_listofpeers)

        ' Each peer contact is wrapped in its own new view model that shares _Mvm.
        For Each c In cs
            _listofpeers.Add(New ContactViewModel(c, _Mvm))
        Next

        RaisePropertyChanged("ListOfPeers")
    End Sub

    Friend Sub SetListOfDirectReports(cs As Group.ContactCollection)

        If _listofdirectreports Is Nothing Then
            _listofdirectreports = New List(Of ContactViewModel)()
        End If

        ClearRelatedPeopleList(_listofdirectreports)

        For Each c In cs
            _listofdirectreports.Add(New ContactViewModel(c, _Mvm))
        Next

        RaisePropertyChanged("ListOfDirectReports")
    End Sub
#End Region

End Class
