Imports System.Windows
Imports System.Globalization
Imports System.Data.OleDb
Imports AttendantPro.LyncObj
Imports Infralution.Localization.Wpf
Imports System.Windows.Threading
Imports System.Xml.XPath
Imports System.Net.Mail
Imports System.Deployment.Application
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports CredentialManagement
Imports Microsoft.Win32
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.ComponentModel
Imports System.Timers
Imports Polly

Namespace My
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0"),
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private GPORegKey As String = String.Format("Software\Policies\DradaTix\{0}", "AttendantPro")
    Private HKCU_GPORegKey As String = String.Format("HKEY_CURRENT_USER\{0}", GPORegKey)
    Private HKLM_GPORegKey As String = String.Format("HKEY_LOCAL_MACHINE\{0}", GPORegKey)

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property BaseLookupURL() As String
        Get
            Return CType(GetUserSetting("BaseLookupURL"), String)
        End Get
        Set
            SetUserSetting("BaseLookupURL", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property DefaultLanguage() As String
        Get
            Dim foo = CType(GetUserSetting("DefaultLanguage"), String)

            If String.IsNullOrWhiteSpace(foo) Then
                Return CultureManager.UICulture.Name
            Else
                Return foo
            End If
        End Get
        Set(ByVal value As String)
            SetUserSetting("DefaultLanguage", value)
            CultureManager.UICulture = New CultureInfo(value)
            CultureInfo.DefaultThreadCurrentCulture = CultureManager.UICulture
            CultureInfo.DefaultThreadCurrentUICulture = CultureManager.UICulture

        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property AuthorizationKey() As String
        Get
            Return CType(GetUserSetting("AuthorizationKey"), String)
        End Get
        Set
            SetUserSetting("AuthorizationKey", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property AuthKey_CallControlsPro() As String
        Get
            Return CType(GetUserSetting("AuthKey_CallControlsPro"), String)
        End Get
        Set(value As String)
            SetUserSetting("AuthKey_CallControlsPro", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property AuthKey_CallRecordingPro() As String
        Get
            Return CType(GetUserSetting("AuthKey_CallRecordingPro"), String)
        End Get
        Set(value As String)
            SetUserSetting("AuthKey_CallRecordingPro", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("^\+(.*)$")>
    Public Property PhoneNumberPattern() As String
        Get
            Return CType(GetUserSetting("PhoneNumberPattern"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("PhoneNumberPattern", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("$1")>
    Public Property PhoneNumberTranslation() As String
        Get
            Return CType(GetUserSetting("PhoneNumberTranslation"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("PhoneNumberTranslation", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property PhoneNumberTest() As String
        Get
            Return CType(GetUserSetting("PhoneNumberTest"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("PhoneNumberTest", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property DisplayNameTest() As String
        Get
            Return CType(GetUserSetting("DisplayNameTest"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("DisplayNameTest", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property RGSNameTest() As String
        Get
            Return CType(GetUserSetting("RGSNameTest"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("RGSNameTest", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("http://www.dradatix.com/download/Manual-{0}.pdf")>
    Public Property HelpPath As String
        Get
            Return CStr(GetUserSetting("HelpPath"))
        End Get
        Set
            SetUserSetting("HelpPath", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property DefaultContactGroup As String
        Get
            Return CStr(GetUserSetting("DefaultContactGroup"))
        End Get
        Set
            SetUserSetting("DefaultContactGroup", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("None")>
    Public Property OneClickTransferType() As String
        Get
            Return CType(GetUserSetting("OneClickTransferType"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("OneClickTransferType", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F6")>
    Public Property HotkeyAnswer() As String
        Get
            Return CType(GetUserSetting("HotkeyAnswer"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyAnswer", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyAnswer_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyAnswer_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyAnswer_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F7")>
    Public Property HotkeyHold() As String
        Get
            Return CType(GetUserSetting("HotkeyHold"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyHold", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyHold_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyHold_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyHold_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F11")>
    Public Property HotkeyPark() As String
        Get
            Return CType(GetUserSetting("HotkeyPark"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyPark", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyPark_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyPark_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyPark_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F8")>
    Public Property HotkeyRetrieve() As String
        Get
            Return CType(GetUserSetting("HotkeyRetrieve"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyRetrieve", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyRetrieve_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyRetrieve_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyRetrieve_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F10")>
    Public Property HotkeyDisconnect() As String
        Get
            Return CType(GetUserSetting("HotkeyDisconnect"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyDisconnect", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyDisconnect_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyDisconnect_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyDisconnect_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyGrabFocus() As String
        Get
            Return CType(GetUserSetting("HotkeyGrabFocus"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyGrabFocus", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyGrabFocus_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyGrabFocus_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyGrabFocus_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F9")>
    Public Property HotkeyTransferBlind() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferBlind"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferBlind", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeyTransferBlind_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferBlind_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferBlind_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyTransferSafe() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferSafe"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferSafe", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyTransferSafe_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferSafe_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferSafe_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyTransferConsult() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferConsult"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferConsult", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyTransferConsult_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferConsult_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferConsult_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyTransferIMConsult() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferIMConsult"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferIMConsult", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyTransferIMConsult_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferIMConsult_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferIMConsult_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyTransferAddPerson() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferAddPerson"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferAddPerson", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyTransferAddPerson_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferAddPerson_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferAddPerson_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyTransferParkForIndividual() As String
        Get
            Return CType(GetUserSetting("HotkeyTransferParkForIndividual"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyTransferParkForIndividual", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyTransferParkForIndividual_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyTransferParkForIndividual_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyTransferParkForIndividual_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("F2")>
    Public Property HotkeySelectDial() As String
        Get
            Return CType(GetUserSetting("HotkeySelectDial"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeySelectDial", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property HotkeySelectDial_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeySelectDial_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeySelectDial_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyStartStopRecording() As String
        Get
            Return CType(GetUserSetting("HotkeyStartStopRecording"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyStartStopRecording", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyStartStopRecording_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyStartStopRecording_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyStartStopRecording_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyRGSSignInAll() As String
        Get
            Return CType(GetUserSetting("HotkeyRGSSignInAll"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyRGSSignInAll", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyRGSSignInAll_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyRGSSignInAll_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyRGSSignInAll_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property HotkeyRGSSignOutAll() As String
        Get
            Return CType(GetUserSetting("HotkeyRGSSignOutAll"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyRGSSignOutAll", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyRGSSignOutAll_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyRGSSignOutAll_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyRGSSignOutAll_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("Control + D1")>
    Public Property HotkeyPanelPerson() As String
        Get
            Return CType(GetUserSetting("HotkeyPanelPerson"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyPanelPerson", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyPanelPerson_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyPanelPerson_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyPanelPerson_IsGlobal", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("Control + D2")>
    Public Property HotkeyPanelConversationHistory() As String
        Get
            Return CType(GetUserSetting("HotkeyPanelConversationHistory"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("HotkeyPanelConversationHistory", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HotkeyPanelConversationHistory_IsGlobal() As Boolean
        Get
            Return CBool(GetUserSetting("HotkeyPanelConversationHistory_IsGlobal"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HotkeyPanelConversationHistory_IsGlobal", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property HoldOnBeginTransfer() As Boolean
        Get
            Return GetTransferHoldSettings(TransferWorkflow.HoldOnBeginTransfer)
        End Get
        Set(ByVal value As Boolean)
            SetTransferHoldSettings(TransferWorkflow.HoldOnBeginTransfer, value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property ClearTransferModeOnHold() As Boolean
        Get
            Return GetTransferHoldSettings(TransferWorkflow.ClearTransferModeOnHold)
        End Get
        Set(ByVal value As Boolean)
            SetTransferHoldSettings(TransferWorkflow.ClearTransferModeOnHold, value)
        End Set
    End Property

    Private Function GetTransferHoldSettings(settingtype As TransferWorkflow) As Boolean
        Dim clearonhold As Boolean = CBool(GetUserSetting("ClearTransferModeOnHold"))
        Dim holdonstart As Boolean = CBool(GetUserSetting("HoldOnBeginTransfer"))

        Select Case settingtype
            Case TransferWorkflow.ClearTransferModeOnHold
                Return clearonhold And holdonstart OrElse clearonhold
            Case TransferWorkflow.HoldOnBeginTransfer
                Return clearonhold And holdonstart Xor holdonstart
            Case Else
                Return False
        End Select
    End Function

    Private Sub SetTransferHoldSettings(settingtype As TransferWorkflow, value As Boolean)
        Dim clearonhold As Boolean = CBool(GetUserSetting("ClearTransferModeOnHold"))
        Dim holdonstart As Boolean = CBool(GetUserSetting("HoldOnBeginTransfer"))

        Select Case settingtype
            Case TransferWorkflow.ClearTransferModeOnHold
                SetUserSetting("ClearTransferModeOnHold", value)
                If value AndAlso holdonstart Then SetUserSetting("HoldOnBeginTransfer", False)

            Case TransferWorkflow.HoldOnBeginTransfer
                SetUserSetting("HoldOnBeginTransfer", value)
                If value AndAlso clearonhold Then SetUserSetting("ClearTransferModeOnHold", False)
        End Select

    End Sub

    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property FocusOnIncomingCall() As Boolean
        Get
            Return CBool(GetUserSetting("FocusOnIncomingCall"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("FocusOnIncomingCall", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property RevertToMyselfAfterCall() As Boolean
        Get
            Return CBool(GetUserSetting("RevertToMyselfAfterCall"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("RevertToMyselfAfterCall", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Smart")>
    Public Property ContactDoubleClickAction() As String
        Get
            Return CType(GetUserSetting("ContactDoubleClickAction"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("ContactDoubleClickAction", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("MediumList")>
    Public Property DefaultContactLayout() As String
        Get
            Return CType(GetUserSetting("DefaultContactLayout"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("DefaultContactLayout", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Vertical")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property DefaultGroupLayout() As GroupContactLayout
        Get
            Return CType(GetUserSetting("DefaultGroupLayout"), GroupContactLayout)
        End Get
        Set(ByVal value As GroupContactLayout)
            SetUserSetting("DefaultGroupLayout", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property PlayClickSound() As Boolean
        Get
            Return CBool(GetUserSetting("PlayClickSound"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("PlayClickSound", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property SuppressCallWindow() As Boolean
        Get
            Return CBool(GetUserSetting("SuppressCallWindow"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SuppressCallWindow", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property SuppressCallToast() As Boolean
        Get
            Return CBool(GetUserSetting("SuppressCallToast"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SuppressCallToast", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property SuppressInactiveCallWindows() As Boolean
        Get
            Return CBool(GetUserSetting("SuppressInactiveCallWindows"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SuppressInactiveCallWindows", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property SearchBoxSendsDTMF() As Boolean
        Get
            Return CBool(GetUserSetting("SearchBoxSendsDTMF"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SearchBoxSendsDTMF", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("S4B 2016")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property UISkin() As UISkinOptions
        Get
            Return CType(GetUserSetting("UISkin"), UISkinOptions)
        End Get
        Set(ByVal value As UISkinOptions)
            SetUserSetting("UISkin", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    Public Property EnableTouchUI() As Boolean
        Get
            Return CBool(GetUserSetting("EnableTouchUI"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("EnableTouchUI", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Normal")>
    Public Property AppSizeSet() As AppSizeSetEnum
        Get
            Return CType(GetUserSetting("AppSizeSet"), AppSizeSetEnum)
        End Get
        Set(ByVal value As AppSizeSetEnum)
            SetUserSetting("AppSizeSet", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property CustomContactLayout1() As String
        Get
            Return CType(GetUserSetting("CustomContactLayout1"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CustomContactLayout1", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property CustomContactLayout2() As String
        Get
            Return CType(GetUserSetting("CustomContactLayout2"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CustomContactLayout2", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property CustomContactLayout3() As String
        Get
            Return CType(GetUserSetting("CustomContactLayout3"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CustomContactLayout3", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CustomListContactLayout() As String
        Get
            Return CType(GetUserSetting("CustomListContactLayout"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CustomListContactLayout", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property LyncWebServicesHostName() As String
        Get
            Return CType(GetUserSetting("LyncWebServicesHostName"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("LyncWebServicesHostName", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("call back reminder - please call {callername} @ {callernumber}")>
    Public Property CallbackEmailSubject() As String
        Get
            Return CType(GetUserSetting("CallbackEmailSubject"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CallbackEmailSubject", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Hello {contactname}," & vbCrLf & vbCrLf & "Please call {callername}. They called at {calldate} {calltime} and want you to call them back at {callernumber}" & vbCrLf & vbCrLf & "Thanks, " & vbCrLf & "{myname}")>
    Public Property CallbackEmailBody() As String
        Get
            Return CType(GetUserSetting("CallbackEmailBody"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("CallbackEmailBody", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Parked Call: {callernumber} at {parkorbit}")>
    Public Property ParkForSubject() As String
        Get
            Return CType(GetUserSetting("ParkForSubject"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("ParkForSubject", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("Please pick up park at {parkorbit}")>
    Public Property ParkForMessage() As String
        Get
            Return CType(GetUserSetting("ParkForMessage"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("ParkForMessage", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property AlwaysOnTop As Boolean
        Get
            Return CBool(GetUserSetting("AlwaysOnTop"))
        End Get
        Set
            SetUserSetting("AlwaysOnTop", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property BotSipAddress As String
        Get
            Return CStr(GetUserSetting("BotSipAddress"))
        End Get
        Set
            SetUserSetting("BotSipAddress", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property MaintainSingleInstance() As Boolean
        Get
            Return CBool(GetUserSetting("MaintainSingleInstance"))
        End Get
        Set
            SetUserSetting("MaintainSingleInstance", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("UserControlled")>
    Public Property CallControlWindowVisibility() As CallControlWindowVisibilityEnum
        Get
            Return CType(GetUserSetting("CallControlWindowVisibility"), CallControlWindowVisibilityEnum)
        End Get
        Set
            SetUserSetting("CallControlWindowVisibility", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property AutoStartApp As Boolean
        Get
            Return CBool(GetUserSetting("AutoStartApp"))
        End Get
        Set
            SetUserSetting("AutoStartApp", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("3")>
    Public Property InactiveWindowCloseSeconds As Integer
        Get
            Dim val = CInt(GetUserSetting("InactiveWindowCloseSeconds"))
            If val < 0 Then val = 0

            Return val
        End Get
        Set
            Dim val = value
            If val < 0 Then val = 0

            SetUserSetting("InactiveWindowCloseSeconds", val)
        End Set
    End Property

    <UserScopedSetting>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property RepresentedByColorSettings As String
        Get
            Return CStr(GetUserSetting("RepresentedByColorSettings"))
        End Get
        Set(value As String)
            SetUserSetting("RepresentedByColorSettings", value)
        End Set
    End Property

    <UserScopedSetting>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallerColorSettings As String
        Get
            Return CStr(GetUserSetting("CallerColorSettings"))
        End Get
        Set(value As String)
            SetUserSetting("CallerColorSettings", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property EnableTraceLogging As Boolean
        Get
            Return CBool(GetUserSetting("EnableTraceLogging"))
        End Get
        Set
            SetUserSetting("EnableTraceLogging", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Webpage")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallerInfoSource() As CallerInfoSourceEnum
        Get
            Return CType(GetUserSetting("CallerInfoSource"), CallerInfoSourceEnum)
        End Get
        Set
            SetUserSetting("CallerInfoSource", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("List")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallToastStyle() As CallToastStyleEnum
        Get
            Return CType(GetUserSetting("CallToastStyle"), CallToastStyleEnum)
        End Get
        Set
            SetUserSetting("CallToastStyle", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ShowContactTooltip() As Boolean
        Get
            Return CBool(GetUserSetting("ShowContactTooltip"))
        End Get
        Set
            SetUserSetting("ShowContactTooltip", value)
        End Set
    End Property

    <UserScopedSetting>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property TokenAuthority As String
        Get
            Return CType(GetUserSetting("TokenAuthority"), String)
        End Get
        Set
            SetUserSetting("TokenAuthority", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EnableTeamsGroups As Boolean
        Get
            Return CBool(GetUserSetting("EnableTeamsGroups"))
        End Get
        Set
            SetUserSetting("EnableTeamsGroups", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property MSTeams_AlternateUserName As String
        Get
            Return CStr(GetUserSetting("MSTeams_AlternateUserName"))
        End Get
        Set(value As String)
            SetUserSetting("MSTeams_AlternateUserName", value)
        End Set
    End Property

    Private Function GetConfigurableContactLayoutText(textlinename As String, fallbackstring As String) As String
        Dim tmpsettting As String = Nothing
        tmpsettting = CStr(GetUserSetting(textlinename))

        If Not String.IsNullOrEmpty(tmpsettting) Then
            Return tmpsettting
        Else
            Return fallbackstring
        End If
    End Function

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ConfigurableContactLayout_TextLine1() As String
        Get
            Return GetConfigurableContactLayoutText("ConfigurableContactLayout_TextLine1", "{DisplayName}")
        End Get
        Set(value As String)
            SetUserSetting("ConfigurableContactLayout_TextLine1", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ConfigurableContactLayout_TextLine2() As String
        Get
            Return GetConfigurableContactLayoutText("ConfigurableContactLayout_TextLine2", "{ActivityAndDuration}")
        End Get
        Set(value As String)
            SetUserSetting("ConfigurableContactLayout_TextLine2", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ConfigurableContactLayout_TextLine3() As String
        Get
            Return GetConfigurableContactLayoutText("ConfigurableContactLayout_TextLine3", "{ContactNote}")
        End Get
        Set(value As String)
            SetUserSetting("ConfigurableContactLayout_TextLine3", value)
        End Set
    End Property

    <UserScopedSetting>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ConfigurableContactLayout_ButtonList() As String
        Get
            Return CStr(GetUserSetting("ConfigurableContactLayout_ButtonList"))
        End Get
        Set(value As String)
            SetUserSetting("ConfigurableContactLayout_ButtonList", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableCDR() As Boolean
        Get
            Return CBool(GetUserSetting("EnableCDR"))
        End Get
        Set
            SetUserSetting("EnableCDR", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableCDRKPI_TotalCallsToday() As Boolean
        Get
            Return CBool(GetUserSetting("EnableCDRKPI_TotalCallsToday"))
        End Get
        Set
            SetUserSetting("EnableCDRKPI_TotalCallsToday", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableCDRKPI_AvgTimeToAnswer() As Boolean
        Get
            Return CBool(GetUserSetting("EnableCDRKPI_AvgTimeToAnswer"))
        End Get
        Set
            SetUserSetting("EnableCDRKPI_AvgTimeToAnswer", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableCDRKPI_AvgTimeToTransfer() As Boolean
        Get
            Return CBool(GetUserSetting("EnableCDRKPI_AvgTimeToTransfer"))
        End Get
        Set
            SetUserSetting("EnableCDRKPI_AvgTimeToTransfer", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("http://downloads.dradatix.com/attendantpro/dashboard/dashboard.xlsx")>
    Public Property CDRDashboardDownloadURL() As String
        Get
            Return CStr(GetUserSetting("CDRDashboardDownloadURL"))
        End Get
        Set
            SetUserSetting("CDRDashboardDownloadURL", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallReportingsFolderPath() As String
        Get
            Return CStr(GetUserSetting("CallReportingsFolderPath"))
        End Get
        Set
            SetUserSetting("CallReportingsFolderPath", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("AttendantPro_CallDetails.csv")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallReportingsNetworkFileName() As String
        Get
            Return CStr(GetUserSetting("CallReportingsNetworkFileName"))
        End Get
        Set
            SetUserSetting("CallReportingsNetworkFileName", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableEWSIntegration() As Boolean
        Get
            Return CBool(GetUserSetting("EnableEWSIntegration"))
        End Get
        Set
            SetUserSetting("EnableEWSIntegration", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    <NoSettingsVersionUpgrade()>
    Public Property EWSService_AlternateUserName() As String
        Get
            Return CStr(GetUserSetting("EWSService_AlternateUserName"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("EWSService_AlternateUserName", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    <NoSettingsVersionUpgrade()>
    Public Property EWSService_AlternatePassword() As String
        Get
            Return CStr(GetUserSetting("EWSService_AlternatePassword"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("EWSService_AlternatePassword", value)
        End Set
    End Property


    Public Property EWSService_SecureAlternatePassword As Security.SecureString
        Get
            Return Crypto.DecryptString(EWSService_AlternatePassword)
        End Get
        Set(value As Security.SecureString)
            EWSService_AlternatePassword = Crypto.EncryptString(value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property EWSService_AlternateEmailAddress() As String
        Get
            Return CStr(GetUserSetting("EWSService_AlternateEmailAddress"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("EWSService_AlternateEmailAddress", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWSService_EnableSCPLookup() As Boolean
        Get
            Return CBool(GetUserSetting("EWSService_EnableSCPLookup"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("EWSService_EnableSCPLookup", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property ContactNotesMailbox() As String
        Get
            Return CStr(GetUserSetting("ContactNotesMailbox"))
        End Get
        Set
            SetUserSetting("ContactNotesMailbox", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("100")>
    Public Property EWS_MaxPeopleToReturn() As Integer
        Get
            Return CInt(GetUserSetting("EWS_MaxPeopleToReturn"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_MaxPeopleToReturn", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("1000")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_MaxPersonalContactsToReturn() As Integer
        Get
            Return CInt(GetUserSetting("EWS_MaxPersonalContactsToReturn"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_MaxPersonalContactsToReturn", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("1000")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_MaxPublicFolderContactsToReturn() As Integer
        Get
            Return CInt(GetUserSetting("EWS_MaxPublicFolderContactsToReturn"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_MaxPublicFolderContactsToReturn", value)
        End Set
    End Property


    <UserScopedSetting>
    <DefaultSettingValue("1")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_ContactsDownload_FirstDelaySeconds() As Integer
        Get
            Return CInt(GetUserSetting("EWS_ContactsDownload_FirstDelaySeconds"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_ContactsDownload_FirstDelaySeconds", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("5")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_ContactsDownload_OtherDelaySeconds() As Integer
        Get
            Return CInt(GetUserSetting("EWS_ContactsDownload_OtherDelaySeconds"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_ContactsDownload_OtherDelaySeconds", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("2")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_ContactsDownloadMaxRetryCount() As Integer
        Get
            Return CInt(GetUserSetting("EWS_ContactsDownloadMaxRetryCount"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWS_ContactsDownloadMaxRetryCount", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Person")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWS_GALDownload_PersonaTypes() As String
        Get
            Return CStr(GetUserSetting("EWS_GALDownload_PersonaTypes"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("EWS_GALDownload_PersonaTypes", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("30")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWSCalendar_AvailabilityRetrievalNumberOfDays() As Integer
        Get
            Return GetUserSettingInteger("EWSCalendar_AvailabilityRetrievalNumberOfDays")
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWSCalendar_AvailabilityRetrievalNumberOfDays", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("5")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWSCalendar_AvailabilityRefreshMinutes() As Integer
        Get
            Return Math.Max(GetUserSettingInteger("EWSCalendar_AvailabilityRefreshMinutes"), 1)
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("EWSCalendar_AvailabilityRefreshMinutes", Math.Max(value, 1))
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Automatic")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_AuthenticationMethod() As EWSAuthenticationMethod
        Get
            Return CType(GetUserSetting("EWS_AuthenticationMethod"), EWSAuthenticationMethod)
        End Get
        Set
            SetUserSetting("EWS_AuthenticationMethod", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("https://outlook.office365.com")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWS_DefaultOAuthURL As String
        Get
            Return CStr(GetUserSetting("EWS_DefaultOAuthURL"))
        End Get
        Set
            SetUserSetting("EWS_DefaultOAuthURL", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("outlook.com,office365.com")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWS_RedirectHostsThatSwitchToOAuth As String
        Get
            Return CStr(GetUserSetting("EWS_RedirectHostsThatSwitchToOAuth"))
        End Get
        Set
            SetUserSetting("EWS_RedirectHostsThatSwitchToOAuth", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("EWS_CLIENT_ID_PLACEHOLDER")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWS_ModernAuthClientID As String
        Get
            Return CStr(GetUserSetting("EWS_ModernAuthClientID"))
        End Get
        Set
            SetUserSetting("EWS_ModernAuthClientID", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("https://AttendantProEWS")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property EWS_ModernAuthRedirectURI As String
        Get
            Return CStr(GetUserSetting("EWS_ModernAuthRedirectURI"))
        End Get
        Set
            SetUserSetting("EWS_ModernAuthRedirectURI", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("24")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWSDownloadIntervalInHours As Integer
        Get
            Return CInt(GetUserSetting("EWSDownloadIntervalInHours"))
        End Get
        Set
            SetUserSetting("EWSDownloadIntervalInHours", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property EWSGALLastDownloaded As Date
        Get
            Return CDate(GetUserSetting("EWSGALLastDownloaded"))
        End Get
        Set
            SetUserSetting("EWSGALLastDownloaded", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property EWS_TraceEWSRequests As Boolean
        Get
            Return CBool(GetUserSetting("EWS_TraceEWSRequests"))
        End Get
        Set
            SetUserSetting("EWS_TraceEWSRequests", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EWS_EnforceOAuthTokenUsernameMatch As Boolean
        Get
            Return CBool(GetUserSetting("EWS_EnforceOAuthTokenUsernameMatch"))
        End Get
        Set
            SetUserSetting("EWS_EnforceOAuthTokenUsernameMatch", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("20")>
    Public Property Search_NumberOfRecordsToReturn() As Integer
        Get
            Dim val As Integer = CInt((GetUserSetting("Search_NumberOfRecordsToReturn")))
            If val < 1 Then val = 1

            Return val
        End Get
        Set(ByVal value As Integer)
            Dim val As Integer = value

            If val < 1 Then
                Throw New ArgumentOutOfRangeException("Search_NumberOfRecordsToReturn", "Search Result count must be greater than zero.")
            Else
                SetUserSetting("Search_NumberOfRecordsToReturn", val)
            End If
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Basic")>
    Public Property Search_SearchType() As String
        Get
            Return CType(GetUserSetting("Search_SearchType"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Search_SearchType", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property SearchSource_EWSAddressBookDownload() As Boolean
        Get
            Return CBool(GetUserSetting("SearchSource_EWSAddressBookDownload"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SearchSource_EWSAddressBookDownload", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property SearchSource_EWSPublicFolderDownload() As Boolean
        Get
            Return CBool(GetUserSetting("SearchSource_EWSPublicFolderDownload"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SearchSource_EWSPublicFolderDownload", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property SearchSource_EWSPersonalContactsDownload() As Boolean
        Get
            Return CBool(GetUserSetting("SearchSource_EWSPersonalContactsDownload"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SearchSource_EWSPersonalContactsDownload", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property Search_EWSAddressBookID() As String
        Get
            Return CType(GetUserSetting("Search_EWSAddressBookID"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Search_EWSAddressBookID", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property Search_PublicFolderList() As String()
        Get
            Return CType(GetUserSetting("Search_PublicFolderList"), String())
        End Get
        Set(ByVal value As String())
            SetUserSetting("Search_PublicFolderList", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Search_PersonalContactFolderList() As String()
        Get
            Return CType(GetUserSetting("Search_PersonalContactFolderList"), String())
        End Get
        Set(ByVal value As String())
            SetUserSetting("Search_PersonalContactFolderList", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property Search_PersonalContactFolders_DefaultSelected() As Boolean
        Get
            Return CBool(GetUserSetting("Search_PersonalContactFolders_DefaultSelected"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("Search_PersonalContactFolders_DefaultSelected", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property SearchSource_CSVTextFileImport() As Boolean
        Get
            Return CBool(GetUserSetting("SearchSource_CSVTextFileImport"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("SearchSource_CSVTextFileImport", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property SearchSource_CSVNetworkPath() As String
        Get
            Return CType(GetUserSetting("SearchSource_CSVNetworkPath"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("SearchSource_CSVNetworkPath", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property Search_SearchPrefilter() As String
        Get
            Return CType(GetUserSetting("Search_SearchPrefilter"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Search_SearchPrefilter", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Search_DbSearchFilter() As String()
        Get
            Return CType(GetUserSetting("Search_DbSearchFilter"), String())
        End Get
        Set(ByVal value As String())
            SetUserSetting("Search_DbSearchFilter", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("10000")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Search_DbChunkCount() As Integer
        Get
            Return CInt(GetUserSetting("Search_DbChunkCount"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("Search_DbChunkCount", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("100")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Search_DropdownItemsToDisplay() As Integer
        Get
            Return CInt(GetUserSetting("Search_DropdownItemsToDisplay"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("Search_DropdownItemsToDisplay", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property LoadBlankCustomAttributes As Boolean
        Get
            Return CBool(GetUserSetting("LoadBlankCustomAttributes"))
        End Get
        Set(value As Boolean)
            SetUserSetting("LoadBlankCustomAttributes", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EnableTransferAdviser() As Boolean
        Get
            Return CBool(GetUserSetting("EnableTransferAdviser"))
        End Get
        Set
            SetUserSetting("EnableTransferAdviser", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("3")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property TransferAdvisor_NumberOfMostFrequentTransferorsToReturn() As Integer
        Get
            Return CInt(GetUserSetting("TransferAdvisor_NumberOfMostFrequentTransferorsToReturn"))
        End Get
        Set
            SetUserSetting("TransferAdvisor_NumberOfMostFrequentTransferorsToReturn", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("3")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property TransferAdvisor_NumberOfMostRecentTransferorsToReturn() As Integer
        Get
            Return CInt(GetUserSetting("TransferAdvisor_NumberOfMostRecentTransferorsToReturn"))
        End Get
        Set
            SetUserSetting("TransferAdvisor_NumberOfMostRecentTransferorsToReturn", value)
        End Set
    End Property


    <UserScopedSetting>
    <DefaultSettingValue("15")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property TransferAdvisor_NumberOfRecentTransferorsToSave() As Integer
        Get
            Return CInt(GetUserSetting("TransferAdvisor_NumberOfRecentTransferorsToSave"))
        End Get
        Set
            SetUserSetting("TransferAdvisor_NumberOfRecentTransferorsToSave", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("<fetch mapping='logical' output-format='xml-platform' version='1.0' distinct='false'>
                                          <entity name='account' alias='account' >
                                            <attribute name='name' alias='account.name' />
                                            <attribute name='accountid' alias='account.id' />
                                            <attribute name='description' alias='account.description' />
                                            <attribute name='emailaddress1' alias='account.email1'/>
                                            <attribute name='emailaddress2' alias='account.email2' />
                                            <attribute name='emailaddress3' alias='account.email3' />
                                            <attribute name='description' alias='calltoastinfo1' />
                                            <order descending='false' attribute='name' />
                                            <filter type='and'>
                                              <filter type='or'>
                                                <condition value='{0}' attribute='telephone1' operator='like' />
                                                <condition value='{0}' attribute='telephone2' operator='like' />
                                                <condition value='{0}' attribute='telephone3' operator='like' />
                                                <condition value='{0}' attribute='address1_telephone1' operator='like' />
                                                <condition value='{0}' attribute='emailaddress2' operator='like' />
                                                <condition value='{0}' attribute='emailaddress3' operator='like' />
                                              </filter>
                                            </filter>
                                            <link-entity name='systemuser' to='owninguser' from='systemuserid' alias='owner' link-type='outer' visible='false'>
                                              <attribute name='internalemailaddress' />
                                              <attribute name='fullname' />
                                            </link-entity>
                                            <link-entity name='contact' to='primarycontactid' from='contactid' alias='contact' link-type='outer' visible='false'>
                                              <attribute name='contactid' alias='contact.id' />
                                              <attribute name='telephone1' />
                                              <attribute name='mobilephone' alias='contact.mobile' />
                                              <attribute name='fullname' />
                                              <attribute name='description' />
                                              <attribute name='emailaddress1' alias='contact.email1' />
                                              <attribute name='emailaddress2' alias='contact.email2' />
                                              <attribute name='emailaddress3' alias='contact.email3' />
                                            </link-entity>
                                          </entity>
                                        </fetch>")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property CRM_AccountSearch() As String
        Get
            Return CStr(GetUserSetting("CRM_AccountSearch"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("CRM_AccountSearch", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("<fetch mapping='logical' output-format='xml-platform' version='1.0' distinct='false'>
                                                              <entity name='contact' >
                                                                <attribute name='fullname' alias='contact.fullname'/>
                                                                <attribute name='telephone1' alias='contact.telephone1' />
                                                                <attribute name='contactid' alias='contact.id' />
                                                                <attribute name='mobilephone' alias='contact.mobile' />
                                                                <attribute name='description' alias='contact.description' />
                                                                <attribute name='emailaddress1' alias='contact.email1' />
                                                                <attribute name='emailaddress2' alias='contact.email2' />
                                                                <attribute name='emailaddress3' alias='contact.email3' />
                                                                <attribute name='description' alias='calltoastinfo1' />
                                                                <order descending='false' attribute='fullname' />
                                                                <filter type='or'>
                                                                    <condition value='{0}' attribute='telephone1' operator='like' />
                                                                    <condition value='{0}' attribute='business2' operator='like' />
                                                                    <condition value='{0}' attribute='mobilephone' operator='like' />
                                                                    <condition value='{0}' attribute='address1_telephone1' operator='like' />
                                                                    <condition value='{0}' attribute='address1_telephone2' operator='like' />
                                                                    <condition value='{0}' attribute='address1_telephone3' operator='like' />
                                                                    <condition value='{0}' attribute='telephone2' operator='like' />
                                                                    <condition value='{0}' attribute='assistantphone' operator='like' />
                                                                    <condition value='{0}' attribute='company' operator='like' />
                                                                    <condition value='{0}' attribute='emailaddress1' operator='like' />
                                                                    <condition value='{0}' attribute='emailaddress2' operator='like' />
                                                                    <condition value='{0}' attribute='emailaddress3' operator='like' />
                                                                </filter>
                                                                <link-entity name='systemuser' to='owninguser' from='systemuserid' alias='owner' link-type='outer' visible='false'>
                                                                  <attribute name='internalemailaddress' />
                                                                  <attribute name='fullname' />
                                                                </link-entity>
                                                                <link-entity name='account' to='parentcustomerid' from='accountid' alias='account' link-type='outer' visible='false'>
                                                                  <attribute name='accountid' alias='account.id' />
                                                                  <attribute name='emailaddress1' alias='account.email1'/>
                                                                  <attribute name='emailaddress2' alias='account.email2' />
                                                                  <attribute name='emailaddress3' alias='account.email3' />
                                                                  <attribute name='description' />
                                                                  <attribute name='name' />
                                                                </link-entity>
                                                              </entity>
                                                            </fetch> ")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property CRM_ContactSearch() As String
        Get
            Return CStr(GetUserSetting("CRM_ContactSearch"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("CRM_ContactSearch", value)
        End Set
    End Property
    '********************
    ' UCWA
    '********************
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableUCWAIntegration() As Boolean
        Get
            Return CBool(GetUserSetting("EnableUCWAIntegration"))
        End Get
        Set
            SetUserSetting("EnableUCWAIntegration", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property UCWA_AlternateSipAddress() As String
        Get
            Return CStr(GetUserSetting("UCWA_AlternateSipAddress"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("UCWA_AlternateSipAddress", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("UCWA_CLIENT_ID_PLACEHOLDER")>
    <DoNotExportSetting>
    Public Property UCWA_SkypeOnlineClientID() As String
        Get
            Return CStr(GetUserSetting("UCWA_SkypeOnlineClientID"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("UCWA_SkypeOnlineClientID", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("https://AttendantPro")>
    <DoNotExportSetting>
    Public Property UCWA_SkypeOnlineRedirectURI() As String
        Get
            Return CStr(GetUserSetting("UCWA_SkypeOnlineRedirectURI"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("UCWA_SkypeOnlineRedirectURI", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property UCWA_ForceOAuth() As Boolean
        Get
            Return CBool(GetUserSetting("UCWA_ForceOAuth"))
        End Get
        Set
            SetUserSetting("UCWA_ForceOAuth", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("O365_CLIENT_ID_PLACEHOLDER")>
    <DoNotExportSetting>
    Public Property O365OAuth_ClientID() As String
        Get
            Return CStr(GetUserSetting("O365OAuth_ClientID"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("O365OAuth_ClientID", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("https://AttendantProV2")>
    <DoNotExportSetting>
    Public Property O365OAuth_RedirectURI() As String
        Get
            Return CStr(GetUserSetting("O365OAuth_RedirectURI"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("O365OAuth_RedirectURI", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("https://graph.microsoft.com/beta")>
    <DoNotExportSetting>
    Public Property O365_GraphEndpoint() As String
        Get
            Return CStr(GetUserSetting("O365_GraphEndpoint"))
        End Get
        Set(ByVal value As String)
            SetUserSetting("O365_GraphEndpoint", value)
        End Set
    End Property

    '-------------------
    'Company Policy
    '-------------------
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <DoNotExportSetting>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Recording_DisableAndHide() As Boolean
        Get
            Return CBool(GetUserSetting("Recording_DisableAndHide"))
        End Get
        Set(value As Boolean)
            SetUserSetting("Recording_DisableAndHide", value)
        End Set
    End Property

    '********************
    ' Recording Settings 
    '********************

    <UserScopedSetting>
    <DefaultSettingValue("OnDemand")>
    Public Property RecordingMode() As String
        Get
            If Recording_DisableAndHide Then
                Return "NotAllowed"
            Else
                Return CType(GetUserSetting("RecordingMode"), String)
            End If
        End Get
        Set(ByVal value As String)
            SetUserSetting("RecordingMode", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property Recording_AutomaticDeviceSelection_Microphone() As Boolean
        Get
            Return CBool(GetUserSetting("Recording_AutomaticDeviceSelection_Microphone"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("Recording_AutomaticDeviceSelection_Microphone", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property Recording_SelectedDevice_Microphone() As String
        Get
            Return CType(GetUserSetting("Recording_SelectedDevice_Microphone"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Recording_SelectedDevice_Microphone", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    Public Property Recording_AutomaticDeviceSelection_Speaker() As Boolean
        Get
            Return CBool(GetUserSetting("Recording_AutomaticDeviceSelection_Speaker"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("Recording_AutomaticDeviceSelection_Speaker", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property Recording_SelectedDevice_Speaker() As String
        Get
            Return CType(GetUserSetting("Recording_SelectedDevice_Speaker"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Recording_SelectedDevice_Speaker", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("{timestamp} {fromname}-{toname}")>
    Public Property Recording_FileName() As String
        Get
            Return CType(GetUserSetting("Recording_FileName"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("Recording_FileName", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    Public Property RecordingsFolderPath() As String
        Get
            Return CType(GetUserSetting("RecordingsFolderPath"), String)
        End Get
        Set(ByVal value As String)
            SetUserSetting("RecordingsFolderPath", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property RecordingsToUpload As List(Of String)
        Get
            Return CType(Me("RecordingsToUpload"), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            SetUserSetting("RecordingsToUpload", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property RecordingsToProcess As List(Of String)
        Get
            Return CType(Me("RecordingsToProcess"), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            SetUserSetting("RecordingsToProcess", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property RecordingDataToProcess As List(Of RecordingData)
        Get
            Return CType(Me("RecordingDataToProcess"), List(Of RecordingData))
        End Get
        Set(ByVal value As List(Of RecordingData))
            SetUserSetting("RecordingDataToProcess", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property Recording_EnableMP3Encoding() As Boolean
        Get
            Return CBool(GetUserSetting("Recording_EnableMP3Encoding"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("Recording_EnableMP3Encoding", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property EnableKeypad() As Boolean
        Get
            Return CBool(GetUserSetting("EnableKeypad"))
        End Get
        Set
            SetUserSetting("EnableKeypad", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property ShowCallerInformationPanel() As Boolean
        Get
            Return CBool(GetUserSetting("ShowCallerInformationPanel"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("ShowCallerInformationPanel", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    Public Property ShowContactDetailsPanel() As Boolean
        Get
            Return CBool(GetUserSetting("ShowContactDetailsPanel"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("ShowContactDetailsPanel", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property ShowRGSPanel() As Boolean
        Get
            Return CBool(GetUserSetting("ShowRGSPanel"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("ShowRGSPanel", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property ShowSearchFilterPanel() As Boolean
        Get
            Return CBool(GetUserSetting("ShowSearchFilterPanel"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("ShowSearchFilterPanel", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("500*")>
    <DoNotExportSetting>
    Public Property ContactListPanelSize As GridLength
        Get
            Dim foo = Me("ContactListPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactListPanelSize", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("200*")>
    <DoNotExportSetting>
    Public Property ContactDetailsPanelSize As GridLength
        Get
            Dim foo = Me("ContactDetailsPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactDetailsPanelSize", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property ContactDetailsVertical() As Boolean
        Get
            Return CBool(GetUserSetting("ContactDetailsVertical"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("ContactDetailsVertical", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property ContactDetailLayouts() As ObservableCollection(Of DetailPanelWrapper)
        Get
            Return CType(GetUserSetting("ContactDetailLayouts"), ObservableCollection(Of DetailPanelWrapper))
        End Get
        Set(ByVal value As ObservableCollection(Of DetailPanelWrapper))
            SetUserSetting("ContactDetailLayouts", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("100*")>
    <DoNotExportSetting>
    Public Property RGSPanelSize As GridLength
        Get
            Dim foo = Me("RGSPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("RGSPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("740*")>
    <DoNotExportSetting>
    Public Property MainGrid_CenterPanelSize As GridLength
        Get
            Dim foo = Me("MainGrid_CenterPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("MainGrid_CenterPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("450*")>
    <DoNotExportSetting>
    Public Property MainGrid_RightPanelSize As GridLength
        Get
            Dim foo = Me("MainGrid_RightPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("MainGrid_RightPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("235*")>
    <DoNotExportSetting>
    Public Property RightGrid_CallPopSize As GridLength
        Get
            Dim foo = Me("RightGrid_CallPopSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("RightGrid_CallPopSize", value)
        End Set
    End Property


    <UserScopedSetting()>
    <DefaultSettingValue("456*")>
    <DoNotExportSetting>
    Public Property RightGrid_ContactSearchSize As GridLength
        Get
            Dim foo = Me("RightGrid_ContactSearchSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("RightGrid_ContactSearchSize", value)
        End Set
    End Property


    <UserScopedSetting()>
    <DefaultSettingValue("1*")>
    <DoNotExportSetting>
    Public Property ContactDetails_InfoPanelSize As GridLength
        Get
            Dim foo = Me("ContactDetails_InfoPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactDetails_InfoPanelSize", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("1*")>
    <DoNotExportSetting>
    Public Property ContactDetails_OrgPanelSize As GridLength
        Get
            Dim foo = Me("ContactDetails_OrgPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactDetails_OrgPanelSize", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("386*")>
    <DoNotExportSetting>
    Public Property ContactCard_ContactDetails_InfoPanelSize As GridLength
        Get
            Dim foo = Me("ContactCard_ContactDetails_InfoPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactCard_ContactDetails_InfoPanelSize", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("189*")>
    <DoNotExportSetting>
    Public Property ContactCard_ContactDetails_OrgPanelSize As GridLength
        Get
            Dim foo = Me("ContactCard_ContactDetails_OrgPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("ContactCard_ContactDetails_OrgPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("220*")>
    <DoNotExportSetting>
    Public Property IncomingCallPanelSize As GridLength
        Get
            Dim foo = Me("IncomingCallPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("IncomingCallPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("435*")>
    <DoNotExportSetting>
    Public Property CurrentHandledCallPanelSize As GridLength
        Get
            Dim foo = Me("CurrentHandledCallPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("CurrentHandledCallPanelSize", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("142")>
    <DoNotExportSetting>
    Public Property VerticalGroupLayout_LeftPanelSize As GridLength
        Get
            Dim foo = Me("VerticalGroupLayout_LeftPanelSize")
            If foo Is Nothing Then
                Return Nothing
            Else
                Return CType(foo, GridLength)
            End If
        End Get
        Set(ByVal value As GridLength)
            SetUserSetting("VerticalGroupLayout_LeftPanelSize", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property HoldTimeAlertEnabled() As Boolean
        Get
            Return CBool(GetUserSetting("HoldTimeAlertEnabled"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("HoldTimeAlertEnabled", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("25")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property HoldTimeAlertWarningSeconds() As Integer
        Get
            Return Math.Max(GetUserSettingInteger("HoldTimeAlertWarningSeconds"), 0)
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("HoldTimeAlertWarningSeconds", Math.Max(value, 0))
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("45")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property HoldTimeAlertCriticalSeconds() As Integer
        Get
            Return Math.Max(GetUserSettingInteger("HoldTimeAlertCriticalSeconds"), HoldTimeAlertWarningSeconds)
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("HoldTimeAlertCriticalSeconds", Math.Max(value, HoldTimeAlertWarningSeconds))
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("25")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_WarningTimeSeconds() As Integer
        Get
            Return Math.Max((GetUserSetting("IMConsult_WarningTimeSeconds")), 0)
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("IMConsult_WarningTimeSeconds", Math.Max(value, 0))
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_EnableAutomaticTransfer() As Boolean
        Get
            Return CBool(GetUserSetting("IMConsult_EnableAutomaticTransfer"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("IMConsult_EnableAutomaticTransfer", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("5")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_AutomaticTransferDelaySeconds() As Integer
        Get
            Return Math.Max((GetUserSetting("IMConsult_AutomaticTransferDelaySeconds")), 0)
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("IMConsult_AutomaticTransferDelaySeconds", Math.Max(value, 0))
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_Subject() As String
        Get
            Return CStr(GetUserSetting("IMConsult_Subject"))
        End Get
        Set
            SetUserSetting("IMConsult_Subject", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_InitialMessage() As String
        Get
            Return CStr(GetUserSetting("IMConsult_InitialMessage"))
        End Get
        Set
            SetUserSetting("IMConsult_InitialMessage", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("{callername} {callernumber}")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_CallerInfo() As String
        Get
            Return CStr(GetUserSetting("IMConsult_CallerInfo"))
        End Get
        Set
            SetUserSetting("IMConsult_CallerInfo", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_ResponseNo() As String
        Get
            Return CStr(GetUserSetting("IMConsult_ResponseNo"))
        End Get
        Set
            SetUserSetting("IMConsult_ResponseNo", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_ResponseYes() As String
        Get
            Return CStr(GetUserSetting("IMConsult_ResponseYes"))
        End Get
        Set
            SetUserSetting("IMConsult_ResponseYes", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_ResponseVoicemail() As String
        Get
            Return CStr(GetUserSetting("IMConsult_ResponseVoicemail"))
        End Get
        Set
            SetUserSetting("IMConsult_ResponseVoicemail", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_ResponseAllNo() As String
        Get
            Return CStr(GetUserSetting("IMConsult_ResponseAllNo"))
        End Get
        Set
            SetUserSetting("IMConsult_ResponseAllNo", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsult_ResponseAllVoicemail() As String
        Get
            Return CStr(GetUserSetting("IMConsult_ResponseAllVoicemail"))
        End Get
        Set
            SetUserSetting("IMConsult_ResponseAllVoicemail", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property CustomShortcutsCollection() As ObservableCollection(Of LyncShortcut_ShortcutMenu)
        Get
            Return CType(GetUserSetting("CustomShortcutsCollection"), ObservableCollection(Of LyncShortcut_ShortcutMenu))
        End Get
        Set(ByVal value As ObservableCollection(Of LyncShortcut_ShortcutMenu))
            SetUserSetting("CustomShortcutsCollection", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("")>
    Public Property QASCollection() As ObservableCollection(Of LyncShortcuts)
        Get
            Return CType(GetUserSetting("QASCollection"), ObservableCollection(Of LyncShortcuts))
        End Get
        Set(ByVal value As ObservableCollection(Of LyncShortcuts))
            SetUserSetting("QASCollection", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Minimized")>
    Public Property Park_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("Park_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("Park_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Minimized")>
    Public Property ParkFor_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("ParkFor_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("ParkFor_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Full")>
    Public Property BlindTransfer_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("BlindTransfer_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("BlindTransfer_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Full")>
    Public Property SafeTransfer_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("SafeTransfer_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("SafeTransfer_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Full")>
    Public Property ConsultTransfer_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("ConsultTransfer_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("ConsultTransfer_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Full")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IMConsultTransfer_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("IMConsultTransfer_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("IMConsultTransfer_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Full")>
    Public Property AddParticipant_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("AddParticipant_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("AddParticipant_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Minimized")>
    Public Property StartIM_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("StartIM_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("StartIM_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("Minimized")>
    Public Property StartStopVideo_MethodAvailability() As CallHandleMethodsAvailability
        Get
            Return CType(GetUserSetting("StartStopVideo_MethodAvailability"), CallHandleMethodsAvailability)
        End Get
        Set
            SetUserSetting("StartStopVideo_MethodAvailability", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IntelligentCallRoutingUI_Enabled() As Boolean
        Get
            Return CBool(GetUserSetting("IntelligentCallRoutingUI_Enabled"))
        End Get
        Set
            SetUserSetting("IntelligentCallRoutingUI_Enabled", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IntelligentCallRouting_Enabled() As Boolean
        Get
            Return CBool(GetUserSetting("IntelligentCallRouting_Enabled"))
        End Get
        Set
            SetUserSetting("IntelligentCallRouting_Enabled", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property IntellgentCallRouting_Rules() As List(Of IntelligentCallRoutingRule)
        Get
            Return CType(GetUserSetting("IntellgentCallRouting_Rules"), List(Of IntelligentCallRoutingRule))
        End Get
        Set(ByVal value As List(Of IntelligentCallRoutingRule))
            SetUserSetting("IntellgentCallRouting_Rules", value)
        End Set
    End Property

    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <DoNotExportSetting>
    Public Property IsRestarting() As Boolean
        Get
            Return CBool(Me("IsRestarting"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("IsRestarting", value)
        End Set
    End Property

    '*********************
    ' Update Support
    '*********************
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property ShowSplashScreen() As Boolean
        Get
            Return CBool(GetUserSetting("ShowSplashScreen"))
        End Get
        Set
            SetUserSetting("ShowSplashScreen", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property DisableUpdateChecks() As Boolean
        Get
            Return CBool(GetUserSetting("DisableUpdateChecks"))
        End Get
        Set
            SetUserSetting("DisableUpdateChecks", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <DoNotExportSetting>
    Public Property DoNotSendPCInfo() As Boolean
        Get
            Return CBool(GetUserSetting("DoNotSendPCInfo"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("DoNotSendPCInfo", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property SwitchConsultTransferDirection() As Boolean
        Get
            Return CBool(GetUserSetting("SwitchConsultTransferDirection"))
        End Get
        Set
            SetUserSetting("SwitchConsultTransferDirection", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property KeepActiveWindowColor() As Boolean
        Get
            Return CBool(GetUserSetting("KeepActiveWindowColor"))
        End Get
        Set
            SetUserSetting("KeepActiveWindowColor", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EnableCallerEndedCallAnimation() As Boolean
        Get
            Return CBool(GetUserSetting("EnableCallerEndedCallAnimation"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("EnableCallerEndedCallAnimation", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property GetOrgInfoForUnknownTypeContacts() As Boolean
        Get
            Return CBool(GetUserSetting("GetOrgInfoForUnknownTypeContacts"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("GetOrgInfoForUnknownTypeContacts", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property GetOrgInfoForInvalidTypeContacts() As Boolean
        Get
            Return CBool(GetUserSetting("GetOrgInfoForInvalidTypeContacts"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("GetOrgInfoForInvalidTypeContacts", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EnableAppTimeLineUI() As Boolean
        Get
            Return CBool(GetUserSetting("EnableAppTimeLineUI"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("EnableAppTimeLineUI", value)
        End Set
    End Property
    <UserScopedSetting()>
    <DefaultSettingValue("False")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property EnableAppTimeline() As Boolean
        Get
            Return CBool(GetUserSetting("EnableAppTimeline"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("EnableAppTimeline", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property AppTimelineFolderPath As String
        Get
            Return CStr(GetUserSetting("AppTimelineFolderPath"))
        End Get
        Set(value As String)
            SetUserSetting("AppTimelineFolderPath", value)
        End Set
    End Property
    <UserScopedSetting>
    <DoNotExportSetting>
    <NoSettingsVersionUpgrade()>
    Public Property TestLocalSetting() As Boolean
        Get
            Return CBool(Me("TestLocalSetting"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("TestLocalSetting", value)
        End Set
    End Property

    <UserScopedSetting>
    <DoNotExportSetting>
    <NoSettingsVersionUpgrade()>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property TestRoamingSetting() As Boolean
        Get
            Return CBool(Me("TestRoamingSetting"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("TestRoamingSetting", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    <DoNotExportSetting>
    Public Property DefaultSettingsApplied() As Boolean
        Get
            Return CBool(Me("DefaultSettingsApplied"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("DefaultSettingsApplied", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <DoNotExportSetting>
    Public Property UpgradeSettings() As Boolean
        Get
            Return CBool(Me("UpgradeSettings"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("UpgradeSettings", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    <DoNotExportSetting>
    Public Property [FirstRun]() As Boolean
        Get
            Return CBool(Me("FirstRun"))
        End Get
        Set
            SetUserSetting("FirstRun", value)
        End Set
    End Property

    '**************************
    'APPRCB Management
    '**************************
    Friend Function IsPropertyWritable(PropertyName As String) As Boolean
        If PropertyName IsNot Nothing AndAlso HKCU_Setting(PropertyName) Is Nothing AndAlso HKLM_Setting(PropertyName) Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
    Friend Sub SetUserSetting(PropertyName As String, value As Object)
        Me(PropertyName) = value
    End Sub
    Private Function GetUserSettingInteger(PropertyName As String) As Integer
        Dim myval = GetUserSetting(PropertyName)

        'return the policy setting if it is defined there, otherwise return the internal value
        If IsNumeric(myval) Then
            Return CInt(myval)
        Else
            Return CInt(Me(PropertyName))
        End If
    End Function

    Friend Function GetUserSetting(PropertyName As String) As Object
        Dim tmpValue = GetRegistrySetting(PropertyName)

        If tmpValue Is Nothing Then
            Return Me(PropertyName)
        Else
            Dim iProp As Type = Me.Properties(PropertyName).PropertyType

            If iProp.BaseType Is GetType(System.Enum) Then
                Dim MyEnum As String = CStr(tmpValue)
                Try
                    tmpValue = TypeDescriptor.GetConverter(iProp).ConvertFromInvariantString(MyEnum)
                Catch ex As System.Exception
                End Try
            End If

            Return tmpValue

        End If
    End Function
    Private Function GetRegistrySetting(PropertyName As String) As Object
        Dim tmpValue = HKCU_Setting(PropertyName)

        If tmpValue Is Nothing Then tmpValue = HKLM_Setting(PropertyName)

        Return tmpValue
    End Function

    Private Function HKCU_Setting(PropertyName As String) As Object
        Return My.Computer.Registry.GetValue(HKCU_GPORegKey, PropertyName, Nothing)
    End Function
    Private Function HKLM_Setting(PropertyName As String) As Object
        Return My.Computer.Registry.GetValue(HKLM_GPORegKey, PropertyName, Nothing)
    End Function
    Private Sub MySettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
        If Not e.PropertyName.Contains("PanelSize") Then
            My.Settings.Save()
        End If
    End Sub

    Public Overrides Sub Upgrade()
        UpgradeBaseSettings()

        Dim tmp = FirstRun
        FirstRun = False

        Dim prevversion = HelperFunctions.GetPreviousSettingsVersion(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal))

        'v1.06 (44)
        If prevversion IsNot Nothing AndAlso prevversion < New Version("1.0.6445.28444") AndAlso Search_SearchType = "Advanced" Then
            SearchSource_EWSPersonalContactsDownload = False
        End If

        ' ************************************************************************
        ' Smart Upgrade to forcibly change default settings for users (see SmartUpgradeSettings)
        ' ************************************************************************
        If prevversion IsNot Nothing AndAlso prevversion < New Version("1.0.6801.39823") Then
            SmartUpgradeSettings("FocusOnIncomingCall", False)
            SmartUpgradeSettings("DefaultContactLayout", "Small")
            SmartUpgradeSettings("DefaultGroupLayout", GroupContactLayout.Horizontal)
            SmartUpgradeSettings("SuppressCallWindow", False)
            SmartUpgradeSettings("SuppressCallToast", False)
            SmartUpgradeSettings("SuppressInactiveCallWindows", False)
            SmartUpgradeSettings("ShowCallerInformationPanel", True)
            SmartUpgradeSettings("ShowContactDetailsPanel", False)
            SmartUpgradeSettings("Park_MethodAvailability", CallHandleMethodsAvailability.Full)
            SmartUpgradeSettings("ParkFor_MethodAvailability", CallHandleMethodsAvailability.Full)
            SmartUpgradeSettings("StartIM_MethodAvailability", CallHandleMethodsAvailability.Full)
            SmartUpgradeSettings("StartStopVideo_MethodAvailability", CallHandleMethodsAvailability.Full)
            IntelligentCallRoutingUI_Enabled = IntelligentCallRouting_Enabled
        End If
    End Sub

    Private Sub UpgradeBaseSettings()
        Policy.Handle(Of ConfigurationException).Retry(2, Sub(ex As ConfigurationException, count As Integer)
                                                              SettingsFileRecovery.HealPreviousVersionUserSettingsFile(ex.Filename)
                                                          End Sub).Execute(Sub()
                                                                               MyBase.Upgrade()
                                                                               SettingsFileRecovery.BackupUserSettingsFiles()
                                                                           End Sub)
    End Sub
    Private Sub SmartUpgradeSettings(propertyName As String, previousDefaultValue As Object)
        Dim s = My.Settings.Properties(propertyName)
        Dim configfile As String
        If HelperFunctions.IsRoamingSetting(s) Then
            configfile = HelperFunctions.GetPreviousVersionSettingsFilePath(ConfigurationUserLevel.PerUserRoaming)
            UpdateToOldDefaultIfNeeded(previousDefaultValue, s, configfile)
        Else
            configfile = HelperFunctions.GetPreviousVersionSettingsFilePath(ConfigurationUserLevel.PerUserRoamingAndLocal)
            UpdateToOldDefaultIfNeeded(previousDefaultValue, s, configfile)
        End If

    End Sub

#Region "update-to-old-default-settings"
    Private Sub UpdateToOldDefaultIfNeeded(previousDefaultValue As Object, sProp As SettingsProperty, previousFile As String)
        If File.Exists(previousFile) Then
            Dim groupName As String = My.Settings.Context("GroupName").ToString()
            Dim xPath = $"//{groupName }/setting[@name='{sProp.Name}']"
            Dim doc As XDocument = XDocument.Load(previousFile)
            Dim element As XElement = doc.Element("configuration").Element("userSettings").XPathSelectElement(xPath)

            If element Is Nothing Then
                Me(sProp.Name) = previousDefaultValue
            End If
        End If

    End Sub
#End Region
    '******************
    'Conversation Panel
    '******************
    <UserScopedSetting>
    <DefaultSettingValue("")>
    <DoNotExportSetting>
    Public Property ConversationDetailLayouts As ObservableCollection(Of DetailPanelWrapper)
        Get
            Return CType(GetUserSetting("ConversationDetailLayouts"), ObservableCollection(Of DetailPanelWrapper))
        End Get
        Set(value As ObservableCollection(Of DetailPanelWrapper))
            SetUserSetting("ConversationDetailLayouts", value)
        End Set
    End Property
    <UserScopedSetting>
    <DefaultSettingValue("True")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property CallDetailsVertical() As Boolean
        Get
            Return CBool(GetUserSetting("CallDetailsVertical"))
        End Get
        Set(ByVal value As Boolean)
            SetUserSetting("CallDetailsVertical", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("500")>
    <SettingsManageability(SettingsManageability.Roaming)>
    Public Property MaxConversationDetailsToShow() As Integer
        Get
            Return CInt(GetUserSetting("MaxConversationDetailsToShow"))
        End Get
        Set(ByVal value As Integer)
            SetUserSetting("MaxConversationDetailsToShow", value)
        End Set
    End Property

    <UserScopedSetting>
    <DefaultSettingValue("False")>
    Public Property UpgradedCsvToDatabase As Boolean
        Get
            Return CBool(GetUserSetting("UpgradedCsvToDatabase"))
        End Get
        Set(value As Boolean)
            SetUserSetting("UpgradedCsvToDatabase", value)
        End Set
    End Property

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <UserScopedSetting,
     DebuggerNonUserCode,
     DefaultSettingValue("This allows settings upgrades to work.")>
    Public Property DONOTDELETETHISSETTING() As String
        Get
            Return CType(Me("DONOTDELETETHISSETTING"), String)
        End Get
        Set
            Me("DONOTDELETETHISSETTING") = value
        End Set
    End Property

    Private Enum TransferWorkflow
        ClearTransferModeOnHold = 0
        HoldOnBeginTransfer = 1
    End Enum

End Class
End Namespace
