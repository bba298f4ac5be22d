' Wraps the Lync Client SDK's Begin/End asynchronous method pairs as Task-returning extension
' methods, so callers can await conversations, searches, group changes, messaging and media
' operations. Each wrapper calls the object's Begin method, passing Nothing as the callback and
' the receiving object as the state, then hands that IAsyncResult and the matching End method to
' Task.Factory.FromAsync. The returned task completes when the SDK finishes the operation. Where
' the End method returns a value, it becomes the task's result.
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Conversation.AudioVideo
Imports Microsoft.Lync.Model.Extensibility
Imports Microsoft.Lync.Model.Group

''' <summary>
''' Provides the asynchronous extension methods for the Lync Client SDK
''' </summary>
Friend Module LyncClientAsyncExtensionMethods
    ''' <summary>
    ''' Starts a conversation with the given modalities, participant URIs and context settings; the
    ''' task's result is the ConversationWindow returned by EndStartConversation.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function StartConversationAsync(ByVal automation As Automation, ByVal conversationModes As AutomationModalities,
        ByVal participantUris As IEnumerable(Of String),
        ByVal contextData As IEnumerable(Of KeyValuePair(Of AutomationModalitySettings, Object))) As Task(Of ConversationWindow)
        ' The Begin call runs as an argument before FromAsync is reached, so an exception from
        ' BeginStartConversation is thrown straight to the caller, while one raised by
        ' EndStartConversation faults the returned task instead.
        Return Task(Of ConversationWindow).Factory.FromAsync(
                automation.BeginStartConversation(
                    conversationModes, participantUris, contextData, Nothing, automation),
                AddressOf automation.EndStartConversation)
    End Function

    ''' <summary>
    ''' Overload that joins a conference by URL, with the parent window handle passed to the SDK as
    ''' an Integer.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function StartConversationAsync(ByVal automation As Automation, ByVal conferenceUrl As String, ByVal parentHWND As Integer) As Task(Of ConversationWindow)
        Return Task(Of ConversationWindow).Factory.FromAsync(
                     automation.BeginStartConversation(
                         conferenceUrl, parentHWND, Nothing, automation),
                     AddressOf automation.EndStartConversation)
    End Function

    ''' <summary>
    ''' Meet Now without a parent window; the Begin call gets only the callback and the state.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function MeetNowAsync(ByVal automation As Automation) As Task(Of ConversationWindow)
        Return Task(Of ConversationWindow).Factory.FromAsync(
                     automation.BeginMeetNow(
                         Nothing, automation),
                     AddressOf automation.EndMeetNow)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function MeetNowAsync(ByVal automation As Automation, ByVal parentHWND As Integer) As Task(Of ConversationWindow)
        ' This BeginMeetNow overload takes the handle as IntPtr, so the Integer parameter is
        ' converted here, keeping the same Integer handle parameter as the conference-URL
        ' overload.
        Return Task(Of ConversationWindow).Factory.FromAsync(
                     automation.BeginMeetNow(
                         CType(parentHWND, IntPtr), Nothing, automation),
                     AddressOf automation.EndMeetNow)
    End Function

    ''' <summary>
    ''' No As clause is given, so the declared return type is Object. Callers holding it as Object
    ''' must cast it to Task before using it as one.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function MoveToGroupAsync(ByVal contact As Contact, ByVal togroup As Microsoft.Lync.Model.Group.Group, ByVal fromgroup As Microsoft.Lync.Model.Group.Group)
        Return Task.Factory.FromAsync(contact.BeginMoveToGroup(togroup, fromgroup, Nothing, contact), AddressOf contact.EndMoveToGroup)
    End Function

    ''' <summary>
    ''' Runs a contact search using the given providers, fields, options and maxResults cap; the
    ''' task yields the SearchResults from EndSearch.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SearchAsync(ByVal contactManager As ContactManager, ByVal searchString As String, ByVal providers As SearchProviders, ByVal searchFields As SearchFields, ByVal searchOptions As SearchOptions, ByVal maxResults As UInteger) As Task(Of SearchResults)
        Return Task(Of SearchResults).Factory.FromAsync(
                    contactManager.BeginSearch(
                        searchString, providers, searchFields, searchOptions, maxResults, Nothing, contactManager),
                    AddressOf contactManager.EndSearch)
    End Function

    ''' <summary>
    ''' Sends a plain string as an instant message. The task has no result and completes once
    ''' EndSendMessage returns.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SendMessageAsync(ByVal immodality As InstantMessageModality, ByVal message As String) As Task
        Return Task.Factory.FromAsync(immodality.BeginSendMessage(message, Nothing, immodality), AddressOf immodality.EndSendMessage)
    End Function

    ''' <summary>
    ''' Overload that sends the message as content mapped by InstantMessageContentType, for example
    ''' the same text in more than one format.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SendMessageAsync(ByVal immodality As InstantMessageModality, ByVal contents As System.Collections.Generic.IDictionary(Of InstantMessageContentType, String)) As Task
        Return Task.Factory.FromAsync(immodality.BeginSendMessage(contents, Nothing, immodality), AddressOf immodality.EndSendMessage)
    End Function

    ''' <summary>
    ''' Sets the local composing (typing) state on the instant message modality.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SetComposingAsync(ByVal immodality As InstantMessageModality, ByVal composing As Boolean) As Task
        Return Task.Factory.FromAsync(immodality.BeginSetComposing(composing, Nothing, immodality), AddressOf immodality.EndSetComposing)
    End Function

    ''' <summary>
    ''' Connect and disconnect act on any Modality. The disconnect reason is passed unchanged to
    ''' BeginDisconnect.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ConnectAsync(ByVal modality As Modality) As Task
        Return Task.Factory.FromAsync(modality.BeginConnect(Nothing, modality), AddressOf modality.EndConnect)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function DisconnectAsync(ByVal modality As Modality, ByVal reason As ModalityDisconnectReason) As Task
        Return Task.Factory.FromAsync(modality.BeginDisconnect(reason, Nothing, modality), AddressOf modality.EndDisconnect)
    End Function

    ''' <summary>
    ''' The two ForwardAsync overloads differ only in the forward target: a Contact here and a
    ''' specific ContactEndpoint below.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ForwardAsync(ByVal modality As Modality, ByVal contact As Contact) As Task
        Return Task.Factory.FromAsync(modality.BeginForward(contact, Nothing, modality), AddressOf modality.EndForward)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ForwardAsync(ByVal modality As Modality, ByVal endpoint As ContactEndpoint) As Task
        Return Task.Factory.FromAsync(modality.BeginForward(endpoint, Nothing, modality), AddressOf modality.EndForward)
    End Function

    ''' <summary>
    ''' HoldAsync and RetrieveAsync form a pair; the task from each finishes when the matching End
    ''' call returns.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function HoldAsync(ByVal modality As Modality) As Task
        Return Task.Factory.FromAsync(modality.BeginHold(Nothing, modality), AddressOf modality.EndHold)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function RetrieveAsync(ByVal modality As Modality) As Task
        Return Task.Factory.FromAsync(modality.BeginRetrieve(Nothing, modality), AddressOf modality.EndRetrieve)
    End Function

    ''' <summary>
    ''' The task's result is the ModalityProperty value returned by EndSetProperty, not the value
    ''' passed in.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SetPropertyAsync(ByVal modality As Modality, ByVal propertyType As ModalityProperty, ByVal propertyValue As Object) As Task(Of ModalityProperty)
        Return Task(Of ModalityProperty).Factory.FromAsync(modality.BeginSetProperty(propertyType, propertyValue, Nothing, modality), AddressOf modality.EndSetProperty)
    End Function

    ''' <summary>
    ''' Participant counterpart of the modality property setter; the result is the
    ''' ParticipantProperty from EndSetProperty.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function SetPropertyAsync(ByVal participant As Participant, ByVal propertyType As ParticipantProperty, ByVal propertyValue As Object) As Task(Of ParticipantProperty)
        Return Task(Of ParticipantProperty).Factory.FromAsync(participant.BeginSetProperty(propertyType, propertyValue, Nothing, participant), AddressOf participant.EndSetProperty)
    End Function

    ''' <summary>
    ''' Pause, resume, start and stop act on a media Channel and return tasks with no result.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function PauseAsync(ByVal channel As Channel) As Task
        Return Task.Factory.FromAsync(channel.BeginPause(Nothing, channel), AddressOf channel.EndPause)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ResumeAsync(ByVal channel As Channel) As Task
        Return Task.Factory.FromAsync(channel.BeginResume(Nothing, channel), AddressOf channel.EndResume)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function StartAsync(ByVal channel As Channel) As Task
        Return Task.Factory.FromAsync(channel.BeginStart(Nothing, channel), AddressOf channel.EndStart)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function StopAsync(ByVal channel As Channel) As Task
        Return Task.Factory.FromAsync(channel.BeginStop(Nothing, channel), AddressOf channel.EndStop)
    End Function

    ''' <summary>
    ''' Like MoveToGroupAsync, declared without a return type, so this and RemoveContactAsync hand
    ''' back the Task typed as Object.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function AddContactAsync(ByVal grp As Microsoft.Lync.Model.Group.Group, ByVal contact As Contact)
        Return Task.Factory.FromAsync(grp.BeginAddContact(contact, Nothing, grp), AddressOf grp.EndAddContact)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function RemoveContactAsync(ByVal grp As Microsoft.Lync.Model.Group.Group, ByVal contact As Contact)
        Return Task.Factory.FromAsync(grp.BeginRemoveContact(contact, Nothing, grp), AddressOf grp.EndRemoveContact)
    End Function

    ''' <summary>
    ''' Expands a distribution group; the task carries no member list.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ExpandAsync(ByVal grp As Microsoft.Lync.Model.Group.DistributionGroup) As Task
        Return Task.Factory.FromAsync(grp.BeginExpand(Nothing, grp), AddressOf grp.EndExpand)
    End Function

    ''' <summary>
    ''' Collects the group's members into the ContactCollection returned by EndGetAllMembers.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetAllMembersAsync(ByVal grp As Microsoft.Lync.Model.Group.DistributionGroup) As Task(Of ContactCollection)
        Return Task(Of ContactCollection).Factory.FromAsync(grp.BeginGetAllMembers(Nothing, grp), AddressOf grp.EndGetAllMembers)
    End Function

    ''' <summary>
    ''' Renames a custom group to newName; the task has no result.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function RenameAsync(ByVal customgroup As CustomGroup, ByVal newName As String) As Task
        Return Task.Factory.FromAsync(customgroup.BeginRename(newName, Nothing, customgroup), AddressOf customgroup.EndRename)
    End Function

End Module
