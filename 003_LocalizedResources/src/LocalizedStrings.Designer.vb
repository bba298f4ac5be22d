
'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Public Class LocalizedStrings
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LocalizedResources.LocalizedStrings", GetType(LocalizedStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Public Shared ReadOnly Property _About() As String
        Get
            Return ResourceManager.GetString("_About", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ActiveAudioDevice() As String
        Get
            Return ResourceManager.GetString("_ActiveAudioDevice", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AddasSavedSearch() As String
        Get
            Return ResourceManager.GetString("_AddasSavedSearch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AddParticipant() As String
        Get
            Return ResourceManager.GetString("_AddParticipant", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AddToContactsList() As String
        Get
            Return ResourceManager.GetString("_AddToContactsList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AddToFavorites() As String
        Get
            Return ResourceManager.GetString("_AddToFavorites", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AdminConfiguration() As String
        Get
            Return ResourceManager.GetString("_AdminConfiguration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Advanced() As String
        Get
            Return ResourceManager.GetString("_Advanced", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AlertCritical() As String
        Get
            Return ResourceManager.GetString("_AlertCritical", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Alerts() As String
        Get
            Return ResourceManager.GetString("_Alerts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AlertsClear() As String
        Get
            Return ResourceManager.GetString("_AlertsClear", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AlertsTest() As String
        Get
            Return ResourceManager.GetString("_AlertsTest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AlertWarning() As String
        Get
            Return ResourceManager.GetString("_AlertWarning", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AllDay() As String
        Get
            Return ResourceManager.GetString("_AllDay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AlwaysOnTop() As String
        Get
            Return ResourceManager.GetString("_AlwaysOnTop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Answer() As String
        Get
            Return ResourceManager.GetString("_Answer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AnsweredAndConnecting() As String
        Get
            Return ResourceManager.GetString("_AnsweredAndConnecting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AppTimeline_FolderPath() As String
        Get
            Return ResourceManager.GetString("_AppTimeline_FolderPath", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AppTimelineSettings() As String
        Get
            Return ResourceManager.GetString("_AppTimelineSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AppVersion() As String
        Get
            Return ResourceManager.GetString("_AppVersion", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Assistant() As String
        Get
            Return ResourceManager.GetString("_Assistant", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AudioDevices() As String
        Get
            Return ResourceManager.GetString("_AudioDevices", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AuthorizationKey() As String
        Get
            Return ResourceManager.GetString("_AuthorizationKey", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _AutoStartApp() As String
        Get
            Return ResourceManager.GetString("_AutoStartApp", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _BadFeedback() As String
        Get
            Return ResourceManager.GetString("_BadFeedback", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Basic() As String
        Get
            Return ResourceManager.GetString("_Basic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _BlindTransfer() As String
        Get
            Return ResourceManager.GetString("_BlindTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _BlindTransferExplain() As String
        Get
            Return ResourceManager.GetString("_BlindTransferExplain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _BrowseForFolder() As String
        Get
            Return ResourceManager.GetString("_BrowseForFolder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Call() As String
        Get
            Return ResourceManager.GetString("_Call", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallAnsweredBy() As String
        Get
            Return ResourceManager.GetString("_CallAnsweredBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallControlWindowVisibility() As String
        Get
            Return ResourceManager.GetString("_CallControlWindowVisibility", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerEndedCall() As String
        Get
            Return ResourceManager.GetString("_CallerEndedCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_CallToast() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_CallToast", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_CallToastStyle() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_CallToastStyle", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_Color_Caller() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_Color_Caller", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_Color_RepresentedBy() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_Color_RepresentedBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_Colors() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_Colors", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInfo_Source() As String
        Get
            Return ResourceManager.GetString("_CallerInfo_Source", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallerInformation() As String
        Get
            Return ResourceManager.GetString("_CallerInformation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallFor() As String
        Get
            Return ResourceManager.GetString("_CallFor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_ActionTaken() As String
        Get
            Return ResourceManager.GetString("_CallInfo_ActionTaken", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_ActionTargetUri() As String
        Get
            Return ResourceManager.GetString("_CallInfo_ActionTargetUri", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_CallConnected() As String
        Get
            Return ResourceManager.GetString("_CallInfo_CallConnected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_CallEnd() As String
        Get
            Return ResourceManager.GetString("_CallInfo_CallEnd", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_CallerNumber() As String
        Get
            Return ResourceManager.GetString("_CallInfo_CallerNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_CallLength() As String
        Get
            Return ResourceManager.GetString("_CallInfo_CallLength", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_CallStart() As String
        Get
            Return ResourceManager.GetString("_CallInfo_CallStart", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallInfo_HoldTime() As String
        Get
            Return ResourceManager.GetString("_CallInfo_HoldTime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallRetrievedBy() As String
        Get
            Return ResourceManager.GetString("_CallRetrievedBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Calls() As String
        Get
            Return ResourceManager.GetString("_Calls", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallStatus_Holding() As String
        Get
            Return ResourceManager.GetString("_CallStatus_Holding", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallStatus_Parked() As String
        Get
            Return ResourceManager.GetString("_CallStatus_Parked", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallTransferringTo() As String
        Get
            Return ResourceManager.GetString("_CallTransferringTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CallVoiceMail() As String
        Get
            Return ResourceManager.GetString("_CallVoiceMail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CancelButton() As String
        Get
            Return ResourceManager.GetString("_CancelButton", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDR() As String
        Get
            Return ResourceManager.GetString("_CDR", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDR_EnableCDR() As String
        Get
            Return ResourceManager.GetString("_CDR_EnableCDR", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDR_EnableCDRKPI_AvgTimeToAnswer() As String
        Get
            Return ResourceManager.GetString("_CDR_EnableCDRKPI_AvgTimeToAnswer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDR_EnableCDRKPI_AvgTimeToTransfer() As String
        Get
            Return ResourceManager.GetString("_CDR_EnableCDRKPI_AvgTimeToTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDR_EnableCDRKPI_TotalCallsToday() As String
        Get
            Return ResourceManager.GetString("_CDR_EnableCDRKPI_TotalCallsToday", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CDRSettings() As String
        Get
            Return ResourceManager.GetString("_CDRSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ChangeGreetings() As String
        Get
            Return ResourceManager.GetString("_ChangeGreetings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ChangeRemoteUserSetting() As String
        Get
            Return ResourceManager.GetString("_ChangeRemoteUserSetting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ClearCallPop() As String
        Get
            Return ResourceManager.GetString("_ClearCallPop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ClearTransferModeOnHold() As String
        Get
            Return ResourceManager.GetString("_ClearTransferModeOnHold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigAndStatus() As String
        Get
            Return ResourceManager.GetString("_ConfigAndStatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayout_Buttons() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayout_Buttons", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayout_TextLine1() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayout_TextLine1", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayout_TextLine2() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayout_TextLine2", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayout_TextLine3() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayout_TextLine3", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayouts() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayouts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_Activity() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_Activity", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_ActivityAndDuration() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_ActivityAndDuration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_CompanyName() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_CompanyName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_contactAttributionString() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_contactAttributionString", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_contactCapabilityString() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_contactCapabilityString", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_contactLocationName() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_contactLocationName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_ContactNote() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_ContactNote", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_ContactOffice() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_ContactOffice", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_contactTitle() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_contactTitle", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_DepartmentName() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_DepartmentName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_DisplayName() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_DisplayName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_MobilePhoneDisplay() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_MobilePhoneDisplay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_PrimaryEmail() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_PrimaryEmail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConfigurableContactLayoutTextFields_WorkPhoneDisplay() As String
        Get
            Return ResourceManager.GetString("_ConfigurableContactLayoutTextFields_WorkPhoneDisplay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConnectToCRM() As String
        Get
            Return ResourceManager.GetString("_ConnectToCRM", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConsultTransfer() As String
        Get
            Return ResourceManager.GetString("_ConsultTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConsultTransferExplain() As String
        Get
            Return ResourceManager.GetString("_ConsultTransferExplain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails() As String
        Get
            Return ResourceManager.GetString("_ContactDetails", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Attribution() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Attribution", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Calendar() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Calendar", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_CompanyInfo() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_CompanyInfo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_CompanyName() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_CompanyName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_CurrentCalendarState() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_CurrentCalendarState", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_CurrentTimeZone() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_CurrentTimeZone", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Department() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Department", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_IdleStartTime() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_IdleStartTime", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_LocationName() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_LocationName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_MeetingLocation() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_MeetingLocation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_MeetingSubject() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_MeetingSubject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Next() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Next", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_NextCalendarStart() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_NextCalendarStart", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_NextCalendarState() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_NextCalendarState", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Now() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Now", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Office() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Office", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_RelatedPeople() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_RelatedPeople", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Title() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Title", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDetails_Today() As String
        Get
            Return ResourceManager.GetString("_ContactDetails_Today", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactDoubleClickAction() As String
        Get
            Return ResourceManager.GetString("_ContactDoubleClickAction", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactEmail() As String
        Get
            Return ResourceManager.GetString("_ContactEmail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactGroups() As String
        Get
            Return ResourceManager.GetString("_ContactGroups", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactName() As String
        Get
            Return ResourceManager.GetString("_ContactName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactPhone() As String
        Get
            Return ResourceManager.GetString("_ContactPhone", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Contacts() As String
        Get
            Return ResourceManager.GetString("_Contacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactSearch() As String
        Get
            Return ResourceManager.GetString("_ContactSearch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ContactType() As String
        Get
            Return ResourceManager.GetString("_ContactType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConversationDetails() As String
        Get
            Return ResourceManager.GetString("_ConversationDetails", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConversationHistory() As String
        Get
            Return ResourceManager.GetString("_ConversationHistory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ConversationPanel_CallInfo() As String
        Get
            Return ResourceManager.GetString("_ConversationPanel_CallInfo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Copy() As String
        Get
            Return ResourceManager.GetString("_Copy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CopyContactTo() As String
        Get
            Return ResourceManager.GetString("_CopyContactTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CopyParkInformation() As String
        Get
            Return ResourceManager.GetString("_CopyParkInformation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Copyright() As String
        Get
            Return ResourceManager.GetString("_Copyright", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CreateNewGroup() As String
        Get
            Return ResourceManager.GetString("_CreateNewGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_AddNotePopupHeader() As String
        Get
            Return ResourceManager.GetString("_CRM_AddNotePopupHeader", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_AddNotePopupSave() As String
        Get
            Return ResourceManager.GetString("_CRM_AddNotePopupSave", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_AddNoteTooltip() As String
        Get
            Return ResourceManager.GetString("_CRM_AddNoteTooltip", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_AddPhoneCallPopupHeader() As String
        Get
            Return ResourceManager.GetString("_CRM_AddPhoneCallPopupHeader", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_AddPhoneCallTooltip() As String
        Get
            Return ResourceManager.GetString("_CRM_AddPhoneCallTooltip", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRM_LeftVoicemail() As String
        Get
            Return ResourceManager.GetString("_CRM_LeftVoicemail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRMConfiguration() As String
        Get
            Return ResourceManager.GetString("_CRMConfiguration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CRMConnectionStatus() As String
        Get
            Return ResourceManager.GetString("_CRMConnectionStatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CurrentCall() As String
        Get
            Return ResourceManager.GetString("_CurrentCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CurrentCallFunctionalityConfiguration() As String
        Get
            Return ResourceManager.GetString("_CurrentCallFunctionalityConfiguration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Custom() As String
        Get
            Return ResourceManager.GetString("_Custom", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Custom1Contacts() As String
        Get
            Return ResourceManager.GetString("_Custom1Contacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Custom2Contacts() As String
        Get
            Return ResourceManager.GetString("_Custom2Contacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Custom3Contacts() As String
        Get
            Return ResourceManager.GetString("_Custom3Contacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CustomContactLayouts() As String
        Get
            Return ResourceManager.GetString("_CustomContactLayouts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CustomListContacts() As String
        Get
            Return ResourceManager.GetString("_CustomListContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _CustomShortcuts() As String
        Get
            Return ResourceManager.GetString("_CustomShortcuts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Cut() As String
        Get
            Return ResourceManager.GetString("_Cut", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DefaultContactGroup() As String
        Get
            Return ResourceManager.GetString("_DefaultContactGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DefaultContactLayout() As String
        Get
            Return ResourceManager.GetString("_DefaultContactLayout", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DefaultGroupLayout() As String
        Get
            Return ResourceManager.GetString("_DefaultGroupLayout", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DefaultLanguage() As String
        Get
            Return ResourceManager.GetString("_DefaultLanguage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DeleteAlternateEWSCredentials() As String
        Get
            Return ResourceManager.GetString("_DeleteAlternateEWSCredentials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DeleteAlternateUCWACredentials() As String
        Get
            Return ResourceManager.GetString("_DeleteAlternateUCWACredentials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DeleteGroup() As String
        Get
            Return ResourceManager.GetString("_DeleteGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DeleteOldLogFiles() As String
        Get
            Return ResourceManager.GetString("_DeleteOldLogFiles", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Department() As String
        Get
            Return ResourceManager.GetString("_Department", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DetailPanels_NoContent() As String
        Get
            Return ResourceManager.GetString("_DetailPanels_NoContent", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Dial() As String
        Get
            Return ResourceManager.GetString("_Dial", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DirectReports() As String
        Get
            Return ResourceManager.GetString("_DirectReports", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Disconnect() As String
        Get
            Return ResourceManager.GetString("_Disconnect", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Dismiss() As String
        Get
            Return ResourceManager.GetString("_Dismiss", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DisplayName() As String
        Get
            Return ResourceManager.GetString("_DisplayName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DisplayNameTest() As String
        Get
            Return ResourceManager.GetString("_DisplayNameTest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _DTMF() As String
        Get
            Return ResourceManager.GetString("_DTMF", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EmailBody() As String
        Get
            Return ResourceManager.GetString("_EmailBody", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EmailCallbackReminder() As String
        Get
            Return ResourceManager.GetString("_EmailCallbackReminder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EmailSettings() As String
        Get
            Return ResourceManager.GetString("_EmailSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EmailSubject() As String
        Get
            Return ResourceManager.GetString("_EmailSubject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableAppTimeline() As String
        Get
            Return ResourceManager.GetString("_EnableAppTimeline", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableEWSIntegration() As String
        Get
            Return ResourceManager.GetString("_EnableEWSIntegration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableKeypad() As String
        Get
            Return ResourceManager.GetString("_EnableKeypad", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableTeamsGroups() As String
        Get
            Return ResourceManager.GetString("_EnableTeamsGroups", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableTraceLogging() As String
        Get
            Return ResourceManager.GetString("_EnableTraceLogging", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableTransferAdviser() As String
        Get
            Return ResourceManager.GetString("_EnableTransferAdviser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnableUCWAIntegration() As String
        Get
            Return ResourceManager.GetString("_EnableUCWAIntegration", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnterContactNote() As String
        Get
            Return ResourceManager.GetString("_EnterContactNote", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnterDescription() As String
        Get
            Return ResourceManager.GetString("_EnterDescription", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EnterHotkeyHere() As String
        Get
            Return ResourceManager.GetString("_EnterHotkeyHere", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSAuthenticationMethod() As String
        Get
            Return ResourceManager.GetString("_EWSAuthenticationMethod", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSConnectionStatus() As String
        Get
            Return ResourceManager.GetString("_EWSConnectionStatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSService_AlternateEmailAddress() As String
        Get
            Return ResourceManager.GetString("_EWSService_AlternateEmailAddress", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSService_AlternatePassword() As String
        Get
            Return ResourceManager.GetString("_EWSService_AlternatePassword", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSService_AlternateUserName() As String
        Get
            Return ResourceManager.GetString("_EWSService_AlternateUserName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _EWSSettings() As String
        Get
            Return ResourceManager.GetString("_EWSSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Example() As String
        Get
            Return ResourceManager.GetString("_Example", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Exit() As String
        Get
            Return ResourceManager.GetString("_Exit", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ExpirationDate() As String
        Get
            Return ResourceManager.GetString("_ExpirationDate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ExportConfigFile() As String
        Get
            Return ResourceManager.GetString("_ExportConfigFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Feedback() As String
        Get
            Return ResourceManager.GetString("_Feedback", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Findsomeoneordialanumber() As String
        Get
            Return ResourceManager.GetString("_Findsomeoneordialanumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FIPSEnabled() As String
        Get
            Return ResourceManager.GetString("_FIPSEnabled", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FocusOnIncomingCall() As String
        Get
            Return ResourceManager.GetString("_FocusOnIncomingCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FontSize() As String
        Get
            Return ResourceManager.GetString("_FontSize", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FontSize_Large() As String
        Get
            Return ResourceManager.GetString("_FontSize_Large", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FontSize_Normal() As String
        Get
            Return ResourceManager.GetString("_FontSize_Normal", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _FontSize_XLarge() As String
        Get
            Return ResourceManager.GetString("_FontSize_XLarge", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _General() As String
        Get
            Return ResourceManager.GetString("_General", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GeneralContactSettings() As String
        Get
            Return ResourceManager.GetString("_GeneralContactSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GetKey() As String
        Get
            Return ResourceManager.GetString("_GetKey", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GetMore() As String
        Get
            Return ResourceManager.GetString("_GetMore", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Answer() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Answer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Disconnect() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Disconnect", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_GrabFocus() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_GrabFocus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Hold() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Hold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Park() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Park", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Retrieve() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Retrieve", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GlobalHotkey_Transfer() As String
        Get
            Return ResourceManager.GetString("_GlobalHotkey_Transfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GoodFeedback() As String
        Get
            Return ResourceManager.GetString("_GoodFeedback", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _GroupContactNotesMailbox() As String
        Get
            Return ResourceManager.GetString("_GroupContactNotesMailbox", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Groups() As String
        Get
            Return ResourceManager.GetString("_Groups", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Groups_FavoriteContacts() As String
        Get
            Return ResourceManager.GetString("_Groups_FavoriteContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Groups_FrequentContacts() As String
        Get
            Return ResourceManager.GetString("_Groups_FrequentContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HandledCalls() As String
        Get
            Return ResourceManager.GetString("_HandledCalls", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Header_RGSAgentGroupInformation() As String
        Get
            Return ResourceManager.GetString("_Header_RGSAgentGroupInformation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Help() As String
        Get
            Return ResourceManager.GetString("_Help", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Hide() As String
        Get
            Return ResourceManager.GetString("_Hide", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HideOnZeroCalls() As String
        Get
            Return ResourceManager.GetString("_HideOnZeroCalls", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _History() As String
        Get
            Return ResourceManager.GetString("_History", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Hold() As String
        Get
            Return ResourceManager.GetString("_Hold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HoldOnBeginTransfer() As String
        Get
            Return ResourceManager.GetString("_HoldOnBeginTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HoldTimeAlertEnabled() As String
        Get
            Return ResourceManager.GetString("_HoldTimeAlertEnabled", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Home() As String
        Get
            Return ResourceManager.GetString("_Home", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HotkeyPanelConversationHistory() As String
        Get
            Return ResourceManager.GetString("_HotkeyPanelConversationHistory", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HotkeyPanelPerson() As String
        Get
            Return ResourceManager.GetString("_HotkeyPanelPerson", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _HotkeyTransferType() As String
        Get
            Return ResourceManager.GetString("_HotkeyTransferType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Ignore() As String
        Get
            Return ResourceManager.GetString("_Ignore", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IM() As String
        Get
            Return ResourceManager.GetString("_IM", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_AutomaticTransferDelay() As String
        Get
            Return ResourceManager.GetString("_IMConsult_AutomaticTransferDelay", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_CallerInfoLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_CallerInfoLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_EnableAutomaticTransferFromHold() As String
        Get
            Return ResourceManager.GetString("_IMConsult_EnableAutomaticTransferFromHold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_InitialMessage() As String
        Get
            Return ResourceManager.GetString("_IMConsult_InitialMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_InitialMessageLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_InitialMessageLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseAllNo() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseAllNo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseAllNoLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseAllNoLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseAllVoicemail() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseAllVoicemail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseAllVoicemailLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseAllVoicemailLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseNo() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseNo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseNoLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseNoLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseVoicemail() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseVoicemail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseVoicemailLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseVoicemailLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseYes() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseYes", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_ResponseYesLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_ResponseYesLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_Subject() As String
        Get
            Return ResourceManager.GetString("_IMConsult_Subject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_SubjectLabel() As String
        Get
            Return ResourceManager.GetString("_IMConsult_SubjectLabel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsult_TimeTillWarning() As String
        Get
            Return ResourceManager.GetString("_IMConsult_TimeTillWarning", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsultTransfer() As String
        Get
            Return ResourceManager.GetString("_IMConsultTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IMConsultTransferExplain() As String
        Get
            Return ResourceManager.GetString("_IMConsultTransferExplain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ImportConfigFile() As String
        Get
            Return ResourceManager.GetString("_ImportConfigFile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Inactive() As String
        Get
            Return ResourceManager.GetString("_Inactive", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IncomingCalls() As String
        Get
            Return ResourceManager.GetString("_IncomingCalls", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _InsertPlaceholder() As String
        Get
            Return ResourceManager.GetString("_InsertPlaceholder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_AddRule() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_AddRule", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_CallerMatch() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_CallerMatch", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_Enabled() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_Enabled", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_ForwardToUser() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_ForwardToUser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_RemoveRule() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_RemoveRule", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IntelligentCallRouting_RoutingAction() As String
        Get
            Return ResourceManager.GetString("_IntelligentCallRouting_RoutingAction", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _InviteNewUser() As String
        Get
            Return ResourceManager.GetString("_InviteNewUser", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _IsTrial() As String
        Get
            Return ResourceManager.GetString("_IsTrial", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _KeypadMode() As String
        Get
            Return ResourceManager.GetString("_KeypadMode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LargeContacts() As String
        Get
            Return ResourceManager.GetString("_LargeContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LargeContactsList() As String
        Get
            Return ResourceManager.GetString("_LargeContactsList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Layout1() As String
        Get
            Return ResourceManager.GetString("_Layout1", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Layout2() As String
        Get
            Return ResourceManager.GetString("_Layout2", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Layout3() As String
        Get
            Return ResourceManager.GetString("_Layout3", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LayoutList() As String
        Get
            Return ResourceManager.GetString("_LayoutList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Location() As String
        Get
            Return ResourceManager.GetString("_Location", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LongestWaiting() As String
        Get
            Return ResourceManager.GetString("_LongestWaiting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LookupURL() As String
        Get
            Return ResourceManager.GetString("_LookupURL", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Lync() As String
        Get
            Return ResourceManager.GetString("_Lync", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _LyncWebServiceshostName() As String
        Get
            Return ResourceManager.GetString("_LyncWebServiceshostName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Manager() As String
        Get
            Return ResourceManager.GetString("_Manager", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ManagersOfManager() As String
        Get
            Return ResourceManager.GetString("_ManagersOfManager", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MediumContacts() As String
        Get
            Return ResourceManager.GetString("_MediumContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MediumContactsList() As String
        Get
            Return ResourceManager.GetString("_MediumContactsList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MeetNow() As String
        Get
            Return ResourceManager.GetString("_MeetNow", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MergeWithCurrentCall() As String
        Get
            Return ResourceManager.GetString("_MergeWithCurrentCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Message_CantOpenOutlookCalendar() As String
        Get
            Return ResourceManager.GetString("_Message_CantOpenOutlookCalendar", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Message_LyncNotRegisteredAlertMessage() As String
        Get
            Return ResourceManager.GetString("_Message_LyncNotRegisteredAlertMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Message_NoCurrentCall() As String
        Get
            Return ResourceManager.GetString("_Message_NoCurrentCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MicrosoftLync() As String
        Get
            Return ResourceManager.GetString("_MicrosoftLync", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MinimizeOnZeroCalls() As String
        Get
            Return ResourceManager.GetString("_MinimizeOnZeroCalls", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MissedCall() As String
        Get
            Return ResourceManager.GetString("_MissedCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Mobile() As String
        Get
            Return ResourceManager.GetString("_Mobile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MoreOptions() As String
        Get
            Return ResourceManager.GetString("_MoreOptions", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MoveContactTo() As String
        Get
            Return ResourceManager.GetString("_MoveContactTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _MSTeams_AlternateUserName() As String
        Get
            Return ResourceManager.GetString("_MSTeams_AlternateUserName", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Mute() As String
        Get
            Return ResourceManager.GetString("_Mute", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Name() As String
        Get
            Return ResourceManager.GetString("_Name", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _NoCallRecordSelected() As String
        Get
            Return ResourceManager.GetString("_NoCallRecordSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _NoContactSelected() As String
        Get
            Return ResourceManager.GetString("_NoContactSelected", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Off() As String
        Get
            Return ResourceManager.GetString("_Off", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Office() As String
        Get
            Return ResourceManager.GetString("_Office", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OK() As String
        Get
            Return ResourceManager.GetString("_OK", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OneClickTransfer() As String
        Get
            Return ResourceManager.GetString("_OneClickTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OnHold() As String
        Get
            Return ResourceManager.GetString("_OnHold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Open() As String
        Get
            Return ResourceManager.GetString("_Open", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenCalendar() As String
        Get
            Return ResourceManager.GetString("_OpenCalendar", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenContactDetails() As String
        Get
            Return ResourceManager.GetString("_OpenContactDetails", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenCSVContactsTemplate() As String
        Get
            Return ResourceManager.GetString("_OpenCSVContactsTemplate", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenFolder_AllContacts() As String
        Get
            Return ResourceManager.GetString("_OpenFolder_AllContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenFolder_CDR() As String
        Get
            Return ResourceManager.GetString("_OpenFolder_CDR", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenFolder_CurrentUserContacts() As String
        Get
            Return ResourceManager.GetString("_OpenFolder_CurrentUserContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenFolder_CurrentUserRecordings() As String
        Get
            Return ResourceManager.GetString("_OpenFolder_CurrentUserRecordings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _OpenFolder_LogFiles() As String
        Get
            Return ResourceManager.GetString("_OpenFolder_LogFiles", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Other() As String
        Get
            Return ResourceManager.GetString("_Other", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Park() As String
        Get
            Return ResourceManager.GetString("_Park", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkedFor() As String
        Get
            Return ResourceManager.GetString("_ParkedFor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkFor() As String
        Get
            Return ResourceManager.GetString("_ParkFor", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkForGroup() As String
        Get
            Return ResourceManager.GetString("_ParkForGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkForIndividual() As String
        Get
            Return ResourceManager.GetString("_ParkForIndividual", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkForMessage() As String
        Get
            Return ResourceManager.GetString("_ParkForMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ParkForSubject() As String
        Get
            Return ResourceManager.GetString("_ParkForSubject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Partner() As String
        Get
            Return ResourceManager.GetString("_Partner", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PartnerImplement() As String
        Get
            Return ResourceManager.GetString("_PartnerImplement", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Paste() As String
        Get
            Return ResourceManager.GetString("_Paste", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PhoneCall() As String
        Get
            Return ResourceManager.GetString("_PhoneCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PhoneNumberPattern() As String
        Get
            Return ResourceManager.GetString("_PhoneNumberPattern", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PhoneNumberTranslation() As String
        Get
            Return ResourceManager.GetString("_PhoneNumberTranslation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PlayClickSound() As String
        Get
            Return ResourceManager.GetString("_PlayClickSound", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PleaseEnterContactInfo() As String
        Get
            Return ResourceManager.GetString("_PleaseEnterContactInfo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PopOutContactDetails() As String
        Get
            Return ResourceManager.GetString("_PopOutContactDetails", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PopOutContactGroup() As String
        Get
            Return ResourceManager.GetString("_PopOutContactGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_Available() As String
        Get
            Return ResourceManager.GetString("_Presence_Available", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_Away() As String
        Get
            Return ResourceManager.GetString("_Presence_Away", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_BeRightBack() As String
        Get
            Return ResourceManager.GetString("_Presence_BeRightBack", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_Busy() As String
        Get
            Return ResourceManager.GetString("_Presence_Busy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_DoNotDisturb() As String
        Get
            Return ResourceManager.GetString("_Presence_DoNotDisturb", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_Offline() As String
        Get
            Return ResourceManager.GetString("_Presence_Offline", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Presence_Reset() As String
        Get
            Return ResourceManager.GetString("_Presence_Reset", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PreviousTransferFailed() As String
        Get
            Return ResourceManager.GetString("_PreviousTransferFailed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PrintHotkeyCheatSheet() As String
        Get
            Return ResourceManager.GetString("_PrintHotkeyCheatSheet", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PrivateCall() As String
        Get
            Return ResourceManager.GetString("_PrivateCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _PromptForAdminConsent() As String
        Get
            Return ResourceManager.GetString("_PromptForAdminConsent", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Action() As String
        Get
            Return ResourceManager.GetString("_QASM_Action", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_AddShortcut() As String
        Get
            Return ResourceManager.GetString("_QASM_AddShortcut", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_CallContact_DTMF() As String
        Get
            Return ResourceManager.GetString("_QASM_CallContact_DTMF", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_CallContact_SipTelToCall() As String
        Get
            Return ResourceManager.GetString("_QASM_CallContact_SipTelToCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ChangeCallForwarding_CustomDestination() As String
        Get
            Return ResourceManager.GetString("_QASM_ChangeCallForwarding_CustomDestination", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ChangeCallForwarding_ForwardingType() As String
        Get
            Return ResourceManager.GetString("_QASM_ChangeCallForwarding_ForwardingType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ChangePresence_Presence() As String
        Get
            Return ResourceManager.GetString("_QASM_ChangePresence_Presence", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ExecuteURLorEXE_Arguments() As String
        Get
            Return ResourceManager.GetString("_QASM_ExecuteURLorEXE_Arguments", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ExecuteURLorEXE_URLorEXE() As String
        Get
            Return ResourceManager.GetString("_QASM_ExecuteURLorEXE_URLorEXE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ExportShortcuts() As String
        Get
            Return ResourceManager.GetString("_QASM_ExportShortcuts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_GroupVoicemail_DTMF() As String
        Get
            Return ResourceManager.GetString("_QASM_GroupVoicemail_DTMF", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_GroupVoicemail_Extension() As String
        Get
            Return ResourceManager.GetString("_QASM_GroupVoicemail_Extension", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_GroupVoicemail_GroupVoicemailAddress() As String
        Get
            Return ResourceManager.GetString("_QASM_GroupVoicemail_GroupVoicemailAddress", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_GroupVoicemail_PIN() As String
        Get
            Return ResourceManager.GetString("_QASM_GroupVoicemail_PIN", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_GroupVoicemail_SubscriberAccessNumOrSip() As String
        Get
            Return ResourceManager.GetString("_QASM_GroupVoicemail_SubscriberAccessNumOrSip", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_ImportShortcuts() As String
        Get
            Return ResourceManager.GetString("_QASM_ImportShortcuts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_RawXML() As String
        Get
            Return ResourceManager.GetString("_QASM_RawXML", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_RemoveShortcut() As String
        Get
            Return ResourceManager.GetString("_QASM_RemoveShortcut", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_SavedConversation_FirstMessage() As String
        Get
            Return ResourceManager.GetString("_QASM_SavedConversation_FirstMessage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_SavedConversation_ParticipantList() As String
        Get
            Return ResourceManager.GetString("_QASM_SavedConversation_ParticipantList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_SavedConversation_Subject() As String
        Get
            Return ResourceManager.GetString("_QASM_SavedConversation_Subject", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_SavedSearch_SearchString() As String
        Get
            Return ResourceManager.GetString("_QASM_SavedSearch_SearchString", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Shortcut() As String
        Get
            Return ResourceManager.GetString("_QASM_Shortcut", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Shortcut_Description() As String
        Get
            Return ResourceManager.GetString("_QASM_Shortcut_Description", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Shortcut_Hotkey() As String
        Get
            Return ResourceManager.GetString("_QASM_Shortcut_Hotkey", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Shortcut_Icon() As String
        Get
            Return ResourceManager.GetString("_QASM_Shortcut_Icon", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QASM_Shortcut_Name() As String
        Get
            Return ResourceManager.GetString("_QASM_Shortcut_Name", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _QualityCheckTestCall() As String
        Get
            Return ResourceManager.GetString("_QualityCheckTestCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording() As String
        Get
            Return ResourceManager.GetString("_Recording", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_DeviceSelection_Automatic() As String
        Get
            Return ResourceManager.GetString("_Recording_DeviceSelection_Automatic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_EnableMP3Encoding() As String
        Get
            Return ResourceManager.GetString("_Recording_EnableMP3Encoding", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_Filename() As String
        Get
            Return ResourceManager.GetString("_Recording_Filename", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_FolderPath() As String
        Get
            Return ResourceManager.GetString("_Recording_FolderPath", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_MicSelection() As String
        Get
            Return ResourceManager.GetString("_Recording_MicSelection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_RecordingMode() As String
        Get
            Return ResourceManager.GetString("_Recording_RecordingMode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Recording_SpeakerSelection() As String
        Get
            Return ResourceManager.GetString("_Recording_SpeakerSelection", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingInfo_Play() As String
        Get
            Return ResourceManager.GetString("_RecordingInfo_Play", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingMode_NotAllowed() As String
        Get
            Return ResourceManager.GetString("_RecordingMode_NotAllowed", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingMode_OnDemand() As String
        Get
            Return ResourceManager.GetString("_RecordingMode_OnDemand", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingMode_RecordAllCanStop() As String
        Get
            Return ResourceManager.GetString("_RecordingMode_RecordAllCanStop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingMode_RecordAllNoStop() As String
        Get
            Return ResourceManager.GetString("_RecordingMode_RecordAllNoStop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RecordingSettings() As String
        Get
            Return ResourceManager.GetString("_RecordingSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Redial() As String
        Get
            Return ResourceManager.GetString("_Redial", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RefreshPresence() As String
        Get
            Return ResourceManager.GetString("_RefreshPresence", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Registered() As String
        Get
            Return ResourceManager.GetString("_Registered", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RemoveFromContactsList() As String
        Get
            Return ResourceManager.GetString("_RemoveFromContactsList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RemoveFromFavorites() As String
        Get
            Return ResourceManager.GetString("_RemoveFromFavorites", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RemoveFromGroup() As String
        Get
            Return ResourceManager.GetString("_RemoveFromGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RenameGroup() As String
        Get
            Return ResourceManager.GetString("_RenameGroup", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ResetHotkey() As String
        Get
            Return ResourceManager.GetString("_ResetHotkey", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ResponseGroupSettings() As String
        Get
            Return ResourceManager.GetString("_ResponseGroupSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RetrieveHold() As String
        Get
            Return ResourceManager.GetString("_RetrieveHold", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RevertToMyselfAfterCall() As String
        Get
            Return ResourceManager.GetString("_RevertToMyselfAfterCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGS_SignIn() As String
        Get
            Return ResourceManager.GetString("_RGS_SignIn", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGS_SignOut() As String
        Get
            Return ResourceManager.GetString("_RGS_SignOut", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGSEdit() As String
        Get
            Return ResourceManager.GetString("_RGSEdit", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGSNameTest() As String
        Get
            Return ResourceManager.GetString("_RGSNameTest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGSSignInAll() As String
        Get
            Return ResourceManager.GetString("_RGSSignInAll", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _RGSSignOutAll() As String
        Get
            Return ResourceManager.GetString("_RGSSignOutAll", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Ringing() As String
        Get
            Return ResourceManager.GetString("_Ringing", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SafeTransfer() As String
        Get
            Return ResourceManager.GetString("_SafeTransfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SafeTransferExplain() As String
        Get
            Return ResourceManager.GetString("_SafeTransferExplain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SavedSearches() As String
        Get
            Return ResourceManager.GetString("_SavedSearches", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_EWSAddressBookID() As String
        Get
            Return ResourceManager.GetString("_Search_EWSAddressBookID", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_EWSPersonalContactsFolderList() As String
        Get
            Return ResourceManager.GetString("_Search_EWSPersonalContactsFolderList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_EWSPublicFolderList() As String
        Get
            Return ResourceManager.GetString("_Search_EWSPublicFolderList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_NetworkContactsLocation() As String
        Get
            Return ResourceManager.GetString("_Search_NetworkContactsLocation", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_NumberOfRecordsToReturn() As String
        Get
            Return ResourceManager.GetString("_Search_NumberOfRecordsToReturn", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_SearchPrefilter() As String
        Get
            Return ResourceManager.GetString("_Search_SearchPrefilter", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Search_SearchType() As String
        Get
            Return ResourceManager.GetString("_Search_SearchType", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchBoxSendsDTMF() As String
        Get
            Return ResourceManager.GetString("_SearchBoxSendsDTMF", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchResultIncomplete() As String
        Get
            Return ResourceManager.GetString("_SearchResultIncomplete", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchSettings() As String
        Get
            Return ResourceManager.GetString("_SearchSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchSource_CSVTextFileImport() As String
        Get
            Return ResourceManager.GetString("_SearchSource_CSVTextFileImport", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchSource_EWSAddressBookDownload() As String
        Get
            Return ResourceManager.GetString("_SearchSource_EWSAddressBookDownload", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchSource_EWSPersonalContactDownload() As String
        Get
            Return ResourceManager.GetString("_SearchSource_EWSPersonalContactDownload", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchSource_EWSPublicFolderDownload() As String
        Get
            Return ResourceManager.GetString("_SearchSource_EWSPublicFolderDownload", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchStatus_NoResult() As String
        Get
            Return ResourceManager.GetString("_SearchStatus_NoResult", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchStatus_NoTotal() As String
        Get
            Return ResourceManager.GetString("_SearchStatus_NoTotal", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchStatus_Searching() As String
        Get
            Return ResourceManager.GetString("_SearchStatus_Searching", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchStatus_SingleResult() As String
        Get
            Return ResourceManager.GetString("_SearchStatus_SingleResult", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SearchStatus_WithTotal() As String
        Get
            Return ResourceManager.GetString("_SearchStatus_WithTotal", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SelectDial() As String
        Get
            Return ResourceManager.GetString("_SelectDial", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SelectRecordingsFolder() As String
        Get
            Return ResourceManager.GetString("_SelectRecordingsFolder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SelfImplement() As String
        Get
            Return ResourceManager.GetString("_SelfImplement", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Send() As String
        Get
            Return ResourceManager.GetString("_Send", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SendEmail() As String
        Get
            Return ResourceManager.GetString("_SendEmail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SendEmaillCallBackReminder() As String
        Get
            Return ResourceManager.GetString("_SendEmaillCallBackReminder", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SetAlternateEWSCredentials() As String
        Get
            Return ResourceManager.GetString("_SetAlternateEWSCredentials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SetAlternateUCWACredentials() As String
        Get
            Return ResourceManager.GetString("_SetAlternateUCWACredentials", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Settings() As String
        Get
            Return ResourceManager.GetString("_Settings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SharesSameManager() As String
        Get
            Return ResourceManager.GetString("_SharesSameManager", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ShortcutKeys() As String
        Get
            Return ResourceManager.GetString("_ShortcutKeys", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ShowCallerInformationPanel() As String
        Get
            Return ResourceManager.GetString("_ShowCallerInformationPanel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ShowContactTooltip() As String
        Get
            Return ResourceManager.GetString("_ShowContactTooltip", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SignInAllRGSWorkflows() As String
        Get
            Return ResourceManager.GetString("_SignInAllRGSWorkflows", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SignOutAllRGSWorkflows() As String
        Get
            Return ResourceManager.GetString("_SignOutAllRGSWorkflows", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SipAddress() As String
        Get
            Return ResourceManager.GetString("_SipAddress", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SipDomain() As String
        Get
            Return ResourceManager.GetString("_SipDomain", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SkypeforBusiness() As String
        Get
            Return ResourceManager.GetString("_SkypeforBusiness", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SmallContacts() As String
        Get
            Return ResourceManager.GetString("_SmallContacts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SmallContactsList() As String
        Get
            Return ResourceManager.GetString("_SmallContactsList", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Smart() As String
        Get
            Return ResourceManager.GetString("_Smart", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StartAConferenceCall() As String
        Get
            Return ResourceManager.GetString("_StartAConferenceCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StartRecording() As String
        Get
            Return ResourceManager.GetString("_StartRecording", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StartStopRecording() As String
        Get
            Return ResourceManager.GetString("_StartStopRecording", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StartStopVideo() As String
        Get
            Return ResourceManager.GetString("_StartStopVideo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StartVideo() As String
        Get
            Return ResourceManager.GetString("_StartVideo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _StopRecording() As String
        Get
            Return ResourceManager.GetString("_StopRecording", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SuppressCallToast() As String
        Get
            Return ResourceManager.GetString("_SuppressCallToast", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SuppressCallWindow() As String
        Get
            Return ResourceManager.GetString("_SuppressCallWindow", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SuppressInactiveCallWindows() As String
        Get
            Return ResourceManager.GetString("_SuppressInactiveCallWindows", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _SystemStatus() As String
        Get
            Return ResourceManager.GetString("_SystemStatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TagForStatusChangeAlerts() As String
        Get
            Return ResourceManager.GetString("_TagForStatusChangeAlerts", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TestCallPop() As String
        Get
            Return ResourceManager.GetString("_TestCallPop", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TestPhoneNumber() As String
        Get
            Return ResourceManager.GetString("_TestPhoneNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TimelineReport() As String
        Get
            Return ResourceManager.GetString("_TimelineReport", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Title() As String
        Get
            Return ResourceManager.GetString("_Title", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TooManyUniqueItems() As String
        Get
            Return ResourceManager.GetString("_TooManyUniqueItems", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Transfer() As String
        Get
            Return ResourceManager.GetString("_Transfer", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TransferMode() As String
        Get
            Return ResourceManager.GetString("_TransferMode", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TransferredBy() As String
        Get
            Return ResourceManager.GetString("_TransferredBy", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TransferSettings() As String
        Get
            Return ResourceManager.GetString("_TransferSettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TransferTo() As String
        Get
            Return ResourceManager.GetString("_TransferTo", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TransferToCurrentCall() As String
        Get
            Return ResourceManager.GetString("_TransferToCurrentCall", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _TranslatedPhoneNumber() As String
        Get
            Return ResourceManager.GetString("_TranslatedPhoneNumber", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UCWA_AlternateSipAddress() As String
        Get
            Return ResourceManager.GetString("_UCWA_AlternateSipAddress", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UCWAConnectionStatus() As String
        Get
            Return ResourceManager.GetString("_UCWAConnectionStatus", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UCWASettings() As String
        Get
            Return ResourceManager.GetString("_UCWASettings", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UISkin() As String
        Get
            Return ResourceManager.GetString("_UISkin", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UpdateApplication() As String
        Get
            Return ResourceManager.GetString("_UpdateApplication", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _UserControlled() As String
        Get
            Return ResourceManager.GetString("_UserControlled", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Version() As String
        Get
            Return ResourceManager.GetString("_Version", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ViewContactDetailsPanel() As String
        Get
            Return ResourceManager.GetString("_ViewContactDetailsPanel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ViewRGSPanel() As String
        Get
            Return ResourceManager.GetString("_ViewRGSPanel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _ViewSearchFilterPanel() As String
        Get
            Return ResourceManager.GetString("_ViewSearchFilterPanel", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Voicemail() As String
        Get
            Return ResourceManager.GetString("_Voicemail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _WhatsHappeningToday() As String
        Get
            Return ResourceManager.GetString("_WhatsHappeningToday", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _WindowLayout() As String
        Get
            Return ResourceManager.GetString("_WindowLayout", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _WindowPopout() As String
        Get
            Return ResourceManager.GetString("_WindowPopout", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property _Work() As String
        Get
            Return ResourceManager.GetString("_Work", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallerInfoSourceEnum_Dynamics365CRM() As String
        Get
            Return ResourceManager.GetString("CallerInfoSourceEnum_Dynamics365CRM", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallerInfoSourceEnum_Webpage() As String
        Get
            Return ResourceManager.GetString("CallerInfoSourceEnum_Webpage", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallHandleMethodsAvailability_Full() As String
        Get
            Return ResourceManager.GetString("CallHandleMethodsAvailability_Full", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallHandleMethodsAvailability_Minimized() As String
        Get
            Return ResourceManager.GetString("CallHandleMethodsAvailability_Minimized", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallToastStyleEnum_List() As String
        Get
            Return ResourceManager.GetString("CallToastStyleEnum_List", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property CallToastStyleEnum_Tile() As String
        Get
            Return ResourceManager.GetString("CallToastStyleEnum_Tile", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Active() As String
        Get
            Return ResourceManager.GetString("ConversationState_Active", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Calling() As String
        Get
            Return ResourceManager.GetString("ConversationState_Calling", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Inactive() As String
        Get
            Return ResourceManager.GetString("ConversationState_Inactive", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Invalid() As String
        Get
            Return ResourceManager.GetString("ConversationState_Invalid", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Parked() As String
        Get
            Return ResourceManager.GetString("ConversationState_Parked", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ConversationState_Terminated() As String
        Get
            Return ResourceManager.GetString("ConversationState_Terminated", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property EWSAuthenticationMethod_Auto() As String
        Get
            Return ResourceManager.GetString("EWSAuthenticationMethod_Auto", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property EWSAuthenticationMethod_Basic() As String
        Get
            Return ResourceManager.GetString("EWSAuthenticationMethod_Basic", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property EWSAuthenticationMethod_OAuth() As String
        Get
            Return ResourceManager.GetString("EWSAuthenticationMethod_OAuth", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property GroupContactLayout_Dropdown() As String
        Get
            Return ResourceManager.GetString("GroupContactLayout_Dropdown", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property GroupContactLayout_Horizontal() As String
        Get
            Return ResourceManager.GetString("GroupContactLayout_Horizontal", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property GroupContactLayout_Vertical() As String
        Get
            Return ResourceManager.GetString("GroupContactLayout_Vertical", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IMConsultStates_Accepted() As String
        Get
            Return ResourceManager.GetString("IMConsultStates_Accepted", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IMConsultStates_Denied() As String
        Get
            Return ResourceManager.GetString("IMConsultStates_Denied", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IMConsultStates_Timeout() As String
        Get
            Return ResourceManager.GetString("IMConsultStates_Timeout", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IMConsultStates_Voicemail() As String
        Get
            Return ResourceManager.GetString("IMConsultStates_Voicemail", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IMConsultStates_Waiting() As String
        Get
            Return ResourceManager.GetString("IMConsultStates_Waiting", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UISkinOptions_Lync2013() As String
        Get
            Return ResourceManager.GetString("UISkinOptions_Lync2013", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UISkinOptions_SkypeForBusiness2015() As String
        Get
            Return ResourceManager.GetString("UISkinOptions_SkypeForBusiness2015", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UISkinOptions_SkypeForBusiness2016() As String
        Get
            Return ResourceManager.GetString("UISkinOptions_SkypeForBusiness2016", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UISkinOptions_TeamsV1() As String
        Get
            Return ResourceManager.GetString("UISkinOptions_TeamsV1", resourceCulture)
        End Get
    End Property
End Class
