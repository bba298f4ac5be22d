Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Input
Imports MicroMvvm

''' <summary>
''' Single shared list of on-screen alerts. Every change goes through the dispatcher or a bound
''' command, so views only see updates on the UI thread.
''' </summary>
Public NotInheritable Class AlertMessageManager
    'Singleton instance
    Private Shared manager As AlertMessageManager
    'Locking object for thread safety 
    Private Shared ReadOnly _syncLock As New Object
    'Collection object of alert messages
    Private _alertmessages As New ObservableCollection(Of AlertMessageBase)
    Friend Property CvsAlertMessages As CollectionViewSource = New CollectionViewSource
    Public ReadOnly Property AlertMessages As ICollectionView
        Get
            Return CvsAlertMessages?.View
        End Get
    End Property

    Private Shared _alertmessageslock As New Object

#Region "Constructor"
    'Private Constructor to ensure that only the Shared Current property is able to create the instance
    Private Sub New()
        ' The view reads this collection. The lock registered next lets WPF synchronise its own
        ' access when the collection changes off the UI thread.
        CvsAlertMessages.Source = _alertmessages
        'Enable thread-safe collection access
        System.Windows.Data.BindingOperations.EnableCollectionSynchronization(_alertmessages, _alertmessageslock)
    End Sub
#End Region

#Region "Shared Current Property"
    'Shared property to enforce the singleton behavior and allow access to a single instance (lazy-loaded) of this class.
    Public Shared ReadOnly Property Current As AlertMessageManager
        Get
            ' The fast path skips the lock once the instance exists. The second check inside the
            ' lock stops two threads that both saw Nothing from creating two instances.
            If manager IsNot Nothing Then Return manager
            SyncLock _syncLock
                If manager Is Nothing Then manager = New AlertMessageManager()
            End SyncLock
            Return manager
        End Get
    End Property
#End Region

    Public Sub AddAlertMessage(ByVal AlertMessage As AlertMessageBase)
        'This could potentially be initiated from a thread, so the CurrentDispacher must be called to allow the operation to be run on the UI thread
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 ' Invoke is synchronous, so the caller blocks until
                                                                 ' the UI thread has added the item. When called from
                                                                 ' the UI thread it runs inline.
                                                                 _alertmessages.Add(AlertMessage)
                                                             End Sub)
    End Sub
    Public Sub AddAlertMessage_MaintainSingleByID(ByVal AlertMessage As AlertMessageBase)
        '===This could potentially be initiated from a thread, so the CurrentDispacher must be called to allow the operation to be run on the UI thread
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 ' The check and the add run in the same dispatcher
                                                                 ' call, so no other dispatched change can slip in
                                                                 ' between. If an alert with this ID is already
                                                                 ' shown, the new one is dropped and the existing one
                                                                 ' kept.
                                                                 Dim MessageAlreadyExists = False
                                                                 For Each am As AlertMessageBase In _alertmessages
                                                                     If am.ID = AlertMessage.ID Then MessageAlreadyExists = True
                                                                 Next
                                                                 If Not MessageAlreadyExists Then _alertmessages.Add(AlertMessage)
                                                             End Sub)
    End Sub

    Public Sub RemoveAlertMessageType(ByVal AlertMessage As AlertMessageBase)
        'This could potentially be initiated from a thread, so the CurrentDispacher must be called to allow the operation to be run on the UI thread
        System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                 ' ToList copies the matches first, because removing
                                                                 ' from the collection while enumerating it would
                                                                 ' throw. Every alert sharing the ID is removed, not
                                                                 ' only this instance.
                                                                 Dim AlertMessagesToBeRemoved = _alertmessages.Where(Function(am) am.ID = AlertMessage.ID).ToList
                                                                 For Each amtbr In AlertMessagesToBeRemoved
                                                                     _alertmessages.Remove(amtbr)
                                                                 Next
                                                             End Sub)
    End Sub
    Public Sub RemoveAlertMessage(ByVal AlertMessage As AlertMessageBase)
        'This could potentially be initiated from a thread, so the CurrentDispacher must be called to allow the operation to be run on the UI thread
        If AlertMessage IsNot Nothing Then
            ' Nothing, or an alert not in the list, is ignored without a trip to the dispatcher.
            If _alertmessages.Contains(AlertMessage) Then
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         _alertmessages.Remove(AlertMessage)
                                                                     End Sub)
            End If
        End If

    End Sub

    Private Sub DismissAlertExecute(ByVal param As Object)
        Dim AlertMessageToRemove = TryCast(param, AlertMessageBase)
        ' Runs from a bound command on the UI thread, so no dispatcher call is needed.
        _alertmessages.Remove(AlertMessageToRemove)
    End Sub
    Private Function CanDismissAlertExecute(ByVal param As Object) As Boolean
        Return TryCast(param, AlertMessageBase).CanDismiss
    End Function
    Public ReadOnly Property DismissAlert As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf DismissAlertExecute, AddressOf CanDismissAlertExecute)
        End Get
    End Property
End Class
