' Manages conversation detail panels the same way: one observable collection backs a pinned view
' sorted by Order and an unpinned view, each selected by a filter on Pinned. SetupEmbeddedVm
' stores the conversation history view model and fills the collection from settings or from four
' default panels. RefreshViews re-runs both filters and raises
' RefreshConversationHistoryViewsEvent. Clear empties the panels, and SaveLayout copies them back
' into settings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports MicroMvvm

Public Class ConversationDetailsViewModel
    Inherits ObservableObject
    Implements IDetailsViewModel

    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Events"
    Public Event RefreshConversationHistoryViewsEvent()
#End Region

#Region "Properties and Members"
    ''' <summary>
    ''' This is the single source for both views; each panel appears in the pinned or unpinned view
    ''' according to its Pinned flag.
    ''' </summary>
    Private _conversationDetails As ObservableCollection(Of DetailPanelWrapper)
    Private WithEvents _pinnedCallDetails As CollectionViewSource
    Public ReadOnly Property PinnedCallDetails As ICollectionView
        Get
            Return _pinnedCallDetails.View
        End Get
    End Property

    Private WithEvents _unPinnedCallDetails As CollectionViewSource
    Public ReadOnly Property UnPinnedCallDetails As ICollectionView
        Get
            Return _unPinnedCallDetails.View
        End Get
    End Property

    Private _vm As ConversationHistoryViewModel
    Public Property VM As ConversationHistoryViewModel
        Get
            Return _vm
        End Get
        Set(ByVal value As ConversationHistoryViewModel)
            _vm = value
            RaisePropertyChanged("VM")
        End Set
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
#End Region

#Region "Setup"

    Sub New(mode As PanelMode)
        logger.Trace($"{NameOf(ConversationDetailsViewModel)}: New")
        Me.Mode = mode
        _conversationDetails = New ObservableCollection(Of DetailPanelWrapper)
        _pinnedCallDetails = New CollectionViewSource
        ' Live sorting keeps pinned panels ordered by Order as that value changes. The unpinned
        ' view has no sort description and follows collection order.
        _pinnedCallDetails.IsLiveSortingRequested = True
        _pinnedCallDetails.SortDescriptions.Add(New SortDescription("Order", ListSortDirection.Ascending))
        _pinnedCallDetails.Source = _conversationDetails

        _unPinnedCallDetails = New CollectionViewSource
        _unPinnedCallDetails.Source = _conversationDetails
        ' Filters run per item whenever a view is built or refreshed, not when Pinned changes.
        AddHandler _pinnedCallDetails.Filter, AddressOf CollectionViewSource_Filter
        AddHandler _unPinnedCallDetails.Filter, AddressOf UnPinnedCollectionViewSource_Filter
    End Sub
    Public Sub SetupEmbeddedVm(vm As ConversationHistoryViewModel, mvm As MainViewModel)
        logger.Trace($"{NameOf(SetupEmbeddedVm)}: Enter")
        Me.VM = vm
        Try
            ' With no saved layout, CompanyInfoDetail and CallInfoDetail start pinned at Orders 1
            ' and 2 and show in that order. RecordingInfoDetail and CrmInfoDetail go to the
            ' unsorted unpinned view in insertion order, so their shared Order 3 plays no part
            ' there.
            If My.Settings.ConversationDetailLayouts.Count = 0 Then
                HelperFunctions.AddIfDoesntExistInCollection(_conversationDetails, New CompanyInfoDetail(mvm, Me) With {.Pinned = True, .Order = 1})
                HelperFunctions.AddIfDoesntExistInCollection(_conversationDetails, New CallInfoDetail(mvm, Me) With {.Pinned = True, .Order = 2})
                HelperFunctions.AddIfDoesntExistInCollection(_conversationDetails, New RecordingInfoDetail(mvm, Me) With {.Pinned = False, .Order = 3})
                HelperFunctions.AddIfDoesntExistInCollection(_conversationDetails, New CrmInfoDetail(mvm, Me) With {.Pinned = False, .Order = 3})
            Else
                For Each d In My.Settings.ConversationDetailLayouts
                    ' Only panels that AddIfDoesntExistInCollection reports as added receive
                    ' SetViewModels(mvm, Me); panels already present are not rewired.
                    If HelperFunctions.AddIfDoesntExistInCollection(_conversationDetails, d) Then
                        d.SetViewModels(mvm, Me)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, and panels added before the failure stay.
            logger.Error(ex, $"ERROR: {NameOf(SetupEmbeddedVm)}")
        End Try
    End Sub
#End Region

    Public Function GetCollection() As List(Of DetailPanelWrapper) Implements IDetailsViewModel.GetCollection
        logger.Trace($"{NameOf(GetCollection)}: Enter")
        ' Returns only pinned panels in ascending Order; with the defaults this is
        ' CompanyInfoDetail, then CallInfoDetail.
        Return PinnedCallDetails.Cast(Of DetailPanelWrapper).ToList
    End Function

#Region "Methods"
    Private Sub CollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        ' Accepts only panels with Pinned True, the opposite of the unpinned filter below.
        Dim detail = CType(e.Item, DetailPanelItem)
        If detail.Pinned Then
            e.Accepted = True
            Return
        End If
        e.Accepted = False
    End Sub

    Private Sub UnPinnedCollectionViewSource_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        Dim detail = CType(e.Item, DetailPanelItem)
        If detail.Pinned Then
            e.Accepted = False
            Return
        End If
        e.Accepted = True
    End Sub

    Public Sub RefreshViews() Implements IDetailsViewModel.RefreshViews
        logger.Trace($"{NameOf(RefreshViews)}: Enter")
        ' Both filters re-run before the event fires, so listeners see the current split.
        _unPinnedCallDetails.View.Refresh()
        _pinnedCallDetails.View.Refresh()
        RaiseEvent RefreshConversationHistoryViewsEvent()
    End Sub

    Public Sub Clear()
        logger.Trace($"{NameOf(Clear)}: Enter")
        ' Emptying the source empties both views, and the refresh then notifies listeners.
        _conversationDetails.Clear()
        RefreshViews()
    End Sub

    Public Sub SetVm(vm As ConversationHistoryViewModel)
        logger.Trace($"{NameOf(SetVm)}: Enter")
        Me.VM = vm
    End Sub

    Public Sub SaveLayout(preventSaving As Boolean)
        logger.Trace($"{NameOf(SaveLayout)}: Enter: preventSaving={preventSaving}")
        ' With preventSaving True, settings keep the previous layout. Otherwise the settings list
        ' is replaced by a new collection holding the same panel objects, in collection order.
        If preventSaving Then Return
        My.Settings.ConversationDetailLayouts = New ObservableCollection(Of DetailPanelWrapper)(_conversationDetails.ToList)
    End Sub
#End Region

End Class
