' Exposes the contact's actions as ICommand properties for binding: adding, copying, moving and
' removing the contact in Lync groups, starting calls by type, sending email and callback
' reminders, opening the Outlook calendar, popping out details, starting an IM and handling
' double-click. Each property returns a fresh RelayCommand built from an Execute method and a Can
' predicate. Most Execute methods delegate to Lync group operations, StartCall, HelperFunctions or
' the main view model, and log exceptions rather than rethrow them. The call, email and reminder
' properties also register a notification chain named after the property, which links the command
' to the endpoint, email or conversation it depends on. Adding to a group requires Initialization
' to have completed first, and a helper detaches event handlers from every loaded related contact.
Imports System.ComponentModel

Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports Microsoft.Office.Interop.Outlook
Imports MicroMvvm
Imports Nito.AsyncEx

Imports NLog


Partial Public Class ContactViewModel
    Inherits ObservableObject
    Implements IComparable, IAsyncInitialization


#Region "SupportingVariables"


#End Region

#Region "Properties"


#End Region


#Region "Methods"

    ''' <summary>
    ''' Remove all related contacts event handlers.
    ''' </summary>
    Private Sub RemoveRelatedContactsEventHandlers()
        ' When a related list is Nothing, an empty list takes its place, so managers, peers or
        ' reports that were never loaded are skipped without a separate null check. Every contact
        ' that was loaded has its own handlers removed through RemoveEventHandlers.
        For Each p In If(_listofmanagers, New List(Of ContactViewModel))
            p.RemoveEventHandlers()
        Next
        For Each p In If(_listofmanagersmanager, New List(Of ContactViewModel))
            p.RemoveEventHandlers()
        Next
        For Each p In If(_listofpeers, New List(Of ContactViewModel))
            p.RemoveEventHandlers()
        Next
        For Each p In If(_listofdirectreports, New List(Of ContactViewModel))
            p.RemoveEventHandlers()
        Next
        ' _assistant is reached through ?. so that a Nothing _assistant also falls back to the
        ' empty list. Its Result is then enumerated like the other lists.
        For Each p In If(_assistant?.Result, New List(Of ContactViewModel))
            p.RemoveEventHandlers()
        Next
    End Sub

    ''' <summary>
    ''' Passes the changed property name unchanged to UpdateConfigurableLayoutOnPropertyChanged. No
    ''' filtering happens here.
    ''' </summary>
    Private Sub RefreshConfigurableContact(propname As String)
        UpdateConfigurableLayoutOnPropertyChanged(propname)
    End Sub


#End Region


#Region "Commands"

    ''' <summary>
    ''' Adds LyncContact to the Group passed as the command parameter. A parameter that is not a
    ''' Group does nothing, and so does a call made before Initialization has completed. Because the
    ''' add uses the Lync Begin/End pattern, this method returns before the add finishes, and its
    ''' own Catch only covers starting the operation.
    ''' </summary>
    Private Sub AddContactToGroupExecute(grp As Object)
        Try
            Dim mygrp = TryCast(grp, Group)
            If Me.Initialization.IsCompleted AndAlso mygrp IsNot Nothing Then
                LogUserAction($"Add/Copy to Group: {mygrp?.Name}", NameOf(AddContactToGroupExecute))
                ' The group is passed as the async state so the callback can call
                ' EndAddContact on the same group that began the operation. A failure inside
                ' the callback is logged.
                mygrp.BeginAddContact(LyncContact, Sub(ar)
                                                       Try
                                                           ' EndAddContact is only called for a completed
                                                           ' result. If AsyncState is not a Group, the ?. skips
                                                           ' the call silently.
                                                           If ar.IsCompleted Then
                                                               Dim lgrp = TryCast(ar.AsyncState, Group)
                                                               lgrp?.EndAddContact(ar)
                                                           End If
                                                       Catch ex As Exception
                                                           LogContactToNLog($"{NameOf(AddContactToGroupExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)

                                                       End Try
                                                   End Sub, mygrp)
            End If
        Catch ex As Exception
            LogContactToNLog($"{NameOf(AddContactToGroupExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when all of these hold: initialization has completed, Lync
    ''' reports the add as allowed for this contact, and the group is not already one of the
    ''' contact's CustomGroups. A Nothing CustomGroups counts as not being a member. Any exception
    ''' yields False, so it does not reach the binding.
    ''' </summary>
    Public Function CanAddContactToGroupExecute(grp As Object) As Boolean
        Try
            Dim canexecute = False
            Dim mygrp = TryCast(grp, Group)
            If mygrp IsNot Nothing Then
                canexecute = Me.Initialization.IsCompleted AndAlso mygrp.CanInvoke(GroupAction.Add, LyncContact) AndAlso If(LyncContact.CustomGroups IsNot Nothing, Not LyncContact.CustomGroups.Contains(mygrp), True)
            End If
            Return canexecute
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The command parameter arrives as Object from the binding and is cast to Group in both
    ''' delegates.
    ''' </summary>
    Public ReadOnly Property AddContactToGroup As ICommand
        Get
            ' The getter builds a new RelayCommand on every read. CanMoveContactToGroupExecute
            ' relies on this to get an instance whose CanExecute goes straight to
            ' CanAddContactToGroupExecute.
            Return New RelayCommand(Of Object)(AddressOf AddContactToGroupExecute, AddressOf CanAddContactToGroupExecute)
        End Get
    End Property

    Public ReadOnly Property DoubleClickContact As ICommand
        Get
            ' Double-click and Enter handling is passed to MainViewModel.Current, not to the _mvm
            ' field used elsewhere in this file.
            Return New RelayCommand(AddressOf DoubleClick, AddressOf CanDoubleClick)
        End Get
    End Property

    ''' <summary>
    ''' Trace lines bracket the call. The exit trace sits in Finally, so it is written even when
    ''' ContactDblClickOREnter throws and the error is logged.
    ''' </summary>
    Private Sub DoubleClick()
        Try
            logger.Trace($"{NameOf(DoubleClick)}-Enter")
            MainViewModel.Current.ContactDblClickOREnter(Me)
        Catch ex As Exception
            logger.Error(ex, $"Exception in {NameOf(DoubleClick)}")
        Finally
            logger.Trace($"{NameOf(DoubleClick)}-Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled.
    ''' </summary>
    Private Function CanDoubleClick() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Copy is the same operation as add. It logs its own user action and then calls
    ''' AddContactToGroupExecute, which logs a second "Add/Copy to Group" entry that includes the
    ''' group name.
    ''' </summary>
    Private Sub CopyContactToGroupExecute(grp As Object)
        LogUserAction($"{NameOf(CopyContactToGroupExecute)}")
        AddContactToGroupExecute(grp)
    End Sub

    Private Function CanCopyContactToGroupExecute(grp As Object) As Boolean

        ' Copy shares the add predicate, so it is disabled in the same cases, including when the
        ' contact is already in the group.
        Return CanAddContactToGroupExecute(grp)

    End Function

    ''' <summary>
    ''' Copy is exposed separately from add, but both commands end in the same BeginAddContact call.
    ''' </summary>
    Public ReadOnly Property CopyContactToGroup As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf CopyContactToGroupExecute, AddressOf CanCopyContactToGroupExecute)
        End Get
    End Property


    ''' <summary>
    ''' The parameter must be an Object() with the target group at index 0 and the source group at
    ''' index 1. Anything that is not an array is ignored, and both entries must be Group instances
    ''' before MoveContact runs.
    ''' </summary>
    Private Sub MoveContactToGroupExecute(grp As Object)

        Dim grps = TryCast(grp, Object())
        If grps IsNot Nothing Then
            LogUserAction($"{NameOf(MoveContactToGroupExecute)}")
            Dim addGroup = TryCast(grps(0), Group)
            Dim removeGroup = TryCast(grps(1), Group)
            If addGroup IsNot Nothing AndAlso removeGroup IsNot Nothing Then
                ' MoveContact takes the group to leave first and the group to join second, which
                ' is the reverse of the array order.
                MoveContact(removeGroup, addGroup)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the target group at index 0 is checked, using the add command's predicate. The source
    ''' group at index 1 is not inspected here.
    ''' </summary>
    Private Function CanMoveContactToGroupExecute(grp As Object) As Boolean
        Dim candoit = False
        Dim grps = TryCast(grp, Object())
        If grps IsNot Nothing Then
            Dim addGroup = TryCast(grps(0), Group)
            If addGroup IsNot Nothing Then
                ' Because AddContactToGroup returns a new RelayCommand, this evaluates
                ' CanAddContactToGroupExecute with the target group. For example, for {GroupA,
                ' GroupB} the result is True only if initialization is done, Lync allows adding to
                ' GroupA, and the contact is not already in GroupA.
                candoit = AddContactToGroup.CanExecute(addGroup)
            End If

        End If

        Return candoit
    End Function

    ''' <summary>
    ''' The move command passes its whole array parameter to both delegates, so the binding must
    ''' supply the pair of groups.
    ''' </summary>
    Public ReadOnly Property MoveContactToGroup As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf MoveContactToGroupExecute, AddressOf CanMoveContactToGroupExecute)
        End Get
    End Property

    ''' <summary>
    ''' Removes LyncContact from the Group parameter through BeginRemoveContact. A parameter that is
    ''' not a Group does nothing. Unlike the add path, there is no Initialization check before
    ''' starting.
    ''' </summary>
    Private Sub RemoveContactFromGroupExecute(grp As Object)
        Try
            Dim myGrp = TryCast(grp, Group)
            If myGrp IsNot Nothing Then
                LogUserAction($"Remove from Group: {myGrp?.Name}", NameOf(RemoveContactFromGroupExecute))
                ' The group travels as the async state so that EndRemoveContact runs on the
                ' group that began the removal. Exceptions in the callback are logged.
                myGrp.BeginRemoveContact(LyncContact, Sub(ar)
                                                          Try
                                                              If ar.IsCompleted Then
                                                                  Dim lgrp = TryCast(ar.AsyncState, Group)
                                                                  lgrp?.EndRemoveContact(ar)
                                                              End If
                                                          Catch ex As Exception
                                                              LogContactToNLog($"{NameOf(RemoveContactFromGroupExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)

                                                          End Try

                                                      End Sub, myGrp)
            End If

        Catch ex As Exception
            LogContactToNLog($"{NameOf(RemoveContactFromGroupExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Enabled when the parameter is a Group and Lync reports the remove action as allowed for this
    ''' contact. It does not check whether initialization has completed. Exceptions yield False.
    ''' </summary>
    Private Function CanRemoveContactFromGroupExecute(grp As Object) As Boolean
        Try
            Dim canrun = False
            Dim myGrp = TryCast(grp, Group)
            If myGrp IsNot Nothing Then
                canrun = myGrp.CanInvoke(GroupAction.Remove, LyncContact)
            End If
            Return canrun
        Catch ex As Exception
            Return False

        End Try

    End Function

    Public ReadOnly Property RemoveContactFromGroup As ICommand
        Get
            Return New RelayCommand(Of Object)(AddressOf RemoveContactFromGroupExecute, AddressOf CanRemoveContactFromGroupExecute)
        End Get
    End Property

    ''' <summary>
    ''' The main view model removes the raw LyncContact from every group. This command has no
    ''' per-group check.
    ''' </summary>
    Private Sub RemoveContactFromAllGroupExecute()
        LogUserAction($"{NameOf(RemoveContactFromAllGroupExecute)}")
        _mvm.RemoveContactFromAllGroups(LyncContact)
    End Sub

    Private Function CanRemoveContactFromAllGroupExecute() As Boolean

        ' Always enabled, so the command is available even for a contact in no group.
        Return True

    End Function

    Public ReadOnly Property RemoveContactFromAllGroup As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveContactFromAllGroupExecute, AddressOf CanRemoveContactFromAllGroupExecute)
        End Get
    End Property

    ''' <summary>
    ''' The call commands below all follow one pattern. The Execute logs the user action with the
    ''' display name outside the Try, then calls StartCall with its ContactCallType. Any exception
    ''' from StartCall is logged at Error level and not rethrown.
    ''' </summary>
    Private Sub StartLyncToLyncCallExecute()
        LogUserAction($"{NameOf(StartLyncToLyncCallExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Lync)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartLyncToLyncCallExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Wraps CanStartCallExecute for the Lync type, so an exception disables the command instead of
    ''' reaching the caller.
    ''' </summary>
    Private Function CanStartLyncToLyncCallExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Lync)
        Catch
            Return False
        End Try
        Return canrun
    End Function


    Public ReadOnly Property StartLyncToLyncCall As ICommand
        Get
            ' Registers a notification chain, keyed by this property's name, that watches
            ' LyncEndpoint and the endpoint's CanStartCall result for the Lync type. This lets the
            ' binding learn when the call's availability changes, and ep?. keeps a Nothing
            ' endpoint from throwing. The chain setup runs on each read of the property.
            myNotificationChainManager.CreateOrGet(NameOf(StartLyncToLyncCall)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Lync) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartLyncToLyncCallExecute, AddressOf CanStartLyncToLyncCallExecute)
        End Get
    End Property

    Private Sub StartCallWorkExecute()
        LogUserAction($"{NameOf(StartCallWorkExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Work)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCallWorkExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same guarded wrapper as the Lync predicate, for the Work type.
    ''' </summary>
    Private Function CanStartCallWorkExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Work)
        Catch
            Return False
        End Try
        Return canrun
    End Function

    Public ReadOnly Property StartCallWork As ICommand
        Get
            ' Same chain as the Lync command, keyed by StartCallWork and watching CanStartCall for
            ' the Work type.
            myNotificationChainManager.CreateOrGet(NameOf(StartCallWork)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Work) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartCallWorkExecute, AddressOf CanStartCallWorkExecute)
        End Get
    End Property

    Private Sub StartCallMobileExecute()
        LogUserAction($"{NameOf(StartCallMobileExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Mobile)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCallMobileExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartCallMobileExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Mobile)
        Catch
            Return False
        End Try
        Return canrun
    End Function

    Public ReadOnly Property StartCallMobile As ICommand
        Get
            ' Chain for the Mobile type. The Mobile Execute and predicate differ from the Work
            ' ones only in the ContactCallType they pass.
            myNotificationChainManager.CreateOrGet(NameOf(StartCallMobile)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Mobile) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartCallMobileExecute, AddressOf CanStartCallMobileExecute)
        End Get
    End Property

    Private Sub StartCallVoicemailExecute()
        LogUserAction($"{NameOf(StartCallVoicemailExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Voicemail)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCallVoicemailExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartCallVoicemailExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Voicemail)
        Catch
            Return False
        End Try
        Return canrun
    End Function

    Public ReadOnly Property StartCallVoicemail As ICommand
        Get
            ' Chain for the Voicemail type, built in the same way and watching the same
            ' LyncEndpoint property.
            myNotificationChainManager.CreateOrGet(NameOf(StartCallVoicemail)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Voicemail) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartCallVoicemailExecute, AddressOf CanStartCallVoicemailExecute)
        End Get
    End Property

    Private Sub StartCallOtherExecute()
        LogUserAction($"{NameOf(StartCallOtherExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Other)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCallOtherExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartCallOtherExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Other)
        Catch
            Return False
        End Try
        Return canrun
    End Function

    Public ReadOnly Property StartCallOther As ICommand
        Get
            ' Chain for the Other type. Its execute, predicate and chain all use
            ' ContactCallType.Other consistently.
            myNotificationChainManager.CreateOrGet(NameOf(StartCallOther)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Other) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartCallOtherExecute, AddressOf CanStartCallOtherExecute)
        End Get
    End Property

    Private Sub StartCallHomeExecute()
        LogUserAction($"{NameOf(StartCallHomeExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Home)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartCallHomeExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartCallHomeExecute() As Boolean
        Dim canrun = False
        Try
            canrun = CanStartCallExecute(ContactCallType.Home)
        Catch
            Return False
        End Try
        Return canrun
    End Function

    Public ReadOnly Property StartCallHome As ICommand
        Get
            ' Chain for the Home type, following the same pattern as the other call commands.
            myNotificationChainManager.CreateOrGet(NameOf(StartCallHome)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Home) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartCallHomeExecute, AddressOf CanStartCallHomeExecute)
        End Get
    End Property

    Private Sub StartSmartCallExecute()
        LogUserAction($"{NameOf(StartSmartCallExecute)} - Contact: {DisplayName}")
        Try

            StartCall(ContactCallType.Smart)

        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartSmartCallExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other call predicates, this one has no Try. An exception from CanStartCallExecute
    ''' for the Smart type therefore propagates to whatever evaluates CanExecute.
    ''' </summary>
    Private Function CanStartSmartCallExecute() As Boolean
        Return CanStartCallExecute(ContactCallType.Smart)
    End Function

    Public ReadOnly Property StartSmartCall As ICommand
        Get
            ' Chain for the Smart type, watching LyncEndpoint like the other call commands.
            myNotificationChainManager.CreateOrGet(NameOf(StartSmartCall)) _
                                      .Configure(Sub(c) c.On(Of ContactEndpointViewModel)(Function() LyncEndpoint,
                                                                                          Function(ep) ep?.CanStartCall(ContactCallType.Smart) _
                                                                                                 ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartSmartCallExecute, AddressOf CanStartSmartCallExecute)
        End Get
    End Property


    ''' <summary>
    ''' Passes PrimaryEmail to HelperFunctions.GenerateEmail. The address is also written to the
    ''' user-action log.
    ''' </summary>
    Private Sub SendEmailExecute()
        Try
            LogUserAction($"{NameOf(SendEmailExecute)} - {PrimaryEmail}")
            HelperFunctions.GenerateEmail(PrimaryEmail)
        Catch ex As Exception
            LogContactToNLog($"{NameOf(SendEmailExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when PrimaryEmail holds non-whitespace text. Nothing, an empty string, or only
    ''' spaces all disable the command.
    ''' </summary>
    Private Function CanSendEmail() As Boolean
        Dim cansend = False
        Try
            cansend = True
            cansend = Not String.IsNullOrWhiteSpace(PrimaryEmail)
        Catch ex As Exception
            Return False
        End Try
        Return cansend
    End Function

    Public ReadOnly Property SendEmail As ICommand
        Get
            ' The chain watches this contact itself, using the same non-empty-email test as
            ' CanSendEmail. A change to PrimaryEmail can therefore refresh the command's enabled
            ' state.
            myNotificationChainManager.CreateOrGet(NameOf(SendEmail)) _
                                      .Configure(Sub(c) c.On(Of ContactViewModel)(Function() Me,
                                                                                  Function(ctc) ctc IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ctc.PrimaryEmail) _
                                                                                         ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf SendEmailExecute, AddressOf CanSendEmail)
        End Get
    End Property


    ''' <summary>
    ''' Asks the main view model to build a callback-reminder email for this contact, in the Person
    ''' panel context.
    ''' </summary>
    Private Sub StartEmailCallBackReminderExecute()
        Try
            LogUserAction($"{NameOf(StartEmailCallBackReminderExecute)} - {PrimaryEmail}")
            _mvm.EmailCallBackReminder(Me, APPanel.Person)
        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartEmailCallBackReminderExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartEmailCallBackReminder() As Boolean
        ' The main view model decides availability for this contact in the Person panel. The
        ' predicate reads MVM, while the Execute uses _mvm.
        Return MVM.CanEmailCallBackReminderExecute(Me, APPanel.Person)
    End Function

    Public ReadOnly Property StartEmailCallBackReminder As ICommand
        Get
            ' Ties the command to _mvm's CurrentConversation, which is declared both inside
            ' Configure and again on the chain itself. A change of current conversation can then
            ' re-evaluate CanStartEmailCallBackReminder.
            myNotificationChainManager.CreateOrGet(NameOf(StartEmailCallBackReminder)) _
                                      .Configure(Sub(c) c.On(Of MainViewModel, ConversationViewModel)(Function() _mvm,
                                                                                                      Function(x) x.CurrentConversation _
                                                                                                      ) _
                                      ) _
                                      .On(Of MainViewModel, ConversationViewModel)(Function() _mvm,
                                                                                   Function(x) x.CurrentConversation _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartEmailCallBackReminderExecute, AddressOf CanStartEmailCallBackReminder)
        End Get
    End Property


    ''' <summary>
    ''' Same reminder as the Person variant, but for the ConversationHistory panel. It still passes
    ''' this contact.
    ''' </summary>
    Private Sub StartHistoryEmailCallBackReminderExecute()
        Try
            LogUserAction($"{NameOf(StartHistoryEmailCallBackReminderExecute)} - {PrimaryEmail}")
            _mvm.EmailCallBackReminder(Me, APPanel.ConversationHistory)
        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartHistoryEmailCallBackReminderExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    Private Function CanStartHistoryEmailCallBackReminder() As Boolean
        ' Passes Nothing instead of Me, so availability depends only on the ConversationHistory
        ' panel state in the main view model and not on this contact.
        Return MVM.CanEmailCallBackReminderExecute(Nothing, APPanel.ConversationHistory)
    End Function

    Public ReadOnly Property StartHistoryEmailCallBackReminder As ICommand
        Get
            ' Watches SelectedConversation on MVM.ConversationAction, which is where the history
            ' panel's selection lives for the predicate above.
            myNotificationChainManager.CreateOrGet(NameOf(StartHistoryEmailCallBackReminder)) _
                                      .Configure(Sub(c) c.On(Of ConversationActionsViewModel, ConversationViewModel)(Function() MVM.ConversationAction,
                                                                                                                     Function(x) x.SelectedConversation _
                                                                                                      ) _
                                      ) _
                                      .Finish(False)
            Return New RelayCommand(AddressOf StartHistoryEmailCallBackReminderExecute, AddressOf CanStartHistoryEmailCallBackReminder)
        End Get
    End Property

    ''' <summary>
    ''' Opens the contact's calendar in a running Outlook through COM interop. Any failure is logged
    ''' and then reported to the user in a localized message box.
    ''' </summary>
    Private Sub OpenOutlookCalendarExecute()

        Try
            logger.Trace("{0} Enter", NameOf(OpenOutlookCalendarExecute))
            LogUserAction($"{NameOf(OpenOutlookCalendarExecute)} - {PrimaryEmail}")

            ' GetObject with an empty path and a class name attaches to an Outlook that is already
            ' running rather than starting one. If Outlook is closed, this throws and the Catch
            ' shows the message.
            Dim oOutlook As Microsoft.Office.Interop.Outlook.Application = GetObject(, "Outlook.Application")
            Dim oRecip As Recipient = oOutlook.Session.CreateRecipient(PrimaryEmail)


            ' The recipient must resolve against Outlook's address lists before its shared
            ' calendar can be requested. If PrimaryEmail does not resolve, nothing is displayed
            ' and no message appears.
            If oRecip.Resolve() Then
                oOutlook.Session.GetSharedDefaultFolder(oRecip, OlDefaultFolders.olFolderCalendar).Display()
            End If
            ' Both COM references are set to Nothing once the calendar has been shown or the
            ' resolve has failed.
            oRecip = Nothing
            oOutlook = Nothing
            logger.Trace("{0} Exit", NameOf(OpenOutlookCalendarExecute))
        Catch ex As Exception
            ' This path logs at Warn rather than the Error level used by the other commands, and
            ' then shows a localized message box.
            LogContactToNLog($"{NameOf(OpenOutlookCalendarExecute)} Exception.", NLog.LogLevel.Warn, LoggingHelper.LogSource.Sub, ex)
            MsgBox(LocalizedResources.LocalizedStrings._Message_CantOpenOutlookCalendar)
        End Try
    End Sub


    ''' <summary>
    ''' The Try cannot fail, so this always returns True. Problems surface only when the command
    ''' runs.
    ''' </summary>
    Private Function CanOpenOutlookCalendar() As Boolean
        Dim canopen = False
        Try
            canopen = True
        Catch ex As Exception
            Return False
        End Try
        Return canopen
    End Function

    Public ReadOnly Property OpenOutlookCalendar As ICommand
        Get
            Return New RelayCommand(AddressOf OpenOutlookCalendarExecute, AddressOf CanOpenOutlookCalendar)
        End Get
    End Property

    ''' <summary>
    ''' Opens a separate, non-modal window showing this contact's details. A new
    ''' ContactDetailsViewModel in Popout mode is set up with this contact and MVM before it becomes
    ''' the window's DataContext, so the window binds to a prepared view model from the start.
    ''' </summary>
    Private Sub PopoutContactDetailsExecute()
        Try
            logger.Trace("{0} Enter", NameOf(PopoutContactDetailsExecute))

            Dim vm As New ContactDetailsViewModel(PanelMode.Popout)
            vm.SetupPopoutVm(Me, MVM)

            Dim win As New APWindow With {
                .DataContext = vm
            }
            win.Show()
            logger.Trace("{0} Exit", NameOf(PopoutContactDetailsExecute))
        Catch ex As Exception
            LogContactToNLog($"{NameOf(PopoutContactDetailsExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled.
    ''' </summary>
    Private Function CanPopoutContactDetails() As Boolean
        Return True
    End Function

    Public ReadOnly Property PopoutContactDetails As ICommand
        Get
            Return New RelayCommand(AddressOf PopoutContactDetailsExecute, AddressOf CanPopoutContactDetails)
        End Get
    End Property


    ''' <summary>
    ''' Starts an IM with the first endpoint whose IsSipAddress is True. Exit For stops after that
    ''' endpoint, so only one conversation is requested, and a contact with no SIP endpoint does
    ''' nothing. StartIMAsync is not awaited, so this Catch only sees exceptions raised while the
    ''' call itself runs.
    ''' </summary>
    Private Sub StartIMExecute()
        Try
            For Each ep In Endpoints
                If ep.IsSipAddress Then
                    LogUserAction($"{NameOf(StartIMExecute)} - {ep.Uri}")
                    _mvm.StartIMAsync(ep.Uri, False)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogContactToNLog($"{NameOf(StartIMExecute)} Exception.", NLog.LogLevel.Error, LoggingHelper.LogSource.Sub, ex)
        End Try
    End Sub

#End Region

End Class
