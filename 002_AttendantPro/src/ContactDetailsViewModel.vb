' Holds the contact detail panels in one observable collection and exposes two filtered views of
' it: pinned panels sorted by Order, and the unpinned rest. A setup method fills the collection,
' either with a fixed popout set or, when embedded, from layouts saved in settings, falling back
' to three defaults. The filters run only when a view is built or refreshed, so RefreshViews must
' follow changes to Pinned or bulk edits; it also raises RefreshContactViewsEvent so listeners can
' redraw. SaveLayout writes the current panel list back to settings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports MicroMvvm
Public Class ContactDetailsViewModel
    Inherits ObservableObject
    Implements IDetailsViewModel

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()


#Region "Events"

#End Region

#Region "Properties and Members"
    ' details is the overall collection that is hidden
    Private _contactDetails As ObservableCollection(Of DetailPanelWrapper)
    ' pinned are the ones that load the left side
    ' left voer has any remaining (not pinned)
    ' we show all in details user control
    ' we show only popped out windows on the left
    Public Event RefreshContactViewsEvent()

    Private _cvm As ContactViewModel
    Public Property CVM As ContactViewModel
        Get
            Return _cvm
        End Get
        Set(ByVal value As ContactViewModel)
            _cvm = value
            RaisePropertyChanged("CVM")
        End Set
    End Property

    ''' <summary>
    ''' Both view sources use _contactDetails as their Source, so each panel is held once but shows
    ''' in exactly one view, depending on its Pinned flag.
    ''' </summary>
    Private WithEvents _pinnedContactDetails As CollectionViewSource
    Public ReadOnly Property PinnedContactDetails As ICollectionView
        Get
            Return _pinnedContactDetails.View
        End Get
    End Property

    ''' <summary>
    ''' No sort description is set here, so unpinned panels appear in collection order.
    ''' </summary>
    Private WithEvents _unPinnedContactDetails As CollectionViewSource
    Public ReadOnly Property UnPinnedContactDetails As ICollectionView
        Get
            Return _unPinnedContactDetails.View
        End Get
    End Property


    Private _mode As PanelMode
    Private Property Mode As PanelMode Implements IDetailsViewModel.Mode
        Get
            Return _mode
        End Get
        Set(ByVal value As PanelMode)
            _mode = value
        End Set
    End Property

    Public ReadOnly Property Details As ObservableCollection(Of DetailPanelWrapper)
        Get
            Return _contactDetails
        End Get
    End Property

#End Region

#Region "Setup"

    Sub New(mode As PanelMode)
        logger.Trace($"{NameOf(ContactDetailsViewModel)}: New")
        Me.Mode = mode
        _contactDetails = New ObservableCollection(Of DetailPanelWrapper)

        _pinnedContactDetails = New CollectionViewSource
        ' Live sorting re-sorts the pinned view when a panel's Order changes without a manual
        ' refresh. Filtering has no live flag, so a change to Pinned still needs RefreshViews.
        _pinnedContactDetails.IsLiveSortingRequested = True
        _pinnedContactDetails.SortDescriptions.Add(New SortDescription("Order", ListSortDirection.Ascending))
        _pinnedContactDetails.Source = _contactDetails

        _unPinnedContactDetails = New CollectionViewSource
        _unPinnedContactDetails.Source = _contactDetails

        ' Each view calls its filter for every item whenever it is built or refreshed.
        AddHandler _pinnedContactDetails.Filter, AddressOf Contacts_CollectionViewSource_Filter
        AddHandler _unPinnedContactDetails.Filter, AddressOf Contacts_UnPinnedCollectionViewSource_Filter
    End Sub

    ''' <summary>
    ''' We are setting up the VM differently for the popout then we are embedded
    ''' </summary>
    Public Sub SetupPopoutVm(cvm As ContactViewModel, mvm As MainViewModel)
        logger.Trace($"{NameOf(SetupPopoutVm)}: Enter")
        Me.CVM = cvm
        Try
            ' Popout panels also receive the contact view model directly. With these values the
            ' pinned view holds only CompanyInfoContact, while RelatedPeopleContact and
            ' ContactCalendar go to the unpinned view in that order.
            _contactDetails.Add(New CompanyInfoContact(mvm, Me) With {.Pinned = True, .Order = 1, .CVM = cvm})
            _contactDetails.Add(New RelatedPeopleContact(mvm, Me) With {.Pinned = False, .Order = 2, .CVM = cvm})
            _contactDetails.Add(New ContactCalendar(mvm, Me) With {.Pinned = False, .Order = 3, .CVM = cvm})
            ' A refresh is needed so both filters apply the new panels' Pinned values.
            RefreshViews()
        Catch ex As Exception
            ' Any exception is logged and swallowed, and panels added before the failure stay in
            ' the collection.
            logger.Error(ex, $"ERROR: {NameOf(SetupPopoutVm)}")
        End Try
    End Sub

    Public Sub SetupEmbeddedVm(cvm As ContactViewModel, mvm As MainViewModel)
        logger.Trace($"{NameOf(SetupEmbeddedVm)}: Enter")
        Me.CVM = cvm
        Try
            ' An empty saved list means no layout was stored, so the three default panels are
            ' used. Every item goes through AddIfDoesntExistInCollection, whose Boolean result is
            ' checked in the saved-layout branch.
            If My.Settings.ContactDetailLayouts.Count = 0 Then
                logger.Trace($"No {NameOf(My.Settings.ContactDetailLayouts)} found in settings. Adding new ones.")
                HelperFunctions.AddIfDoesntExistInCollection(_contactDetails, New CompanyInfoContact(mvm, Me) With {.Pinned = True, .Order = 1})
                HelperFunctions.AddIfDoesntExistInCollection(_contactDetails, New RelatedPeopleContact(mvm, Me) With {.Pinned = False, .Order = 2})
                HelperFunctions.AddIfDoesntExistInCollection(_contactDetails, New ContactCalendar(mvm, Me) With {.Pinned = False, .Order = 3})
            Else
                logger.Trace($"Using the {NameOf(My.Settings.ContactDetailLayouts)} found in the settings.")
                For Each d In My.Settings.ContactDetailLayouts
                    ' Only panels reported as added get SetViewModels(mvm, Me), so a saved panel
                    ' already in the collection is not rewired. Saved panels keep their stored
                    ' Pinned and Order values.
                    If HelperFunctions.AddIfDoesntExistInCollection(_contactDetails, d) Then
                        d.SetViewModels(mvm, Me)
                    End If
                Next
            End If
        Catch ex As Exception
            logger.Error(ex, $"ERROR: {NameOf(SetupEmbeddedVm)}")
        End Try
    End Sub
#End Region

#Region "Methods"
    Private Sub Contacts_UnPinnedCollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        ' This is the complement of the pinned filter: a panel with Pinned False, such as the
        ' default RelatedPeopleContact, is accepted here.
        Dim detail = CType(e.Item, DetailPanelItem)
        If detail.Pinned Then
            e.Accepted = False
            Return
        End If
        e.Accepted = True
    End Sub

    Private Sub Contacts_CollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        ' Accepts only panels with Pinned True, so this view and the unpinned one never share a
        ' panel.
        Dim detail = CType(e.Item, DetailPanelItem)
        If detail.Pinned Then
            e.Accepted = True
            Return
        End If
        e.Accepted = False
    End Sub

    Public Sub RefreshViews() Implements IDetailsViewModel.RefreshViews
        logger.Trace($"{NameOf(RefreshViews)}: Enter")
        ' Both views re-run their filters before the event is raised, so handlers see the updated
        ' views.
        _unPinnedContactDetails.View.Refresh()
        _pinnedContactDetails.View.Refresh()
        RaiseEvent RefreshContactViewsEvent()
    End Sub

    ''' <summary>
    ''' Replaces the settings list with a new collection holding the same panel objects, both pinned
    ''' and unpinned, in current collection order. The saved Pinned and Order values therefore come
    ''' from the live panels.
    ''' </summary>
    Public Sub SaveLayout(preventSaving As Boolean)
        logger.Trace($"{NameOf(SaveLayout)}: Enter: preventSaving={preventSaving}")
        ' When preventSaving is True nothing is written, and settings keep the previous layout.
        If preventSaving Then Return
        ' save to settings
        My.Settings.ContactDetailLayouts = New ObservableCollection(Of DetailPanelWrapper)(_contactDetails.ToList)
    End Sub

    Public Sub Clear()
        logger.Trace($"{NameOf(Clear)}: Enter")
        ' Clearing the source empties both views, and RefreshViews then notifies listeners.
        _contactDetails.Clear()
        RefreshViews()
    End Sub

    Public Sub SetCVM(cvm As ContactViewModel)
        logger.Trace($"{NameOf(SetCVM)}: Enter")
        Me.CVM = cvm
    End Sub

    Public Function GetCollection() As List(Of DetailPanelWrapper) Implements IDetailsViewModel.GetCollection
        logger.Trace($"{NameOf(GetCollection)}: Enter")
        ' Returns only pinned panels, in ascending Order as sorted by the pinned view (for example
        ' Order 1, then 2). Unpinned panels are left out.
        Return PinnedContactDetails.Cast(Of DetailPanelWrapper).ToList
    End Function
#End Region

End Class
