Imports System.Collections.Immutable
Imports System.Threading

Imports TalsaRen.Model
Imports Microsoft.Lync.Model
Imports MicroMvvm

' ReSharper disable ExplicitCallerInfoArgument
Partial Public Class ContactViewModel
    Inherits ObservableObject

#Region " Contact View Model "

    Friend Async Function HydrateContactExternalGAL(token As CancellationToken) As Task
        ' The lock serializes hydration, so a second caller waits and then finds PersonaFilled
        ' already set instead of fetching the persona again.
        Using heldLock = Await _mutex.LockAsync()

            If ContactExternal Is Nothing Then Exit Function

            Try
                Dim pContact = TryCast(ContactExternal, ContactExternal_GAL)

                If pContact IsNot Nothing Then
                    If Not pContact.PersonaFilled Then
                        ' The returned persona replaces ContactExternal even when it is still not
                        ' filled, but only a filled persona is written to the repository.
                        pContact = Await EWSManager.Current.GetEWSPersona(pContact, token)
                        ContactExternal = pContact
                        Try
                            ' update repository
                            If pContact.PersonaFilled Then
                                _mvm._repo.UpdateExtContact(pContact, LyncHelpers.GetFolderPath_TalsaRen())
                            End If
                        Catch ex As Exception
                            ' A repository failure is logged and does not undo the in-memory
                            ' update.
                            logger.Error(ex, "Error: UpdateExtContact")
                        End Try
                    End If
                End If

            Catch ex As Exception
            End Try
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Order is work phone, mobile phone, then conferencing endpoints, so callers see phones first.
    ''' </summary>
    Private Async Function BuildContactEndpointViewModelList(token As CancellationToken) As Task
        Try
            Dim endpointsBuilder = ImmutableList.CreateBuilder(Of ContactEndpointViewModel)()

            If ContactExternal IsNot Nothing Then
                ' Hydration must finish before the phone numbers are read, or an unfilled persona
                ' yields no phone endpoints.
                Await HydrateContactExternalGAL(token)

                ' extend the endpoint collection to include all known phone numbers for ExternalGALContact
                Try
                    ' Each phone sits in its own Try so a failure creating one endpoint does not
                    ' drop the other.
                    If Not String.IsNullOrEmpty(ContactExternal.WorkPhone) Then
                        endpointsBuilder.Add(New ContactEndpointViewModel(LyncContact.CreateContactEndpoint(ContactExternal.WorkPhone), ContactEndpointType.WorkPhone))
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Not String.IsNullOrEmpty(ContactExternal.MobilePhone) Then
                        endpointsBuilder.Add(New ContactEndpointViewModel(LyncContact.CreateContactEndpoint(ContactExternal.MobilePhone), ContactEndpointType.MobilePhone))
                    End If
                Catch ex As Exception
                End Try

                Dim uris = GetContactInformation(ContactInformationType.ConferencingUris)
                If uris IsNot Nothing Then
                    For Each uri As Object In uris
                        Dim ce = TryCast(uri, ContactEndpoint)
                        If ce IsNot Nothing Then
                            Select Case ce.Type
                                ' External contacts keep only PSTN meeting-room and conferencing
                                ' endpoints; other conferencing types are dropped.
                                Case ContactEndpointType.PstnMeetingRoom, ContactEndpointType.PstnConferencing
                                    endpointsBuilder.Add(New ContactEndpointViewModel(ce))
                                Case Else
                            End Select
                        End If
                    Next
                End If
            Else
                ' if the contact is from the GAL system...

                Dim uris = GetContactInformation(ContactInformationType.ConferencingUris)
                If uris IsNot Nothing Then
                    For Each uri As Object In uris
                        Dim ce = TryCast(uri, ContactEndpoint)
                        If ce IsNot Nothing Then
                            ' Non-external contacts keep every conferencing endpoint regardless of
                            ' type.
                            endpointsBuilder.Add(New ContactEndpointViewModel(ce))
                        End If
                    Next
                End If

            End If

            ' Endpoints is replaced only after the whole list builds; on an exception the previous
            ' list stays.
            Endpoints = endpointsBuilder.ToImmutable()

        Catch ex As Exception
            ' if we got here, the contact stopped responding or this is a new contact.
        End Try
    End Function


#Region " Initialization "

    ''' <summary>Initializes all properties</summary>
    Private Async Function InitializeContactViewModel(pContact As Task(Of Contact), token As CancellationToken) As Task

        Await InitializeContactViewModel(Await pContact, token)

    End Function

    Private Async Function InitializeContactViewModel(pContact As Contact, token As CancellationToken) As Task

        ' build dictionary of contact information values. This cache is
        ' populated as if from scratch, with full invalidation of all items and update of all items.
        ' If a new contact was loaded, all values would be nothing.
        If ContactExternal Is Nothing Then _ContactInformation_Immutable = _ContactInformation_Immutable.SetItem(ContactInformationType.GroupMemberships, pContact.GetContactInformationSafe(ContactInformationType.GroupMemberships))

        ' ContactInformationChanged events from Microsoft Lync Contacts are
        ' very unreliable. sometimes all events return nothing. other times
        ' classes settings (example: pContact.ContactPresenceXML ) return nothing.
        ' importantly, lots of times they skip big values that are important
        ' to reset.

        ' from the Contact class: Provides information about a single contact.

        Await InitializeLyncPropertiesAsync(token)

    End Function


#End Region

End Class
' ReSharper restore ExplicitCallerInfoArgument
