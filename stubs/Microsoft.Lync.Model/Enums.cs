// Stand-in for the Lync 2013 client SDK (Microsoft.Lync.Model): the enumerations, with the members the program names.
// Enums the program only casts numbers into (ContactSetting, ContactSourceTypes, SourceNetworkType, SearchFields,
// SearchOptions, ContactSubscriptionRefreshRate, PublishableContactInformationType) carry no names of their own.
using System;

namespace Microsoft.Lync.Model
{
    public enum ClientState { SignedOut, SignedIn }
    /// <summary>
    /// Members are numbered 0 to 6 in declaration order. In the SDK they carry presence codes (Free
    /// 3500, Busy 6500, Away 15500 and so on), so any number cast into this enum or compared with
    /// these members means something different in this stub.
    /// </summary>
    public enum ContactAvailability { None, Free, BusyIdle, Busy, DoNotDisturb, Away, Offline }  // ChangeRemoteUserSetting.xaml offers these by name
    public enum ContactEndpointType { Invalid, Lync, WorkPhone, MobilePhone, HomePhone, OtherPhone, VoiceMail, Automata, PstnConferencing, PstnMeetingRoom }
    // Named items start at 100: the program reads items 24 and 34 by number (see Contact).
    public enum ContactInformationType
    {
        Activity = 100, ActivityId, ApplicationData, Attribution, AutomaticLocation, Availability, Capabilities, Capabilities_String,
        CapabilityDetails, CapabilityString, Company, CompanyName, ConferencingUris, ContactEndpoints, ContactTimeZone, ContactTimeZoneBias,
        Country, CurrentCalendarState, Custom0, DefaultNote, Department, DepartmentName, Description, DisplayName, DisplayNameInternal,
        EmailAddresses, FirstName, GroupMemberships, Groups, IconStream, IdleStartTime, IdleStartTime_UTC, IsOutOfOffice, JobTitle, LastName,
        Location, LocationName, LyncClient6IconStream, LyncClient6MeetingLocation, LyncClient6MeetingSubject, MeetingLocation, MeetingSubject,
        MobilePhoneNumber, MyTimeZone, NextCalendarState, NextCalendarStateStartTime, Office, OutOfficeNote, PersonalNote, PhoneCapability,
        PhoneNumber, Photo, PhotoStream, PrimaryEmailAddress, ReachableContactEndpoints, State, TimeZone, TimeZoneBias, Title, WorkPhoneNumber
    }
    public enum ContactSetting { }
    public enum ContactSourceTypes { }
    public enum SourceNetworkType { }
    public enum ContactSubscriptionRefreshRate { }
    public enum OrganizationStructureTypes { OrganizationalChart }
    public enum PublishableContactInformationType { Availability = 1 }
    [Flags] public enum SearchFields { }
    [Flags] public enum SearchOptions { }
    public enum SearchProviders { Default }
    public enum UnifiedCommunicationType { Invalid, None, Enabled }
}

namespace Microsoft.Lync.Model.Conversation
{
    public enum ConferenceEscalationProgress { None }
    public enum ConversationAction { AddParticipant, Merge, MergeConference, MergeToAnotherConversation, Park, ParkCall, ParkOrbit }
    public enum ConversationProperty
    {
        Id, ConversationId, Inviter, RepresentationInfo, SelfRepresentedBy, ConferenceEscalationProgress, CallParkOrbit, ParkedCallOrbit,
        ReplacesConversation, ReplacesConversationID
    }
    // The program reads states by number too (a call's list): conversation 2 is Parked; modality 0 Disconnected, 1 Connecting,
    // 2 Notified, 5 Connected, 7 OnHold.
    public enum ConversationState { Inactive, Active, Parked, Terminated, Invalid }
    public enum ConversationStateChangeProperty { StateChangeReason, TransferTargetUri }
    public enum InstantMessageContentType { PlainText, Html }
    public enum ModalityAction
    {
        Connect, Disconnect, Hold, HoldCurrentModality, Retrieve, Transfer, AVTransfer, AVTransferToUser, ConsultativeTransfer,
        AVStartForwardCall, InviteParticipants
    }
    public enum ModalityDisconnectReason { None, Popup }
    public enum ModalityProperty { AudioEncryption, AudioEncryptionAlgorithm, AudioEncryptionKeyLength, IsPrivateCall, IsPrivateConversation, SignalQuality }
    public enum ModalityState { Disconnected, Connecting, Notified, Notifying, Connected = 5, OnHold = 7, Disconnecting, NotAvailable, Invalid }
    public enum ModalityTypes { InstantMessage, AudioVideo, ApplicationSharing, ContentSharing }
    public enum ParticipantProperty { Uri, IsAnonymous, IsUsingVM, TransferredBy, Modality }
    public enum RepresentationType { Unknown, Delegate, TeamCall, ACD }
    public enum TransferOptions { None, AttendedTransfer }
}

namespace Microsoft.Lync.Model.Conversation.AudioVideo
{
    public enum ChannelAction { Start, Stop, Pause, Resume, Connect, Disconnect, BeginSendDtmf }
    public enum ChannelState { None, Notified, Send, Receive, SendReceive, Inactive }
}

namespace Microsoft.Lync.Model.Group
{
    public enum GroupAction { Add, Remove, RemoveGroup, RenameGroup }
    public enum GroupType { PersonalGroup, FavoritesGroup, FrequentContactsGroup, DistributionGroup, AudioVideoQuickDials, ShareContactsGroup }
}

namespace Microsoft.Lync.Model.Extensibility
{
    // The program wraps BeginStartConversation (LyncClientAsyncExtensionMethods); these are what a start of IM, call or video passes.
    [Flags] public enum AutomationModalities { InstantMessage = 1, Audio = 2, Video = 4 }
    public enum AutomationModalitySettings { Subject, FirstInstantMessage, SendFirstInstantMessageImmediately }
}
