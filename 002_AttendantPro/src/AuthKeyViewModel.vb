Imports System.ComponentModel
Imports AttendantPro.LCRegistration
Imports MelteTro
Imports NLog

''' <summary>
''' Each instance tracks licensing for one product feature. ValidateKey derives APKey, Registered
''' and CommunityRegistered from the stored key, and the Shared members run key retrieval across
''' several instances at once.
''' </summary>
Public Class AuthKeyViewModel
    Inherits MicroMvvm.ObservableObject

    Private Shared ReadOnly logger As Logger = LogManager.GetCurrentClassLogger()

#Region " Constants "

    Const sk As String = "YOUR_KEY_ENCRYPTION_SECRET"

#End Region

    ''' <summary>
    ''' Wired to this instance in the constructor. Each dependent getter below registers its chain
    ''' on first read; after that, a change to a listed property also raises a change notification
    ''' for the dependent property.
    ''' </summary>
    Protected ReadOnly myNotificationChainManager As Com.PhilChuang.Utils.MvvmNotificationChainer.NotificationChainManager = New Com.PhilChuang.Utils.MvvmNotificationChainer.NotificationChainManager()

    ''' <summary>
    ''' Shared across all instances. It starts as False and later holds the ShowDialog result of the
    ''' contact dialog, so once contact details are given they are reused for every later key
    ''' request.
    ''' </summary>
    Friend Shared gotcontactdetails As Object = False

    ''' <summary>
    ''' Set by GetAuthorizationKey when the key service cannot be reached. SendKeyRequestEmail
    ''' includes every flagged feature in the email and then clears the flag.
    ''' </summary>
    Public Property SendKeyRequestAsEmail As Boolean = False

    Public Enum AppsFeaturesEnum
        AttendantPro
        CallMonitorPro
        CallRecordingPro
    End Enum

    Private _AppsFeatures As AppsFeaturesEnum
    Public Property AppsFeatures As AppsFeaturesEnum
        Get
            Return _AppsFeatures
        End Get
        Private Set(ByVal value As AppsFeaturesEnum)
            _AppsFeatures = value
            RaisePropertyChanged("AppsFeatures")
        End Set
    End Property

    Private _SipDomain As String
    Public Property SipDomain As String
        Get
            Return _SipDomain
        End Get
        Private Set(ByVal value As String)
            _SipDomain = value
            RaisePropertyChanged("SipDomain")
        End Set
    End Property

    Private _SipAddress As String
    Public Property SipAddress As String
        Get
            Return _SipAddress
        End Get
        Private Set(ByVal value As String)
            _SipAddress = value
            RaisePropertyChanged("SipAddress")
        End Set
    End Property

    Private _APKey As AttendantProKey = Nothing
    Public Property APKey As AttendantProKey
        Get
            Return _APKey
        End Get
        Private Set(value As AttendantProKey)
            _APKey = value
            RaisePropertyChanged("APKey")
        End Set
    End Property

    Public ReadOnly Property Key_ExpirationDate As DateTime?
        Get
            ' Chaining on APKey means that when ValidateKey assigns a new key, views bound to this
            ' property are notified as well.
            myNotificationChainManager.CreateOrGet(NameOf(Key_ExpirationDate)) _
                                      .Configure(Function(cn) cn.On(Of AttendantProKey)(Function() APKey)) _
                                      .Finish(False)

            Return APKey?.ExpireDate
        End Get
    End Property

    Public ReadOnly Property Key_IsTrial As Boolean?
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Key_IsTrial)) _
                                      .Configure(Function(cn) cn.On(Of AttendantProKey)(Function() APKey)) _
                                      .Finish(False)

            Return APKey?.IsTrial
        End Get
    End Property

    Public ReadOnly Property Key_AppMajorVersion As Integer?
        Get
            myNotificationChainManager.CreateOrGet(NameOf(Key_AppMajorVersion)) _
                                      .Configure(Function(cn) cn.On(Of AttendantProKey)(Function() APKey)) _
                                      .Finish(False)

            Return APKey?.AppMajorVersion
        End Get
    End Property

    Private _Registered As Boolean
    Public Property Registered As Boolean
        Get
            Return _Registered
        End Get
        Private Set(ByVal value As Boolean)
            _Registered = value
            RaisePropertyChanged("Registered")
        End Set
    End Property

    Private _CommunityRegistered As Boolean
    Public Property CommunityRegistered As Boolean
        Get
            Return _CommunityRegistered
        End Get
        Private Set(ByVal value As Boolean)
            _CommunityRegistered = value
            RaisePropertyChanged("CommunityRegistered")
        End Set
    End Property

#Region " New Contact Info for trials "

    ''' <summary>
    ''' Shared by all instances. GetAuthorizationKey reads these for trial key requests, and
    ''' SendKeyRequestEmail reads them for the email body.
    ''' </summary>
    Public Shared Property Purchaser_ContactEmail As String

    Public Shared Property Purchaser_ContactName As String

    Public Shared Property Purchaser_ContactPhone As String

    Public Shared Property Purchaser_ContactType As String

#End Region

    ''' <summary>
    ''' Designates if the viewmodel is currently attempting to retrieve a key
    ''' </summary>
    Private _GettingKey As Boolean
    Public Property GettingKey As Boolean
        Get
            Return _GettingKey
        End Get
        Private Set(ByVal value As Boolean)
            _GettingKey = value
            RaisePropertyChanged("GettingKey")
        End Set
    End Property

    ''' <summary>
    ''' The value lives in user settings under a per-feature name from GetAuthKeyPropertyName, so
    ''' AppsFeatures must be set before this is read or written. Setting it does not revalidate;
    ''' Registered changes only when ValidateKey runs again.
    ''' </summary>
    Public Property AuthorizationKey As String
        Get
            Return My.Settings.GetUserSetting(GetAuthKeyPropertyName())
        End Get
        Set(ByVal value As String)
            Dim propname As String = GetAuthKeyPropertyName()
            My.Settings.SetUserSetting(propname, value)
            RaisePropertyChanged(NameOf(AuthorizationKey))
        End Set
    End Property

    Public ReadOnly Property ShowAd As Boolean
        Get
            myNotificationChainManager.CreateOrGet(NameOf(ShowAd)) _
                                      .Configure(Function(cn) cn.On(Function() GettingKey) _
                                                                .On(Function() Registered) _
                                                                .On(Function() Key_IsTrial)) _
                                      .Finish(False)

            ' When no APKey is present, Key_IsTrial is empty, and that counts as not trial here.
            Dim IsTrial As Boolean? = If(Key_IsTrial.HasValue, Key_IsTrial, False)

            ' AndAlso binds tighter than OrElse, so ads show either when no key is being fetched
            ' and the feature is unregistered, or whenever the key is a trial. Example: GettingKey
            ' False, Registered True and trial True give (True AndAlso False) OrElse True = True.
            Dim showads As Boolean? = Not GettingKey AndAlso Not Registered OrElse
                                      IsTrial

            logger.Trace($"{AppsFeatures.ToString()} ShowAds {showads}")

            Return showads
        End Get
    End Property

    Public ReadOnly Property ShowRegisterButton As Boolean
        Get
            myNotificationChainManager.CreateOrGet(NameOf(ShowRegisterButton)) _
                                      .Configure(Function(cn) cn.On(Function() GettingKey) _
                                                                .On(Function() CommunityRegistered)) _
                                      .Finish(False)

            ' Example: while GetAuthKeyBackground runs, GettingKey is True, so the button is
            ' hidden regardless of community registration.
            Dim showbutton As Boolean = Not GettingKey AndAlso
                                        Not CommunityRegistered

            logger.Trace($"{AppsFeatures.ToString()} ShowRegisterButton {showbutton}")

            Return showbutton
        End Get
    End Property

    Public Sub New(appfeat As AppsFeaturesEnum, sipaddress As String, sipdomain As String)
        ' The NotificationChainManager is used to set up a "chain" of events for anyone observing this class. It listens
        ' for notification events, then refires them as complex events, meaning that not only does it raise the event
        ' for the class, it also checks for any other associated events that you have set up with it (see example usage) 
        myNotificationChainManager.Observe(Me)
        ' The default call forwards every chained notification as a PropertyChanged for the
        ' dependent property. It is set up before the assignments below so that their
        ' notifications propagate too.
        myNotificationChainManager.AddDefaultCall(Sub(sender As Object, notifyingProperty As String, dependentProperty As String)

                                                      RaisePropertyChanged(dependentProperty)

                                                  End Sub)

        ' AppsFeatures is set first because ValidateKey and AuthorizationKey both pick the
        ' settings name from it.
        AppsFeatures = appfeat
        Me.SipAddress = sipaddress
        ' The domain is normalized so that key comparison ignores case and surrounding whitespace;
        ' for example, " Example.COM " becomes "example.com". A Nothing sipdomain throws here.
        Me.SipDomain = sipdomain.Trim().ToLower()

        ValidateKey()
    End Sub



    ''' <summary>
    ''' Maps each feature to its own user setting, so the three products keep separate keys. A value
    ''' matching no case yields an empty name.
    ''' </summary>
    Friend Function GetAuthKeyPropertyName() As String
        Dim propname As String = String.Empty

        Select Case AppsFeatures
            Case AppsFeaturesEnum.AttendantPro
                propname = "AuthorizationKey"
            Case AppsFeaturesEnum.CallMonitorPro
                propname = "AuthKey_CallControlsPro"
            Case AppsFeaturesEnum.CallRecordingPro
                propname = "AuthKey_CallRecordingPro"
        End Select

        Return propname
    End Function

    ''' <summary>
    ''' Returns whether or not the feature is valid
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Function IsFeatureValid() As Boolean
        Dim result As Boolean = True

        ' The result starts True, so CallMonitorPro and CallRecordingPro count as valid unless the
        ' running app is CallMonitorPro, in which case full registration decides.
        Select Case AppsFeatures
            Case AppsFeaturesEnum.AttendantPro
                result = Registered
            Case AppsFeaturesEnum.CallMonitorPro
                If Application.AppIs(Application.Apps.CallMonitorPro) Then
                    result = Registered
                End If
            Case AppsFeaturesEnum.CallRecordingPro
                If Application.AppIs(Application.Apps.CallMonitorPro) Then
                    result = Registered
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Returns whether or not the feature is valid for community use. This will last as long as an application is running.
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Function IsCommunityValid() As Boolean
        Dim result As Boolean = True

        ' AttendantPro always passes the community check. The other two depend on
        ' CommunityRegistered only when the running app is CallMonitorPro.
        Select Case AppsFeatures
            Case AppsFeaturesEnum.AttendantPro
                result = True
            Case AppsFeaturesEnum.CallMonitorPro
                If Application.AppIs(Application.Apps.CallMonitorPro) Then
                    result = CommunityRegistered
                End If
            Case AppsFeaturesEnum.CallRecordingPro
                If Application.AppIs(Application.Apps.CallMonitorPro) Then
                    result = CommunityRegistered
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Extracts the key and decrypts it for presentation, 
    ''' also sets a boolean 'registered' flag to true if a valid key is created. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ValidateKey()
        ' Both flags start True, and each failed check below clears one or both of them, so full
        ' registration needs a key that passes every check.
        Dim decAppCommRegistered As Boolean = True
        Dim decAppRegistered As Boolean = True

        Try
            Dim decAppApKey As AttendantProKey = Nothing

            ' Designer previews skip decoding entirely and report as registered.
            If System.ComponentModel.DesignerProperties.GetIsInDesignMode(New System.Windows.DependencyObject()) Then
                decAppCommRegistered = True
                decAppRegistered = True
                AlertMessageManager.Current.AddAlertMessage(New GenericAlertMessage("Running in design mode. (registered)", "", True))
            Else
                Dim appsipdomain As String = SipDomain

                ' Don't bother decoding a key if there isn't one 
                If Not String.IsNullOrEmpty(appsipdomain) AndAlso Not String.IsNullOrEmpty(AuthorizationKey) Then

                    ' The stored string is AES-decrypted with sk and then parsed into a key
                    ' object. If either step throws, the Catch branch clears the key and both
                    ' flags.
                    decAppApKey = AttendantProKeyHelpers.DecodeKeyString(Crypto.DecryptStringAES(AuthorizationKey, sk))

                    ' A domain mismatch fails both levels of registration.
                    If decAppApKey?.SipDomain?.Trim().ToLower() <> appsipdomain?.Trim().ToLower() Then
                        logger.Debug("Error in key: Sip Domain: ({0}) <> ({1})", appsipdomain, decAppApKey?.SipDomain)
                        decAppCommRegistered = False
                        decAppRegistered = False
                    End If

                    ' Expiry removes only full registration. For example, a key that expired
                    ' yesterday but matches the domain, version and app still leaves
                    ' CommunityRegistered True.
                    If decAppApKey.ExpireDate < DateTime.Now Then
                        logger.Debug("Error in key: Key is expired: ({0}) > ({1})", DateTime.Now, decAppApKey.ExpireDate)
                        decAppRegistered = False
                    End If

                    ' The key's major version must be at or above the running one. A key for major
                    ' 3 fails under app major 4, while a key for major 5 passes.
                    If decAppApKey.AppMajorVersion < My.Application.Info.Version.Major Then
                        logger.Debug("Error in key: App Version: ({0}) > ({1})", My.Application.Info.Version.Major, decAppApKey.AppMajorVersion)
                        decAppCommRegistered = False
                        decAppRegistered = False
                    End If

                    ' The key's AppName must equal the enum member name, such as "CallMonitorPro",
                    ' so a key issued for one product does not pass for another.
                    If Not decAppApKey.AppName = AppsFeatures.ToString() Then
                        logger.Debug("Error in key: App Name: ({0}) <> ({1})", AppsFeatures.ToString(), decAppApKey.AppName)
                        decAppCommRegistered = False
                        decAppRegistered = False
                    End If

                Else
                    ' With no domain or no stored key, the feature is unregistered at both levels
                    ' without any decoding being attempted.
                    decAppCommRegistered = False
                    decAppRegistered = False
                End If
            End If

            logger.Info($"Community Feature registered: {AppsFeatures.ToString()} {decAppCommRegistered}")
            logger.Info($"Full Feature registered: {AppsFeatures.ToString()} {decAppRegistered}")

            ' Alerts are kept in step with the result. Success removes both registration alerts,
            ' and failure adds the not-registered alert at most once by ID.
            If decAppRegistered Then
                AlertMessageManager.Current.RemoveAlertMessageType(New LyncNotRegisteredAlertMessage())
                AlertMessageManager.Current.RemoveAlertMessageType(New InvalidRegistrationKeyMessage())
            Else
                AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New LyncNotRegisteredAlertMessage())
            End If

            ' Results are published only after all checks have run, so observers see one
            ' consistent update. APKey is Nothing here when no key was stored.
            APKey = decAppApKey
            CommunityRegistered = decAppCommRegistered
            Registered = decAppRegistered

        Catch ex As Exception
            ' Any exception shows both alerts and resets the state as if no key existed.
            AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New InvalidRegistrationKeyMessage())
            AlertMessageManager.Current.AddAlertMessage_MaintainSingleByID(New LyncNotRegisteredAlertMessage())

            ' if anything other than null key (i.e wrong key, expired key) is thrown then clear key 
            APKey = Nothing
            CommunityRegistered = False
            Registered = False
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when the user opted out of sending PC info. Otherwise the computer name,
    ''' user name and SIP address are sent only in hashed form.
    ''' </summary>
    Private Function GetUserInfo() As LogInfo_AttendantPro
        My.User.InitializeWithWindowsUser()

        Dim loginfo_AttendantPro As LogInfo_AttendantPro = Nothing
        If Not My.Settings.DoNotSendPCInfo Then
            loginfo_AttendantPro = New LogInfo_AttendantPro() With {
                .AppVersion = My.Application.Info.Version,
                .ComputerName = HelperFunctions.GetMd5Hash(My.Computer.Name),
                .SipAddress = HelperFunctions.GetHashedSipAddress(SipAddress),
                .UserName = HelperFunctions.GetMd5Hash(My.User.Name)
            }
        End If
        Return loginfo_AttendantPro
    End Function

    ''' <summary>
    ''' Runs the Shared batch routines on a one-item list, so a single feature goes through the same
    ''' retrieval and email logic as several.
    ''' </summary>
    Private Sub GetAuthKeyExecute()
        GetAuthorizationKey(New List(Of AuthKeyViewModel) From {Me})
        SendKeyRequestEmail(New List(Of AuthKeyViewModel) From {Me})
    End Sub

    ''' <summary>
    ''' The command is enabled only when this feature's key setting can be written.
    ''' </summary>
    Private Function CanGetAuthKeyExecute() As Boolean
        Return My.Settings.IsPropertyWritable(GetAuthKeyPropertyName())
    End Function

    ''' <summary>
    ''' A new RelayCommand is built on every read of this property.
    ''' </summary>
    Public ReadOnly Property GetAuthKey As System.Windows.Input.ICommand
        Get
            Return New MicroMvvm.RelayCommand(AddressOf GetAuthKeyExecute, AddressOf CanGetAuthKeyExecute)
        End Get
    End Property

    Friend Shared Sub GetAuthorizationKey(List_akvm As List(Of AuthKeyViewModel))
        ' Limits the contact dialog to one showing per batch, even if several features need it.
        Dim tried_gettingcontactdetails As Boolean = False

        For Each authkeyvm As AuthKeyViewModel In List_akvm
            Try

                Dim loginfo_AttendantPro As LogInfo_AttendantPro = authkeyvm.GetUserInfo()

                Dim trycreatenewkey As Boolean = False
                Dim tempKeyReturn As New KeyReturn
                Try
                    tempKeyReturn = MainViewModel.reg.GetKey(authkeyvm.AppsFeatures.ToString(), authkeyvm.SipDomain, My.Application.Info.Version.Major, loginfo_AttendantPro)

                    ' Reached only when GetKey returned, so a False value afterwards means the
                    ' endpoint could not be found.
                    trycreatenewkey = True
                Catch knownex As ServiceModel.EndpointNotFoundException
                    logger.Error(knownex, "Could not connect to service endpoint.")

                    ' this is a predictable known error and doesn't need to be thrown again. 
                End Try

                If trycreatenewkey Then
                    ' An existing key for this domain and feature is stored directly. Otherwise a
                    ' trial key is requested, which needs contact details.
                    If tempKeyReturn?.KeyExists Then
                        authkeyvm.AuthorizationKey = tempKeyReturn?.Key
                    Else
                        ' now try and create a trial key
                        tried_gettingcontactdetails = PopInfoRequestDialog(tried_gettingcontactdetails)
                        If gotcontactdetails Then
                            ' The trial request uses the Shared contact fields, and the key is
                            ' stored only if the service reports one exists.
                            tempKeyReturn = MainViewModel.reg.GetNewTrialKey(authkeyvm.AppsFeatures.ToString(), authkeyvm.SipDomain, My.Application.Info.Version.Major, Purchaser_ContactName, Purchaser_ContactEmail, Purchaser_ContactPhone, loginfo_AttendantPro, Purchaser_ContactType)
                            If tempKeyReturn?.KeyExists Then
                                authkeyvm.AuthorizationKey = tempKeyReturn?.Key
                            End If

                        End If
                    End If
                Else
                    ' With the service unreachable, contact details are still collected so that
                    ' SendKeyRequestEmail can ask for the key by email instead.
                    tried_gettingcontactdetails = PopInfoRequestDialog(tried_gettingcontactdetails)

                    authkeyvm.SendKeyRequestAsEmail = True

                End If

            Catch ex As Exception
                ' Errors are logged per feature, so one failure does not stop the rest of the
                ' list.
                logger.Error(ex, "Error retrieving key.")
            End Try

        Next authkeyvm

    End Sub

    ''' <summary>
    ''' Shows the dialog only if it was not already tried in this batch and no contact details were
    ''' obtained earlier. It returns the updated tried flag for the caller to carry into the next
    ''' iteration.
    ''' </summary>
    Private Shared Function PopInfoRequestDialog(triedgettingcontactdetails As Boolean) As Boolean
        If Not triedgettingcontactdetails Then
            If gotcontactdetails = False Then
                triedgettingcontactdetails = True
                Dim tempACI As New ContactInfoDialog() With {.DataContext = New ContactInfoViewModel()}
                gotcontactdetails = tempACI.ShowDialog()
            End If
        End If
        Return triedgettingcontactdetails
    End Function

    Friend Shared Sub SendKeyRequestEmail(List_authKeyViewModel As List(Of AuthKeyViewModel))
        ' Nothing is sent without contact details, since the email body is built from them.
        If gotcontactdetails = True Then
            ' send email with info 
            If List_authKeyViewModel.Where(Function(a As AuthKeyViewModel) a.SendKeyRequestAsEmail = True).Count > 0 Then
                Dim emailstr As New Text.StringBuilder

                ' "%0A" is a percent-encoded line feed. The domain comes from the first instance
                ' in the list, whether or not that instance is flagged.
                emailstr.Append(String.Format("Key request for the following sip domain:%0A%0A{0}%0A%0A", List_authKeyViewModel.FirstOrDefault()?.SipDomain))
                emailstr.Append("Products:%0A")
                For Each a As AuthKeyViewModel In List_authKeyViewModel.Where(Function(x) x.SendKeyRequestAsEmail = True)
                    emailstr.Append(String.Format("{0}%0A", a.AppsFeatures.ToString()))
                    ' Clearing the flag keeps the same feature out of later request emails.
                    a.SendKeyRequestAsEmail = False
                Next
                emailstr.Append("%0A")
                emailstr.Append(String.Format("Contact Name: {0}%0A", Purchaser_ContactName))
                emailstr.Append(String.Format("Contact Email: {0}%0A", Purchaser_ContactEmail))
                emailstr.Append(String.Format("Contact Phone: {0}%0A", Purchaser_ContactPhone))
                emailstr.Append(String.Format("Contact Type: {0}%0A%0A", Purchaser_ContactType))
                emailstr.Append("Thanks")

                HelperFunctions.GenerateEmail("keyrequests@vendor.example", "Application Key request", emailstr.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' A fire-and-forget refresh. GettingKey stays True while the request is out, which hides the
    ''' ad and the register button through their chains; Finally resets it even when the request
    ''' fails.
    ''' </summary>
    Friend Overloads Async Sub GetAuthKeyBackground()
        Try
            Me.GettingKey = True

            Dim loginfo_AttendantPro As LogInfo_AttendantPro = GetUserInfo()

            Dim tempKeyReturn As KeyReturn = Await MainViewModel.reg.GetKeyAsync(AppsFeatures.ToString(), SipDomain, My.Application.Info.Version.Major, loginfo_AttendantPro)

            If tempKeyReturn?.KeyExists Then
                ' The key is written only when it changed, which avoids a settings write and
                ' change notification when the service returns the stored key. Writing it does not
                ' rerun ValidateKey.
                If Not AuthorizationKey = tempKeyReturn.Key Then
                    AuthorizationKey = tempKeyReturn.Key
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "Error getting key in the background.")
        Finally
            Me.GettingKey = False
        End Try
    End Sub

End Class
