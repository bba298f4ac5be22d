' Recovers per-user settings files that fail to load, using a .bak copy kept beside each file.
' BackupUserSettingsFiles saves the roaming and the local user configuration to those copies.
' HealUserSettingsFiles later checks both levels and, for a file that throws on load, restores the
' copy or else deletes the file. IsUserSettingsCorrupt only reports whether either level throws,
' letting other exceptions through.
Imports System.Configuration
Imports System.IO

Public Module SettingsFileRecovery
    Public Sub HealUserSettingsFiles()
        HealUserSettings(ConfigurationUserLevel.PerUserRoaming)
        HealUserSettings(ConfigurationUserLevel.PerUserRoamingAndLocal)
    End Sub

    ''' <summary>
    ''' ex.Filename names the file that failed to parse, and it is deleted only when no backup could
    ''' be copied over it. The Exists check after the Try also covers a settings file that is simply
    ''' missing, restoring it when a backup exists.
    ''' </summary>
    Private Sub HealUserSettings(configlevel As ConfigurationUserLevel)
        Dim settingsFile As String

        Try
            settingsFile = GetUserSettingsFile(configlevel)
        Catch ex As ConfigurationException
            settingsFile = ex.Filename

            If File.Exists(settingsFile) AndAlso Not RestoreUserSettings(settingsFile) Then File.Delete(settingsFile)
        End Try

        If Not File.Exists(settingsFile) Then
            RestoreUserSettings(settingsFile)
        End If
    End Sub

    Public Function IsUserSettingsCorrupt() As Boolean
        Try
            GetUserSettingsFile(ConfigurationUserLevel.PerUserRoaming)
            GetUserSettingsFile(ConfigurationUserLevel.PerUserRoamingAndLocal)
            Return False
        Catch ex As ConfigurationException
            Return True
        End Try
    End Function

    Private Function GetUserSettingsFile(configlevel As ConfigurationUserLevel) As String
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(configlevel) 'Throws exception if the file is corrupted.
        'Evidently this function doesn't throw the exception if the file doesn't exist.
        Return config.FilePath
    End Function

    Private Function GetBackupFile(settingsPath As String) As String
        Return settingsPath & ".bak"
    End Function

    Public Sub BackupUserSettingsFiles()
        BackupUserSettings(ConfigurationUserLevel.PerUserRoaming)
        BackupUserSettings(ConfigurationUserLevel.PerUserRoamingAndLocal)
    End Sub

    ''' <summary>
    ''' Any error, including a current file too corrupt to open, is swallowed before SaveAs runs, so
    ''' the earlier backup stays in place instead of being overwritten.
    ''' </summary>
    Private Sub BackupUserSettings(configlevel As ConfigurationUserLevel)
        Try
            Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(configlevel)
            config.SaveAs(GetBackupFile(config.FilePath))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For user.config the source is user.config.bak. Returns False and changes nothing when that
    ''' copy is absent; otherwise overwrites the target, and copy errors propagate to the caller.
    ''' </summary>
    Private Function RestoreUserSettings(settingsFile As String) As Boolean
        Dim backupSettingsFile As String = GetBackupFile(settingsFile)

        If Not File.Exists(backupSettingsFile) Then Return False

        File.Copy(backupSettingsFile, settingsFile, True)

        Return True
    End Function

    Public Sub HealPreviousVersionUserSettingsFile(corruptSettingsFilePath As String)
        If String.IsNullOrWhiteSpace(corruptSettingsFilePath) Then
            Throw New ArgumentException("FilePath cannot be empty.", NameOf(corruptSettingsFilePath))
        End If

        If Not RestoreUserSettings(corruptSettingsFilePath) Then
            File.Delete(corruptSettingsFilePath)
        End If
    End Sub
End Module
