' Runs an advanced contact search over the in-memory external contact list on a background task. A
' free-text query and per-field filters are combined, and every comparison is a case-insensitive
' substring match. The query is built lazily over List_OfExternalContactsV2. Each stage narrows it
' further: the free-text terms first, then filters on known fields, then filters on property-bag
' keys. Nothing is evaluated until ToArray, so cancellation is checked before and after that
' point. A cancelled or failed search returns an empty list instead of throwing.
Imports CommonServiceLocator
Imports MicroMvvm
Imports AttendantPro.Messages.Messages
Imports System.Windows
Imports System.Windows.Input
Imports System.Threading
Imports System.Threading.Tasks
Imports TalsaRen.Model
Imports AttendantPro.LoggingHelper
Imports Helper.Enum.Windows
Imports System.Windows.Threading
Imports AttendantPro.SettingManagement
Imports System.Deployment.Application
Imports System.Web
Imports AttendantPro.YoutubeClient
Imports LocalizedResources
Imports LocalizedResources.Extension
Imports Microsoft.Exchange.WebServices.Data
Imports AttendantPro.VersionCheckManagement
Imports AttendantPro.CRMServices
Imports Helper.Enum
Imports Infralution.Localization.Wpf
Imports System.Net.Http
Imports Newtonsoft.Json
Imports BuildABot.ToSpeech
Imports BuildABot.Shared.Common
Imports Microsoft.Lync.Model
Imports WindowsInput
Imports AttendantPro.PhoneActions
Imports GoogleActions
Imports AttendantPro.YoutubeClient.MusicPlayer
Imports AttendantPro.YoutubeClient.VideoPlayer
Imports Polly.Retry

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Methods - Private"


#Region "Methods - Search"

    ''' <summary>
    ''' Returns the contacts that pass every active criterion. searchFilters itself is dereferenced
    ''' without a null check, so passing Nothing raises NullReferenceException inside the task; the
    ''' general Catch logs it and returns an empty list.
    ''' </summary>
    Private Async Function GenericSearchForContactAdvanced(searchFilters As ContactSearchAdvanced, searchString As String, cancellationToken As CancellationToken) As Task(Of List(Of ContactViewModel))

        ' The filtering runs on a thread-pool thread so the caller's thread is not blocked. The
        ' token is not handed to Task.Run; it is observed only by the explicit checks and the
        ' PLINQ query inside.
        Return Await Task.Run(Function()

                                  ' Starting from an empty list means a search with zero matches
                                  ' returns an empty list, never Nothing.
                                  Dim returnedResult As New List(Of ContactViewModel)

                                  Try

                                      Logger.Trace($"Advanced Search: Right Before ienumerable creation - {searchString}")
                                      ' The starting sequence is the whole list. With no search
                                      ' string and no non-empty filters, every contact is
                                      ' returned.
                                      Dim result As IEnumerable(Of ContactViewModel) = Me.List_OfExternalContactsV2
                                      Logger.Trace($"Advanced Search: Start Search Task - {searchString}")

                                      If Not String.IsNullOrEmpty(searchString) Then

                                          ' Only the space character separates terms, and
                                          ' RemoveEmptyEntries drops runs of spaces, so "  ann
                                          ' sales " gives ["ann", "sales"].
                                          Dim terms() As String = searchString.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                                          ' Wrapping the source in a PLINQ query bound to the
                                          ' token lets enumeration during ToArray stop with
                                          ' OperationCanceledException once cancellation is
                                          ' requested. PLINQ without AsOrdered does not promise
                                          ' that results keep the list's order.
                                          result = result.AsParallel.WithCancellation(cancellationToken)

                                          cancellationToken.ThrowIfCancellationRequested()

                                          ' Terms are ANDed and fields are ORed. Each term must
                                          ' occur in at least one field of the contact. For "ann
                                          ' sales", a contact with FirstName "Anna" and Department
                                          ' "Sales" passes, but one with only FirstName "Anna"
                                          ' fails on "sales".
                                          result = result.Where(Function(ce)

                                                                    ' Starting at True matters when searchString is only
                                                                    ' spaces. In that case terms is empty, the loop
                                                                    ' never runs, and every contact passes.
                                                                    Dim containsTerm As Boolean = True

                                                                    For Each term In terms

                                                                        ' Once a term has failed, the remaining terms are
                                                                        ' skipped and the contact stays rejected.
                                                                        If containsTerm = True Then


                                                                            ' A Nothing field counts as no match, and a contact
                                                                            ' whose ContactExternal is Nothing matches no term.
                                                                            ' For property-bag values, s?.IndexOf gives Nothing
                                                                            ' for a null value, and the comparison then converts
                                                                            ' to False, so null values never match.
                                                                            containsTerm = If(ce.ContactExternal?.DisplayName Is Nothing, False, ce.ContactExternal?.DisplayName.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                If(ce.ContactExternal?.FirstName Is Nothing, False, ce.ContactExternal?.FirstName.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                If(ce.ContactExternal?.LastName Is Nothing, False, ce.ContactExternal?.LastName.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                If(ce.ContactExternal?.SipAddress Is Nothing, False, ce.ContactExternal?.SipAddress.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                If(ce.ContactExternal?.EmailAddress Is Nothing, False, ce.ContactExternal?.EmailAddress.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.WorkPhone Is Nothing, False, ce.ContactExternal?.WorkPhone.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.MobilePhone Is Nothing, False, ce.ContactExternal?.MobilePhone.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.JobTitle Is Nothing, False, ce.ContactExternal?.JobTitle.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.Department Is Nothing, False, ce.ContactExternal?.Department.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.Company Is Nothing, False, ce.ContactExternal?.Company.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.Location Is Nothing, False, ce.ContactExternal?.Location.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 If(ce.ContactExternal?.Office Is Nothing, False, ce.ContactExternal?.Office.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                                                 ((ce.ContactExternal?.PropertyBag IsNot Nothing) AndAlso (ce.ContactExternal.PropertyBag.Values.Any(Function(s) s?.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)))


                                                                        End If

                                                                    Next

                                                                    ' True only if every term matched somewhere.
                                                                    Return containsTerm


                                                                End Function)

                                          ' At this point the predicate has only been attached to
                                          ' the query; it has not run yet.
                                          Logger.Trace($"Advanced Search: AFter Generic Search - {searchString}")

                                      End If

                                      ' Each known-field filter narrows the result further, so all
                                      ' supplied field filters must match at the same time.
                                      If searchFilters.SearchFilters?.KnownSearchFilters IsNot Nothing Then

                                          ' Filters with an empty or null value are skipped, so
                                          ' blank entries never exclude contacts.
                                          For Each searchFilter In searchFilters.SearchFilters.KnownSearchFilters.Where(Function(s) Not String.IsNullOrEmpty(s.Value))

                                              LogMVMToNLog(($"PropertySearch: Searching for {searchFilter.Value} in {searchFilter.Key}"), NLog.LogLevel.Trace, LoggingHelper.LogSource.Sub)

                                              ' A key with no matching Case leaves the result
                                              ' unchanged.
                                              Select Case searchFilter.Key

                                                  Case ContactExternalSearchFields.JobTitle


                                                      ' Since VB 11, each For Each iteration gets a fresh
                                                      ' searchFilter. The deferred lambda therefore still
                                                      ' sees this iteration's value when ToArray finally
                                                      ' runs it.
                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.JobTitle Is Nothing, False, ce.ContactExternal?.JobTitle.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.Department

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.Department Is Nothing, False, ce.ContactExternal?.Department.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.Company

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.Company Is Nothing, False, ce.ContactExternal?.Company.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.Location
                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.Location Is Nothing, False, ce.ContactExternal?.Location.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.Office

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.Office Is Nothing, False, ce.ContactExternal?.Office.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.DisplayName

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.DisplayName Is Nothing, False, ce.ContactExternal?.DisplayName.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.FirstName

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.FirstName Is Nothing, False, ce.ContactExternal?.FirstName.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.LastName

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.LastName Is Nothing, False, ce.ContactExternal?.LastName.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.SipAddress

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.SipAddress Is Nothing, False, ce.ContactExternal?.SipAddress.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.EmailAddress

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.EmailAddress Is Nothing, False, ce.ContactExternal?.EmailAddress.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.WorkPhone

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.WorkPhone Is Nothing, False, ce.ContactExternal?.WorkPhone.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))

                                                  Case ContactExternalSearchFields.MobilePhone

                                                      result = result.Where(Function(ce) If(ce.ContactExternal?.MobilePhone Is Nothing, False, ce.ContactExternal?.MobilePhone.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0))
                                              End Select

                                          Next

                                          Logger.Trace($"Advanced Search: After Property Search - {searchString}")

                                      End If

                                      ' Unknown filters target property-bag entries by key. The
                                      ' key comparison ignores case, and the value is a substring
                                      ' match. For example, the filter ("CostCenter", "42")
                                      ' matches a bag entry "costcenter" = "A420".
                                      If searchFilters.SearchFilters?.UnknownSearchFilters IsNot Nothing Then

                                          For Each searchFilter In searchFilters.SearchFilters.UnknownSearchFilters.Where(Function(s) Not String.IsNullOrEmpty(s.Value))

                                              LogMVMToNLog(($"PropertySearch: Searching for {searchFilter.Value} in {searchFilter.Key}"), NLog.LogLevel.Trace, LoggingHelper.LogSource.Sub)

                                              result = result.
                                                  Where(Function(ce)
                                                            ' A contact with no property bag, or whose bag has
                                                            ' no entry under that key, is excluded. Here the
                                                            ' contact itself is also null-checked with ce?.
                                                            Return If(ce?.ContactExternal?.PropertyBag IsNot Nothing,
                                                                   ce.ContactExternal.PropertyBag.Any(Function(pb) pb.Key.Equals(searchFilter.Key, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                                              (pb.Value IsNot Nothing AndAlso pb.Value.IndexOf(searchFilter.Value, StringComparison.OrdinalIgnoreCase) >= 0)),
                                                                False)
                                                        End Function)


                                          Next

                                      End If

                                      ' Checking here avoids starting the costly evaluation if the
                                      ' search was already cancelled while the query was being
                                      ' built.
                                      cancellationToken.ThrowIfCancellationRequested()
                                      Logger.Trace($"Before result.ToArray() - {searchString}")
                                      ' ToArray executes the entire deferred chain: the term
                                      ' predicate and every filter run here. A cancellation
                                      ' observed by the PLINQ source surfaces at this call as
                                      ' OperationCanceledException.
                                      Dim filteredResult As ContactViewModel() = result.ToArray
                                      ' When nothing matched, the empty list created at the start
                                      ' is returned unchanged.
                                      If filteredResult.Length > 0 Then
                                          returnedResult = New List(Of ContactViewModel)(filteredResult)
                                      End If
                                      Logger.Trace("After result.ToArray() - resultCount: {0}", returnedResult.Count)
                                      ' This check after evaluation makes a search cancelled
                                      ' during materialization return an empty list instead of
                                      ' results the caller no longer wants.
                                      cancellationToken.ThrowIfCancellationRequested()

                                      Return returnedResult

                                  Catch ex As OperationCanceledException
                                      ' Cancellation is absorbed here, so callers receive the same
                                      ' empty list as for a search with no matches.
                                      Logger.Trace($"SearchForContact_AdvancedV2: The task was cancelled. - {searchString}")
                                      Return New List(Of ContactViewModel)
                                  Catch ex As Exception
                                      ' Any other failure is logged with the search string and
                                      ' swallowed. The caller again gets an empty list and no
                                      ' exception.
                                      Logger.Error(ex, $"Error: SearchForContact_AdvancedV2 task - {searchString}")
                                      Return New List(Of ContactViewModel)
                                  End Try

                              End Function)

    End Function


#End Region

#End Region

End Class
