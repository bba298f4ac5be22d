' Adds one contact group per Microsoft Teams team of the current user to the view model's contact
' groups, and loads recent call records from the repository into the conversation history. Both
' jobs run on thread-pool tasks, and any exception inside them is logged and goes no further.
' BuildTeamsContactGroups hands back its task so a caller can await it.
' FillConversationHistoryList starts its task without awaiting it, so the panel loading and
' refresh that follow can run before any history record has been added.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Resources
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows.Threading
Imports TalsaRen.Model
Imports TalsaRen.Repo
Imports CsvHelper
Imports HotKeyManagement.WPF
Imports LocalizedResources
Imports MicroMvvm
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Graph
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Extensibility
Imports Microsoft.Win32
Imports MvvmNotificationChainer
Imports Nito.AsyncEx
Imports NLog
Imports RGSClient
Imports Application = System.Windows.Application
Imports Timer = System.Threading.Timer

#End Region

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Privates"

#End Region

#Region "Methods"

    ''' <summary>
    ''' The returned task always completes without a fault, because GetTeams and group-creation
    ''' errors are caught and logged inside it.
    ''' </summary>
    Private Function BuildTeamsContactGroups() As System.Threading.Tasks.Task
        Return System.Threading.Tasks.Task.Run(Async Function()
                                                   Try
                                                       Dim teams As List(Of Team) = Await MicrosoftTeamsHelper.GetTeams(CurrentUserSipAddress)

                                                       For Each currentTeam In teams
                                                           Dim tcg As New TeamsContactGroup(currentTeam, Me)

                                                           ' Groups are added from a background thread, one for
                                                           ' each team, in the order GetTeams returns them.
                                                           _contactgroups.Add(tcg)
                                                       Next
                                                   Catch ex As Exception
                                                       logger.Error(ex, "Error getting Teams groups")
                                                   End Try
                                               End Function)
    End Function

    Public Sub FillConversationHistoryList()

        logger.Trace($"Cleared conversation history - {NameOf(FillConversationHistoryList)}")

        ' The task is neither awaited nor kept, so this method returns at once and callers cannot
        ' tell when loading ends.
        System.Threading.Tasks.Task.Run(Async Function()

                                            Try
                                                logger.Trace($"Enter method - {NameOf(FillConversationHistoryList)}")
                                                Dim stpWatch = StopwatchWrapper.StartNew(logger)
                                                ' The limit comes from the
                                                ' MaxConversationDetailsToShow setting, and the
                                                ' UniqueIds of items already in
                                                ' ConversationHistoryList are passed along. That
                                                ' list is read on the background thread.
                                                Dim callrecord = Await _repo.LoadLatestNumberOfCallRecordsAsync(My.Settings.MaxConversationDetailsToShow,
                                                                                                                ConversationHistoryList.Select(Function(c) c.UniqueId).ToList)

                                                stpWatch.Stop()
                                                logger.Trace($"Time spent loading Call Records from database: {stpWatch.ElapsedMilliseconds}")
                                                Dim historyItems As New ObservableCollection(Of ConversationHistoryViewModel)

                                                For Each call_record In callrecord
                                                    ' Records with a blank callee URI are logged and
                                                    ' skipped, so 10 loaded records with 2 blank callees
                                                    ' yield 8 history items.
                                                    If String.IsNullOrWhiteSpace(call_record.CalleeUri) Then
                                                        logger.Trace($"Found an invalid call detail record. {call_record}")
                                                        Continue For
                                                    End If
                                                    Dim historyItem As ConversationHistoryViewModel = HelperFunctions.CreateConversationHistory(call_record)

                                                    historyItems.Add(historyItem)
                                                Next
                                                ' All items are built before any is added, so an
                                                ' exception while creating one leaves the list
                                                ' unchanged.
                                                For Each conversationHistoryItem1 In historyItems
                                                    AddConversationHistoryRecord(conversationHistoryItem1)
                                                Next
                                            Catch ex As Exception
                                                logger.Error(ex, "An error occurred while trying to load the conversation history from the database.")
                                            End Try
                                        End Function)
        LoadDetailPanels()
        RefreshAllPanelViews()

    End Sub

#End Region

End Class
