Imports System.ComponentModel

' Call and conversation model

Public Enum CallState
    ''' <summary>
    ''' Invalid is value 0, so a CallState field that has never been assigned reads as Invalid.
    ''' </summary>
    Invalid
    Incoming
    Current
    Holding
End Enum

''' <summary>
''' NotSet is 0, which is the default before a direction is assigned.
''' </summary>
Public Enum CallDirection
    NotSet
    Inbound
    Outbound
End Enum

Public Enum ConsultState
    AnyTransferState
    JustConsult
    OtherThanConsult
End Enum

''' <summary>
''' Members are numbered from 0 in declaration order, None 0 through ParkForGroup 10. Inserting or
''' reordering a member renumbers every member after it, wherever those numbers are kept.
''' </summary>
Public Enum ConversationTransferStateEnum
    None
    Source
    NotInConsult
    BlindTransfer
    SafeTransfer
    ConsultativeTransfer
    IMConsult
    AddParticipant
    ParkFor
    ParkForIndividual
    ParkForGroup
End Enum

''' <summary>
''' The names overlap ConversationTransferStateEnum but the values do not: SafeTransfer is 1 here
''' and 4 there. Convert between the two by name, not by casting the number.
''' </summary>
Public Enum TransferFailedType
    None
    SafeTransfer
    IMConsult
    ParkFor
End Enum

''' <summary>
''' There is no None member: Blind is 0, so an unset TransferTypeEnum means a blind transfer.
''' </summary>
Public Enum TransferTypeEnum
    Blind
    Safe
    Consult
    IMConsult
    Add
    ParkFor
End Enum

Public Enum CallRetrieveTypeEnum
    ForkedCallAnsweredbyAnotherUser
    ParkedCallRetrievedByAnotherUser
    IMConsultRetrieve
End Enum

Public Enum HoldTimerStates
    Normal
    Warn
End Enum

''' <summary>
''' EnumConverter converts the value to and from its member name as text, for example "Timeout" and
''' IMConsultStates.Timeout.
''' </summary>
<TypeConverter(GetType(EnumConverter))>
Public Enum IMConsultStates
    Waiting
    Accepted
    Denied
    Voicemail
    Timeout
End Enum

''' <summary>The digit the consulted person replies with (a bare 0 or 2 answers every consult).</summary>
Public Enum IMConsultTransferResponse
    ''' <summary>
    ''' The values follow declaration order: Denied 0, Accepted 1, Voicemail 2. Reordering the
    ''' members changes which value each one has.
    ''' </summary>
    Denied
    Accepted
    Voicemail
End Enum

Public Enum RepresentationEnum
    None
    ''' <summary>
    ''' The brackets are needed because Delegate is a reserved word; the member's name is still
    ''' Delegate.
    ''' </summary>
    [Delegate]
    Transfer
    ACD
    TeamCall
End Enum

Public Enum KeypadModeEnum
    Dial
    DTMF
End Enum

Public Enum CallRoutingActionType
    Forward
End Enum

Public Enum ConversationContactType
    PeerToPeer
    Conference
End Enum

Public Enum PresenceIconType
    Square
    Photo
End Enum

''' <summary>
''' LyncHelpers.GetLyncContAvailType finds these members by name. GetLyncContAvailImageURI
''' lowercases the name into the image file, so DND loads dnd-icon.png. Renaming a member therefore
''' changes both the mapping and the image path.
''' </summary>
Public Enum PresenceIconStatus
    Unknown
    Available
    Busy
    DND
    BeRightBack
    Away
    Offline
End Enum

' Contact and UI model

Public Enum ContactCallType
    Smart
    Lync
    Work
    Mobile
    Home
    Other
    Voicemail
End Enum

Public Enum ConfigurableContactLayoutButtonTypes
    Smart
    Work
    Mobile
    Home
    Other
    Voicemail
    IM
    Email
    Calendar
    CallBack
End Enum

''' <summary>
''' NotSet is what GetEndpointIconType returns when no member has the name it builds.
''' </summary>
Public Enum ContextMenuIcons
    NotSet
    ContactOther_StartIM
    ContactOther_StartVideo
    ContactOther_SendEmail
    ContactOther_SendEmailCallback
    ContactOther_OpenCalendar
    ContactOther_OpenContactCard
End Enum

Public Enum ContextMenuSource
    ContactGroups
    ContactSearch
    ConversationHistory
End Enum

Public Enum DetailPanelType
    CallInfo
    CrmInfo
    RecordingInfo
    CompanyInfo
    Company
    ContactCompanyInfo
    RelatedPeople
    Calendar
End Enum

Public Enum PanelMode
    Embedded
    Popout
    First
End Enum

Public Enum APPanel
    Person
    Conversations
    ConversationHistory
End Enum

Public Enum AppSizeSetEnum
    Normal
    Large
    XLarge
End Enum

<TypeConverter(GetType(EnumConverter))>
Public Enum UISkinOptions
    Lync2013
    SkypeForBusiness2015
    SkypeForBusiness2016
    TeamsV1
End Enum

<TypeConverter(GetType(EnumConverter))>
Public Enum GroupContactLayout
    Horizontal
    Vertical
    Dropdown
End Enum

''' <summary>
''' UserControlled is 0, the default.
''' </summary>
Public Enum CallControlWindowVisibilityEnum
    UserControlled
    MinimizeOnZeroCalls
    HideOnZeroCalls
    HiddenToTray
End Enum

<TypeConverter(GetType(EnumConverter))>
Public Enum CallHandleMethodsAvailability
    Full
    Minimized
    Visible
End Enum

<TypeConverter(GetType(EnumConverter))>
Public Enum CallToastStyleEnum
    List
    Tile
End Enum

<TypeConverter(GetType(EnumConverter))>
Public Enum CallerInfoSourceEnum
    Webpage
    Dynamics365CRM
End Enum

''' <summary>
''' Free is 0, so an unset calendar state reads as free.
''' </summary>
Public Enum ContactCalendarState
    Free
    Tentative
    Busy
    OutOfOffice
End Enum

Public Enum SearchType
    Standard
    TransferAdviser
End Enum
