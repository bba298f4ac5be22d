' Maintains Exchange Web Services streaming notifications for the current user's voicemail folder,
' the contacts folder and each group voicemail box set up as a custom shortcut.
' CreateOrRefreshEWSSubscriptions waits for initialization and closes the existing connection. It
' then binds the folders and groups their IDs by mailbox, so that CreateEWSSubscription makes one
' subscription per mailbox. Finally it attaches the subscriptions that succeeded to the shared
' StreamingSubConnection and opens it. OnEWSSubscriptionDisconnect reopens a dropped connection
' with refreshed credentials unless the app is closing.
Option Explicit On

Imports System.Collections.Immutable
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.Exchange.WebServices.Data

Partial Public NotInheritable Class EWSManager
    Inherits ServiceManagerBase

    Implements IAsyncInitialization

    ''' <summary>
    ''' Returns True only when at least one subscription was created and the connection opened. It
    ''' returns False when the service or connection is Nothing, or when any step throws.
    ''' </summary>
    Friend Async Function CreateOrRefreshEWSSubscriptions() As Task(Of Boolean)

        logger.Trace("EWSManager-CreateOrRefreshEWSSubscriptions: Enter")

        Dim listOfEWSFoldersBuilder = ImmutableList.CreateBuilder(Of EWSFolder)

        Try

            Dim subscriptionCreated = False
            Dim ewsEvents As EventType() = {EventType.Created, EventType.Modified}

            ' Awaits any pending async initialization before StreamingSubConnection and
            ' APContactsFolder are read below.
            If Initialization IsNot Nothing Then
                Await Initialization

            End If

            Dim ewsService = Await GetExchangeService()

            If ewsService IsNot Nothing AndAlso StreamingSubConnection IsNot Nothing Then

                CloseAndClearSubscriptionConnection(False)

                SetClientRequestGuid(ewsService)
                Dim voiceMailFolder As Folder = Folder.Bind(ewsService, WellKnownFolderName.VoiceMail)
                listOfEWSFoldersBuilder.Add(New EWSFolder With {.ID = voiceMailFolder.Id.UniqueId, .Mailbox = CurrentUserEmail, .Type = AP_EWSFolderType.Voicemail})

                listOfEWSFoldersBuilder.Add(New EWSFolder With {.ID = APContactsFolder.Id.UniqueId, .Mailbox = GetContactNotesMailbox(), .Type = AP_EWSFolderType.APContact})

                For Each shortcut As LyncShortcuts In ShortcutManager.Current.CustomShortcutsList.Where(Function(x) TypeOf x.Action Is GroupVoicemail)

                    Dim gv As GroupVoicemail = DirectCast(shortcut.Action, GroupVoicemail)

                    ' Entries with an empty address are skipped. Each bind has its own Try, so one
                    ' unreachable group mailbox only loses its own folder entry while the loop
                    ' continues with the rest.
                    If Not String.IsNullOrEmpty(gv.GroupVoicemail_EmailAddress) Then
                        ' create new subscription to this group voicemail box
                        Try
                            SetClientRequestGuid(ewsService)
                            Dim groupFolder As Folder = Folder.Bind(ewsService, New FolderId(WellKnownFolderName.VoiceMail, gv.GroupVoicemail_EmailAddress))
                            listOfEWSFoldersBuilder.Add(New EWSFolder With {.ID = groupFolder.Id.UniqueId, .Mailbox = gv.GroupVoicemail_EmailAddress, .Type = AP_EWSFolderType.Voicemail})

                        Catch ex As Exception
                            LoggingHelper.LogException(logger, $"Error creating EWS subscription to group voicemailbox: {gv.GroupVoicemail_EmailAddress}", ex)
                        End Try
                    End If
                Next

                ' One subscription per mailbox. If GetContactNotesMailbox returns
                ' CurrentUserEmail, the voicemail and contacts IDs share a group and become one
                ' subscription with two folder IDs, and each group mailbox gets its own. The
                ' default string comparer is case-sensitive, so "A@x" and "a@x" form separate
                ' groups.
                Dim folderIDGroups = listOfEWSFoldersBuilder.GroupBy(Function(f) f.Mailbox, Function(f) f.ID)

                For Each folderIDGroup As IGrouping(Of String, String) In folderIDGroups

                    Dim folderIds As New List(Of FolderId)
                    For Each folderUniqueId As String In folderIDGroup
                        folderIds.Add(New FolderId(folderUniqueId))
                    Next

                    Dim EWSSub As New EWSSubscription() With {.EmailAddress = folderIDGroup.Key, .EwsEventTypes = ewsEvents, .EwsFolderIds = folderIds}

                    Dim [sub] As EWSSubscription = Await CreateEWSSubscription(EWSSub)

                    ' A failed creation still adds its entry to ListOfStreamingSubs with
                    ' EwsSubscription left as Nothing. Only the filter in the next loop keeps
                    ' those entries off the connection.
                    If [sub].EwsSubscription IsNot Nothing Then subscriptionCreated = True

                    ListOfStreamingSubs.Add([sub])

                Next

                ' now add all the subscription to the subscription Connection
                For Each selectedsub In ListOfStreamingSubs.Where(Function(x) x.EwsSubscription IsNot Nothing)
                    StreamingSubConnection.AddSubscription(selectedsub.EwsSubscription)
                Next

                ' Published before Open, so the folder list is replaced even when opening fails.
                Me.ListOfEWSFolders = listOfEWSFoldersBuilder.ToImmutable()

                Try
                    ' If Open throws, the method returns False even though subscriptions were
                    ' created and attached.
                    StreamingSubConnection.Open()
                Catch ex As Exception
                    logger.Error(ex, "Problem opening EWS Subscription")
                    subscriptionCreated = False
                    Return subscriptionCreated

                End Try

            End If

            Return subscriptionCreated

        Catch ex As Exception
            LoggingHelper.LogException(logger, $"Error creating EWS subscription.", ex)

            Return False

        Finally
            logger.Trace("EWSManager-CreateOrRefreshEWSSubscriptions: Exit")
        End Try

    End Function

    ''' <summary>
    ''' Fills EwsSubscription on the passed object and returns that same object. The field stays
    ''' unset when the service or connection is missing or the subscribe call throws, so callers
    ''' check the field rather than catch exceptions.
    ''' </summary>
    Private Async Function CreateEWSSubscription(ewssub As EWSSubscription) As Task(Of EWSSubscription)
        logger.Trace("EWSManager-CreateEWSSubscription: Enter")

        Try

            Dim ewsService = Await GetExchangeService()

            If ewsService IsNot Nothing Then

                If StreamingSubConnection IsNot Nothing Then
                    ' The subscribe call is synchronous network I/O, so it runs on the thread
                    ' pool. The request GUID is set in the same lambda, right before that call.
                    ewssub.EwsSubscription = Await Task.Run(Function()
                                                                SetClientRequestGuid(ewsService)
                                                                Return ewsService.SubscribeToStreamingNotifications(ewssub.EwsFolderIds, ewssub.EwsEventTypes)
                                                            End Function)

                End If

            End If

            Return ewssub

        Catch ex As Exception
            LoggingHelper.LogException(logger, $"Error creating EWS subscription.", ex)
            Return ewssub

        Finally
            logger.Trace("EWSManager-CreateEWSSubscription: Exit")

        End Try

    End Function

    ''' <summary>
    ''' Handles the connection's disconnect event. As an Async Sub it cannot be awaited by the
    ''' raiser, so every failure is caught and logged here.
    ''' </summary>
    <SuppressMessage("Microsoft.Reliability", "CA2007:ConsiderCallingConfigureAwait", Justification:="<Pending>")>
    Private Async Sub OnEWSSubscriptionDisconnect(sender As Object, args As SubscriptionErrorEventArgs)

        logger.Trace("EWSManager-OnEWSSubscriptionDisconnect: Enter")

        Try

            ' Logs the state of the StreamingSubConnection field, while the reopen below acts on
            ' the sender.
            logger.Debug("EWSManager: Subscription is Open: {0},  App Is Closing: {1}", StreamingSubConnection.IsOpen, AppIsClosing)


            Dim subconnection As StreamingSubscriptionConnection = DirectCast(sender, StreamingSubscriptionConnection)

            ' Skipping the reconnect during shutdown keeps the handler from reopening a connection
            ' that is being closed.
            If AppIsClosing = True Then
                Return

            End If

            ' Credentials and the request GUID are set on the streaming service before the same
            ' connection object, with its attached subscriptions, is reopened.
            Await SetServiceCredentialsAsync(EWSService_StreamingSubscription)
            SetClientRequestGuid(EWSService_StreamingSubscription)

            subconnection.Open()

        Catch ex As Exception
            LoggingHelper.LogException(logger, $"Error handling EWS subscription disconnect.", ex)

        Finally
            logger.Trace("EWSManager-OnEWSSubscriptionDisconnect: Exit")
        End Try


    End Sub

End Class
