Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.IdentityModel.Clients.ActiveDirectory

''' <summary>
''' Token cache kept in a file (encrypted for the current Windows user), by default in the program's folder, so
''' sign-ins last across runs.
''' </summary>
Public Class ADFSTokenFileCache
    Inherits TokenCache

    Private Const DefaultFileName As String = "TokenCache.dat"
    Private Shared ReadOnly FileLock As New Object
    Private ReadOnly CacheFilePath As String

    ''' <summary>
    ''' An empty path means the default file in the program's folder.
    ''' </summary>
    Public Sub New(filePath As String)
        CacheFilePath = If(String.IsNullOrEmpty(filePath), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultFileName), filePath)
        BeforeAccess = AddressOf BeforeAccessNotification
        AfterAccess = AddressOf AfterAccessNotification
        BeforeAccessNotification(Nothing)
    End Sub

    Public Overrides Sub Clear()
        MyBase.Clear()
        SyncLock FileLock
            File.Delete(CacheFilePath)
        End SyncLock
    End Sub

    Private Sub BeforeAccessNotification(args As TokenCacheNotificationArgs)
        SyncLock FileLock
            Deserialize(If(File.Exists(CacheFilePath), ProtectedData.Unprotect(File.ReadAllBytes(CacheFilePath), Nothing, DataProtectionScope.CurrentUser), Nothing))
        End SyncLock
    End Sub

    Private Sub AfterAccessNotification(args As TokenCacheNotificationArgs)
        If HasStateChanged Then
            SyncLock FileLock
                File.WriteAllBytes(CacheFilePath, ProtectedData.Protect(Serialize(), Nothing, DataProtectionScope.CurrentUser))
                HasStateChanged = False
            End SyncLock
        End If
    End Sub
End Class
