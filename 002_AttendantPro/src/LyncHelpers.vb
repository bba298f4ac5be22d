Imports System.IO
Imports Microsoft.Lync.Model
Imports Microsoft.Win32

''' <summary>
''' Shared helpers around the Lync client: presence icons, endpoint texts, the program's folders,
''' the client's registry key and call forwarding.
''' </summary>
Public Module LyncHelpers

    Public Enum FolderType
        CurrentUser
        AllUsers
        CurrentUserLocal
    End Enum

#Region "Presence"
    ''' <summary>
    ''' Maps an availability (by its SDK name) and activity to the icon status of that name:
    ''' Free is Available, Busy, DoNotDisturb is DND, Away is BeRightBack when the activity says so,
    ''' Offline. A status the icon set does not name gives Unknown.
    ''' </summary>
    Public Function GetLyncContAvailType(availability As ContactAvailability, activityId As String) As PresenceIconStatus
        Dim name = availability.ToString()
        Select Case name
            Case "Free", "FreeIdle"
                name = "Available"
            Case "BusyIdle"
                name = "Busy"
            Case "DoNotDisturb"
                name = "DND"
            Case "Away"
                If String.Equals(activityId, "BeRightBack", StringComparison.OrdinalIgnoreCase) Then name = "BeRightBack"
        End Select
        If Not [Enum].GetNames(GetType(PresenceIconStatus)).Contains(name) Then Return PresenceIconStatus.Unknown
        Return [Enum].Parse(GetType(PresenceIconStatus), name)
    End Function

    Public Function GetLyncContAvailImageURI(availability As ContactAvailability, activityId As String, iconType As PresenceIconType) As Uri
        Return GetLyncContAvailImageURI(GetLyncContAvailType(availability, activityId), iconType)
    End Function

    ''' <summary>
    ''' Square icons are /images/AvailabilityIcons/{status}-icon.png; photo frames sit in its Photo
    ''' subfolder under the same names.
    ''' </summary>
    Public Function GetLyncContAvailImageURI(status As PresenceIconStatus, iconType As PresenceIconType) As Uri
        Dim folder = If(iconType = PresenceIconType.Photo, "/images/AvailabilityIcons/Photo/", "/images/AvailabilityIcons/")
        Return New Uri($"{folder}{status.ToString().ToLowerInvariant()}-icon.png", UriKind.RelativeOrAbsolute)
    End Function
#End Region

#Region "Endpoints"
    ''' <summary>
    ''' The endpoint's display name, or its URI, without the sip:/tel: scheme and URI parameters.
    ''' Takes a ContactEndpoint or a ContactEndpointViewModel; Nothing gives an empty string.
    ''' </summary>
    Public Function ConvertEndpointUriToFriendlyUri(endpoint As Object) As String
        If endpoint Is Nothing Then Return String.Empty
        Dim s As String = If(String.IsNullOrWhiteSpace(endpoint.DisplayName), endpoint.Uri, endpoint.DisplayName)
        Return Text.RegularExpressions.Regex.Replace(If(s, String.Empty), "^(sip|tel):|;.*$", String.Empty, Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The context-menu icon named after the endpoint's type (ContactEndpoint_Lync, _WorkPhone, ...);
    ''' NotSet when the icon set has none for it.
    ''' </summary>
    Public Function GetEndpointIconType(endpoint As Object) As ContextMenuIcons
        Dim icon As ContextMenuIcons = ContextMenuIcons.NotSet
        If endpoint IsNot Nothing Then [Enum].TryParse("ContactEndpoint_" & endpoint.Type.ToString(), icon)
        Return icon
    End Function

    Public Function ListOfContactInformationTypes_All() As IEnumerable(Of ContactInformationType)
        Return [Enum].GetValues(GetType(ContactInformationType)).Cast(Of ContactInformationType)().ToList()
    End Function
#End Region

#Region "Folders"
    ''' <summary>
    ''' The program's folder under the roaming (CurrentUser), local (CurrentUserLocal) or common
    ''' (AllUsers) application data folder.
    ''' </summary>
    Public Function GetBaseFolderPath(ft As FolderType) As String
        Dim root = Environment.SpecialFolder.ApplicationData
        If ft = FolderType.AllUsers Then root = Environment.SpecialFolder.CommonApplicationData
        If ft = FolderType.CurrentUserLocal Then root = Environment.SpecialFolder.LocalApplicationData
        Dim appFolder = If(Application.AppIs(Application.Apps.CallMonitorPro), "Call Monitor Pro", "Attendant Pro")
        Return Path.Combine(Environment.GetFolderPath(root), "Milevex Technologies LLC", appFolder)
    End Function

    ''' <summary>
    ''' The subfolder of the base folder, created when missing (a folder that cannot be created,
    ''' e.g. for all users without rights, is still returned).
    ''' </summary>
    Private Function GetSubFolder(ft As FolderType, name As String) As String
        Return Created(Path.Combine(GetBaseFolderPath(ft), name))
    End Function

    Private Function Created(folder As String) As String
        Try
            Directory.CreateDirectory(folder)
        Catch ex As Exception
        End Try
        Return folder
    End Function

    Public Function GetFolderPath_Contacts(ft As FolderType) As String
        Return GetSubFolder(ft, "Contacts")
    End Function

    Public Function GetFolderPath_CDR() As String
        Return GetSubFolder(FolderType.CurrentUser, "Call Reporting")
    End Function

    ''' <summary>The folder of the local SQLite cache and store.</summary>
    Public Function GetFolderPath_TalsaRen() As String
        Return GetSubFolder(FolderType.CurrentUserLocal, "Data")
    End Function

    ''' <summary>The RecordingsFolderPath setting, or Recordings in the local base folder.</summary>
    Public Function GetFolderPath_Recordings() As String
        If String.IsNullOrWhiteSpace(My.Settings.RecordingsFolderPath) Then Return GetSubFolder(FolderType.CurrentUserLocal, "Recordings")
        Return Created(My.Settings.RecordingsFolderPath)
    End Function
#End Region

#Region "Lync client"
    ''' <summary>
    ''' The registry path (HKEY_CURRENT_USER\...\Lync\, ending in "\") of the newest installed
    ''' Lync/Skype for Business client, or an empty string when none is installed.
    ''' </summary>
    Public Function GetLyncClientRegistryString() As String
        For Each version In {"16.0", "15.0"}
            Using key = Registry.CurrentUser.OpenSubKey($"Software\Microsoft\Office\{version}\Lync")
                If key IsNot Nothing Then Return $"HKEY_CURRENT_USER\Software\Microsoft\Office\{version}\Lync\"
            End Using
        Next
        Return String.Empty
    End Function

    ' The client SDK cannot change call forwarding, so these go through UCWA.
    Public Function CallForwarding_TurnOff() As Task(Of UcwaAppOperationResult)
        Return UCWAManager.Current.SetMyCallForwarding(ForwardingTypeEnum.Off)
    End Function

    Public Function CallForwarding_ToVoicemail() As Task(Of UcwaAppOperationResult)
        Return UCWAManager.Current.SetMyCallForwarding(ForwardingTypeEnum.Voicemail)
    End Function

    Public Function CallForwarding_ToCustom(destination As String) As Task(Of UcwaAppOperationResult)
        Return UCWAManager.Current.SetMyCallForwarding(ForwardingTypeEnum.Custom, destination)
    End Function
#End Region

End Module
