' Keeps one process-wide connection to the response-group agent web service and turns its
' Begin/End calls into ActionCompleted events raised on the UI thread. Initialize builds and opens
' the client from a host and a credential. Refresh and a thread-pool timer then request the group
' list, which the completion callback passes to AcdGroupManager. Each Begin call and each End call
' in its callback goes through ExecuteAsyncOperation, which runs calls one at a time under a lock
' and reconnects with the stored host and credential when the client is not open. After an error,
' that method discards the client so that the next call reconnects. The timer ticks every 10
' seconds while connected and slows to 300 seconds during a connection attempt, staying slow until
' a call finds the client open again.
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Text
Imports NLog


Public NotInheritable Class RGSManager
    ''' <summary>
    ''' Single instance, created lazily by Current; the private constructor keeps other code from
    ''' making more.
    ''' </summary>
    Private Shared manager As RGSManager
    Private Shared ReadOnly _syncLock As New Object
    ''' <summary>
    ''' Lock taken by ExecuteAsyncOperation, so calls made through it from timer ticks, UI commands
    ''' and service callbacks run one at a time.
    ''' </summary>
    Private mutex As New Object
    ''' <summary>
    ''' Nothing before the first Initialize and after a failed call has closed or aborted it;
    ''' IsServiceValid treats both cases as not connected.
    ''' </summary>
    Private service As RGS.RgsAgentServiceClient
    Private timer As Timer
    Private WasConnectedInitially As Boolean = False
    ''' <summary>
    ''' Set for the duration of Initialize. A nested call, such as Refresh reaching
    ''' ExecuteAsyncOperation with a closed client, therefore exits at once instead of recursing.
    ''' </summary>
    Private _initializing As Boolean
    ''' <summary>
    ''' Host and credential from the last Initialize, reused when ExecuteAsyncOperation reconnects.
    ''' </summary>
    Private ReadOnly Property LyncWSURL As String
    Private ReadOnly Property NetworkCred As Net.NetworkCredential
    Public Shared ReadOnly Property Current As RGSManager
        Get
            ' Double-checked locking. The unlocked test skips the lock once the instance exists,
            ' and the second test inside the lock stops two first callers from both constructing
            ' one.
            If manager IsNot Nothing Then Return manager
            SyncLock _syncLock
                If manager Is Nothing Then
                    manager = New RGSManager
                End If
            End SyncLock
            Return manager
        End Get
    End Property
    Friend ReadOnly Property IsServiceValid As Boolean
        Get
            If service Is Nothing Then Return False
            ' True only for an existing client in the Opened state; Created, Opening, Closing,
            ' Closed and Faulted all count as invalid.
            Return CBool(service?.State = ServiceModel.CommunicationState.Opened)
        End Get
    End Property
    Private logger As NLog.Logger = LogManager.GetCurrentClassLogger()
    Private Sub New()
        ' Reads AcdGroupManager.Current once and discards the result, so that instance is obtained
        ' as soon as this one is built.
        Dim m = AcdGroupManager.Current
    End Sub
    Private Sub DispatchWorkItem(command As Action)
        ' BeginInvoke queues the command on the UI thread and returns without waiting.
        Application.Current.Dispatcher.BeginInvoke(command)
    End Sub
    ''' <summary>
    ''' Runs operation under mutex and reports through succeeded whether it ran without throwing. On
    ''' failure the returned value is the default of TResult, that is Nothing, False or zero.
    ''' </summary>
    Private Function ExecuteAsyncOperation(Of TResult)(operation As System.Func(Of TResult),
                                                       action As RGSActions,
                                                       ByRef succeeded As Boolean) As TResult
        Dim result As TResult = Nothing
        SyncLock mutex
            succeeded = False
            Dim isValid = IsServiceValid
            If Not isValid Then
                ' Monitor locks are re-entrant, so Initialize can call Refresh, which re-enters
                ' this method on the same thread; by then the client is open and BeginGetGroups
                ' runs. If Initialize fails, isValid stays False, the operation is skipped and the
                ' timer stays at the slow rate.
                Initialize(LyncWSURL, NetworkCred)
                isValid = IsServiceValid
                ' The reconnect succeeded, so this restores the 10-second refresh that Initialize
                ' had slowed to 300 seconds.
                If isValid Then ResumeTimerSpeed()
            End If
            If isValid Then
                Try
                    result = operation()
                    succeeded = True
                Catch ex As Exception
                    logger.Error(ex, $"Error: {NameOf(ExecuteAsyncOperation)}")
                    ' Any exception from the call discards the client: a Faulted channel is
                    ' aborted and a channel in any other state is closed. Setting service to
                    ' Nothing makes the next call reconnect through Initialize.
                    Try
                        If service.State = ServiceModel.CommunicationState.Faulted Then
                            logger.Trace("Attempting to abort rgs service")
                            ' Wrapped in a three-second Polly timeout policy. Errors from closing
                            ' or aborting are logged by the outer Catch and not rethrown.
                            Polly.Policy.Timeout(TimeSpan.FromSeconds(3)).
                                Execute(Sub()
                                            service.Abort()
                                            service = Nothing
                                        End Sub)
                        Else
                            logger.Trace("Attempting to close rgs service")
                            Polly.Policy.Timeout(TimeSpan.FromSeconds(3)).
                                Execute(Sub()
                                            service.Close()
                                            service = Nothing
                                        End Sub)
                        End If
                    Catch ex1 As Exception
                        logger.Error(ex1, "An error attempting to close or abort rgs service.")
                    End Try
                    succeeded = False
                End Try
            End If
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' Fire-and-forget form for Begin calls. Only failure is reported here, because on success the
    ''' completion callback raises ActionCompleted itself.
    ''' </summary>
    Private Sub ExecuteAsyncOperation(Of TResult)(operation As System.Func(Of TResult), action As RGSActions)
        Dim success As Boolean
        ExecuteAsyncOperation(operation, action, success)
        If Not success Then RaiseActionCompleted(action, False)
    End Sub
    ''' <summary>
    ''' Enables the bulk commands only when they have work to do. SignInMultiple needs at least one
    ''' signed-out group and SignOutMultiple at least one signed-in group; every other action
    ''' returns False.
    ''' </summary>
    Friend Function GetActionCapability(action As RGSActions) As Boolean
        GetActionCapability = False
        Select Case action
            Case RGSActions.SignInMultiple
                GetActionCapability = 0 < AcdGroupManager.Current.GetSignedOutGuid().Count
            Case RGSActions.SignOutMultiple
                GetActionCapability = 0 < AcdGroupManager.Current.GetSignedInGuid().Count
        End Select
    End Function
    ''' <summary>
    ''' Replaces any existing client with a new one for the given host. Connection failures are
    ''' logged and reported as ActionCompleted(Connect, False) rather than thrown.
    ''' </summary>
    Friend Sub Initialize(SfBWebServicesURL As String, Optional nc As System.Net.NetworkCredential = Nothing)
        Const WebTicketSuffix = "/WebTicket/WebTicketService.svc"
        Const RGSServiceSuffix = "/RgsClients/AgentService.svc"
        ' Returns at once while another Initialize is running, including the nested call that
        ' comes from Refresh through ExecuteAsyncOperation.
        If _initializing Then Exit Sub
        Try
            Trace("Initializing RGS Web Service connection", NameOf(Initialize))
            ' Stored before anything can fail, so a later reconnect uses these values even when
            ' this attempt throws.
            _LyncWSURL = SfBWebServicesURL
            _NetworkCred = nc
            _initializing = True
            ' Sets the timer to 300 seconds while connecting, so ticks do not keep triggering
            ' reconnects. On the first call the timer does not exist yet, and this does nothing.
            ReduceTimerSpeed()
            ' Group data from the old connection is dropped; Refresh refills it once the new
            ' client is open.
            AcdGroupManager.Current.ClearGroups()
            If service IsNot Nothing Then
                Trace("Service was opened previously. Close it.", NameOf(Initialize))
                service.Close()
                service = Nothing
            End If
            ' Both endpoints are https addresses built from the stored host followed by a fixed
            ' path suffix.
            Dim authProvider As New RGSClient.WebTicketAuthLib.WebTicketAuthProvider($"https://{LyncWSURL}{WebTicketSuffix}", nc)
            Dim serviceClient = New RGSClient.WebTicketAuthLib.ServiceClient(Of RGS.RgsAgentServiceClient, RGS.RgsAgentService)($"https://{LyncWSURL}{RGSServiceSuffix}", authProvider)
            service = serviceClient.GetWcfClient
            If service IsNot Nothing Then
                Trace("Open Service.", NameOf(Initialize))
                service.Open()
                ' Refresh starts the first group fetch; StartTimer then creates the timer if
                ' needed and sets it to 10 seconds.
                Refresh()
                StartTimer()
            End If
        Catch ex As RGSClient.WebTicketAuthLib.WebTicketException
            logger.Error(ex, "Initialize - unable to connect to the RGS service")
            RaiseActionCompleted(RGSActions.Connect, False)
        Catch ex As Exception
            logger.Error(ex, "Initialize - unable to connect to the RGS service")
            RaiseActionCompleted(RGSActions.Connect, False)
        Finally
            _initializing = False
        End Try
    End Sub
    Private Sub OnServiceGetGroupsCompleted(ar As IAsyncResult)
        Dim success As Boolean = False
        ' The End call also runs through ExecuteAsyncOperation, so a failed End discards the
        ' client just as a failed Begin does.
        Dim groups = ExecuteAsyncOperation(Function() service.EndGetGroups(ar),
                                           RGSActions.GetGroups,
                                           success)
        If success AndAlso groups IsNot Nothing Then
            ' Groups are replaced only when the call succeeded and returned a list;
            ' ActionCompleted still reports success when the list is Nothing.
            AcdGroupManager.Current?.SetGroups(groups)
        End If
        RaiseActionCompleted(RGSActions.GetGroups, success)
    End Sub
    Private Sub OnServiceGetActiveResponseGroupsCompleted(ar As IAsyncResult)
        Dim success As Boolean = False
        Dim cqResponseGroups = ExecuteAsyncOperation(Function() service.EndGetActiveResponseGroups(ar),
                                               RGSActions.GetWorkflows,
                                                success)
        If success AndAlso cqResponseGroups IsNot Nothing Then
            ' BeginInvoke does not wait; the message box and ActionCompleted below are both queued
            ' on the UI thread.
            Application.Current?.Dispatcher?.BeginInvoke(
                Sub()
                    ' Builds one line per workflow with its display name, URI and the two flags,
                    ' all shown together in a single message box.
                    Dim sb As New StringBuilder
                    For Each g In cqResponseGroups
                        sb.AppendLine($"{g.DisplayName}: {g.Uri}   Anon: {g.IsAnonymized}, Outbound: {g.IsOutboundAllowed}")
                    Next
                    MsgBox(sb.ToString())
                End Sub)
        End If
        RaiseActionCompleted(RGSActions.GetWorkflows, success)
    End Sub
    Private Sub OnServiceSignInSingleCompleted(ar As IAsyncResult)
        Dim success As Boolean = True
        ' The left operand is read as True before the call, so success ends as True And the End
        ' result; an exception makes that result the default and success False. For example, if
        ' EndSignIn returns False, success is False, Refresh is skipped and ActionCompleted
        ' reports failure.
        success = success And ExecuteAsyncOperation(Function() service.EndSignIn(ar),
                                                    RGSActions.SignInSingle,
                                                    success)
        ' A successful sign-in changes group state, so the group list is fetched again.
        If success Then Refresh()
        RaiseActionCompleted(RGSActions.SignInSingle, success)
    End Sub
    Private Sub OnServiceSignOutSingleCompleted(ar As IAsyncResult)
        Dim success As Boolean = True
        success = success And ExecuteAsyncOperation(Function() service.EndSignOut(ar),
                                                    RGSActions.SignOutSingle,
                                                    success)
        If success Then Refresh()
        RaiseActionCompleted(RGSActions.SignOutSingle, success)
    End Sub
    Private Sub OnServiceSignInMultipleCompleted(ar As IAsyncResult)
        Dim success As Boolean = True
        success = success And ExecuteAsyncOperation(Function() service.EndSignInMultiple(ar),
                                                    RGSActions.SignInMultiple,
                                                    success)
        If success Then Refresh()
        RaiseActionCompleted(RGSActions.SignInMultiple, success)
    End Sub
    Private Sub OnServiceSignOutMultipleCompleted(ar As IAsyncResult)
        Dim success As Boolean = True
        success = success And ExecuteAsyncOperation(Function() service.EndSignOutMultiple(ar),
                                                    RGSActions.SignOutMultiple,
                                                    success)
        If success Then Refresh()
        RaiseActionCompleted(RGSActions.SignOutMultiple, success)
    End Sub
    Private Sub RaiseActionCompleted(action As RGSActions, succeeded As Boolean)
        ' Marshals the event to the UI thread without waiting. Handlers run on the dispatcher
        ' thread after this method returns and may update bound UI directly.
        DispatchWorkItem(Sub() RaiseEvent ActionCompleted(Me, New ActionEventArgs(Of RGSActions)(action, succeeded)))
    End Sub
    Friend Sub Refresh()
        Trace("Refresh groups.", NameOf(Refresh))
        ' Only starts the request; the groups arrive later in OnServiceGetGroupsCompleted on a
        ' callback thread.
        ExecuteAsyncOperation(Function() service.BeginGetGroups(AddressOf OnServiceGetGroupsCompleted, Nothing),
                                         RGSActions.GetGroups)
    End Sub
    Friend Sub SignInSingle(groupid As Guid)
        Trace($"Sign IN Single Group: {groupid}", NameOf(SignInSingle))
        ExecuteAsyncOperation(Function() service.BeginSignIn(groupid,
                                                             AddressOf OnServiceSignInSingleCompleted,
                                                             Nothing),
                              RGSActions.SignInSingle)
    End Sub
    Friend Sub SignOutSingle(groupid As Guid)
        Trace($"Sign OUT Single Group: {groupid}", NameOf(SignOutSingle))
        ExecuteAsyncOperation(Function() service.BeginSignOut(groupid,
                                                              AddressOf OnServiceSignOutSingleCompleted,
                                                              Nothing),
                              RGSActions.SignOutSingle)
    End Sub
    Friend Sub SignInAll()
        ' The ids are captured now, so a group whose state changes before the call completes is
        ' still sent.
        Dim ids = AcdGroupManager.Current.GetSignedOutGuid()
        ' With no signed-out group the method returns silently and raises no ActionCompleted.
        If Not 0 < ids.Count Then Exit Sub
        Trace("Sign IN All Groups.", NameOf(SignInAll))
        ExecuteAsyncOperation(
                Function() service.BeginSignInMultiple(ids,
                                                       AddressOf OnServiceSignInMultipleCompleted,
                                                       Nothing),
                                                       RGSActions.SignInMultiple)
    End Sub
    Friend Sub SignOutAll()
        Dim ids = AcdGroupManager.Current.GetSignedInGuid()
        ' Same early exit as SignInAll, taken when no group is signed in.
        If Not 0 < ids.Count Then Exit Sub
        Trace("Sign OUT All Groups.", NameOf(SignOutAll))
        ExecuteAsyncOperation(
                Function() service.BeginSignOutMultiple(ids,
                                                        AddressOf OnServiceSignOutMultipleCompleted,
                                                        Nothing),
                                                        RGSActions.SignOutMultiple)
    End Sub
    Private Sub StartTimer()
        If timer Is Nothing Then
            Trace("Start Timer", NameOf(StartTimer))
            ' The single-argument Timer constructor creates a timer that does not fire until
            ' Change gives it a due time and a period.
            timer = New Timer(AddressOf OnTimerTick)
        End If
        ResumeTimerSpeed()
    End Sub
    Private Sub OnTimerTick(state As Object)
        ' Runs on a thread-pool thread; the lock in ExecuteAsyncOperation keeps this refresh from
        ' overlapping a call started from the UI.
        Refresh()
    End Sub
    ''' <summary>
    ''' Both values are in seconds: 300 while connecting or after a failed reconnect, and 10 while
    ''' connected.
    ''' </summary>
    Private Const slowtimerspeed_seconds As Integer = 300
    Private Const fasttimerspeed_seconds As Integer = 10
    Private Sub ReduceTimerSpeed()
        ChangeTimerSpeed(slowtimerspeed_seconds)
    End Sub
    Private Sub ResumeTimerSpeed()
        ChangeTimerSpeed(fasttimerspeed_seconds)
    End Sub
    Private Sub ChangeTimerSpeed(timerspeed_inseconds As Integer)
        If timer IsNot Nothing Then
            ' Due time and period are set to the same value, so a speed change also restarts the
            ' wait. With 10, the next tick is 10 seconds away and then one follows every 10
            ' seconds.
            timer.Change(TimeSpan.FromSeconds(timerspeed_inseconds), TimeSpan.FromSeconds(timerspeed_inseconds))
            Trace($"Change timer speed to {timerspeed_inseconds}", NameOf(ChangeTimerSpeed))
        End If
    End Sub
    Public Enum RGSActions
        ''' <summary>
        ''' Unknown is zero, which makes it the enum's default value.
        ''' </summary>
        Unknown
        GetGroups
        SignInMultiple
        SignOutMultiple
        Connect
        SignInSingle
        SignOutSingle
        GetWorkflows
    End Enum
    Public Event ActionCompleted As EventHandler(Of ActionEventArgs(Of RGSActions))

    ''' <summary>
    ''' Prefixes each trace message with the class and member name, giving for example "RGSManager:
    ''' Refresh: Refresh groups.". Callers pass NameOf explicitly, which yields the same name that
    ''' CallerMemberName would fill in.
    ''' </summary>
    Private Sub Trace(message As String, <CallerMemberName> Optional memberName As String = Nothing)
        logger.Trace($"{NameOf(RGSManager)}: {memberName}: {message}")
    End Sub
End Class
