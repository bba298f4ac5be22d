' Presents one call-history entry built from a call detail record: the other party, when the call
' ended, how long it lasted and was held, whether it was missed, and that party's live presence.
' The constructor attaches a notification-chain manager whose default action raises
' PropertyChanged for a dependent property, then fills the fields from the record. The matching
' contact view model is fetched lazily from the main view model by URI, and PresenceStatus follows
' that contact's presence through a chain.
Imports System.ComponentModel
Imports TalsaRen.Model
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports NLog
Imports System.Web
Imports MahApps.Metro.SimpleChildWindow
Imports Microsoft.Lync.Model
Imports System.Runtime.CompilerServices
Imports Humanizer
Imports Humanizer.Localisation
Imports MicroMvvm

Public Class ConversationHistoryViewModel
    Inherits ObservableObject
    Private logger As Logger = LogManager.GetCurrentClassLogger()

    Protected ReadOnly myNotificationChainManager As NotificationChainManager = New NotificationChainManager()
    Private _DisplayName As String = ""
    Private _callTime As Date
    Private _callType As String
    Private _cvm As ContactViewModel
    Private _callDetail As CallDetailRecord
    Private _otherPartyUri As String
    Private _mvm As MainViewModel

    Public ReadOnly Property UniqueId As Integer
        Get
            Return CallDetail.CallDetailRecordId
        End Get
    End Property

    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
            RaisePropertyChanged("DisplayName")
        End Set
    End Property

    Public ReadOnly Property HoldTimeDisplay
        Get
            ' Humanizes with precision 2 between weeks and seconds, joined by a comma: a hold of 1
            ' hour 2 minutes 5 seconds shows as "1 hour, 2 minutes".
            Return CallDetail.HoldTime.Humanize(2, Nothing, TimeUnit.Week, TimeUnit.Second, ", ")
        End Get
    End Property

    Public ReadOnly Property Duration
        Get
            Return CallDetail.CallLength.Humanize(2, Nothing, TimeUnit.Week, TimeUnit.Second, ", ")
        End Get
    End Property

    Public Property CallTime As Date
        Get
            Return _callTime
        End Get
        Set(value As Date)
            _callTime = value
            RaisePropertyChanged("CallTime")
        End Set
    End Property

    Public Property CallType As String
        Get
            Return _callType
        End Get
        Set(value As String)
            _callType = value
            RaisePropertyChanged("CallType")
        End Set
    End Property

    Public ReadOnly Property PresenceStatus As PresenceIconStatus
        Get
            ' Each read registers, under the name PresenceStatus, a chain from CVM to its
            ' PresenceStatus so a presence change on the contact is raised as a change of this
            ' property; with no contact the status is Unknown.
            myNotificationChainManager.CreateOrGet("PresenceStatus").Configure(Function(cn As NotificationChain) cn.On(Of ContactViewModel, PresenceIconStatus)(Function() CVM, Function(cc) cc.PresenceStatus)).Finish(False)
            If CVM Is Nothing Then Return PresenceIconStatus.Unknown
            Return CVM.PresenceStatus
        End Get
    End Property

    Public Property CVM As ContactViewModel
        Get
            ' The contact is resolved once from the main view model by OtherPartyUri and cached;
            ' assigning CVM bypasses that lookup.
            If _cvm Is Nothing Then
                _cvm = mvm.GetOrCreateContactViewModelByUri(OtherPartyUri)
            End If
            Return _cvm
        End Get
        Set(value As ContactViewModel)
            _cvm = value
            RaisePropertyChanged("CVM")
        End Set
    End Property

    Public Property CallDetail As CallDetailRecord
        Get
            Return _callDetail
        End Get
        Set(value As CallDetailRecord)
            _callDetail = value
            RaisePropertyChanged("CallDetail")
        End Set
    End Property

    Public Property OtherPartyUri As String
        Get
            Return _otherPartyUri
        End Get
        Set(value As String)
            _otherPartyUri = value
            RaisePropertyChanged("OtherPartyUri")
        End Set
    End Property

    Private Property mvm As MainViewModel
        Get
            Return _mvm
        End Get
        Set(value As MainViewModel)
            _mvm = value
        End Set
    End Property

    Public Sub New(uri As String, ByRef parentviewmodel As MainViewModel, history As CallDetailRecord)
        Try
            ' The chain manager observes this object, and its default call raises PropertyChanged
            ' for whichever dependent property a chain names.
            myNotificationChainManager.Observe(Me)
            myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String, dependentProperty As String)
                                                          RaisePropertyChanged(dependentProperty)
                                                      End Sub)
            mvm = parentviewmodel
            OtherPartyUri = uri
            CallDetail = history
            ' Only an unconnected incoming call counts as missed: Connected False with direction
            ' "IN" gives "Missed", while an unconnected "OUT" call keeps "OUT".
            If CallDetail.Connected = False AndAlso CallDetail.CallDirection = "IN" Then
                CallType = "Missed"
            Else
                CallType = CallDetail.CallDirection
            End If

            ' Incoming calls show the caller's name and all others the callee's; CallTime is the
            ' end of the call, not its start.
            DisplayName = If(history.CallDirection = "IN", history.CallerName, history.CalleeName)
            CallTime = history.EndDateTime
        Catch ex As Exception
            logger.Error(ex, "Error in ConversationContact New")
        End Try
    End Sub

    Public Sub Dispose()
    End Sub

    Public Overrides Function ToString() As String
        ' Returns Nothing when no record was assigned.
        Return CallDetail?.ToString
    End Function

End Class
