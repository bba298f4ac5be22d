Imports System.ComponentModel
Imports System.Deployment.Application
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports TalsaRen.Model
Imports TalsaRen.Repo
Imports AttendantPro.LCRegistration
Imports CredentialManagement
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model.Extensibility
Imports Microsoft.Win32
Imports MvvmNotificationChainer
Imports Microsoft.Lync.Controls

Partial Public NotInheritable Class MainViewModel
    Inherits ObservableObject

#Region "Private Instance Variables"

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Handler with no arguments, used to signal that a conversation view needs refreshing.
    ''' </summary>
    Friend Delegate Sub ConversationViewRefreshEventHandler()
    Friend Delegate Sub CustomContactTextChangedEventHandler(PropertyName As String)

#End Region

#Region "Command Functions"

    ''' <summary>
    ''' Picks one of two update paths. A ClickOnce install updates itself in place. Any other
    ''' install asks the registration service for newer releases and downloads the newest installer.
    ''' Progress and completion arrive through the attached event handlers, not through this method.
    ''' </summary>
    Private Async Sub UpdateApplicationExecute()
        logger.LogToNLog("Get Product Updates for application", String.Empty, NLog.LogLevel.Info, LoggingHelper.LogSource.User)

        If IsClickOnceDeployed Then
            logger.Debug("Downloading ClickOnce update.")
            Try
                Dim ad = ApplicationDeployment.CurrentDeployment
                ' The handlers are attached before UpdateAsync starts, so no progress or
                ' completion event can be missed.
                AddHandler ad.UpdateCompleted, AddressOf AD_UpdateCompleted
                AddHandler ad.UpdateProgressChanged, AddressOf AD_UpdateProgressChanged

                ' UpdatingApp is set just before the update begins. In the download path it is set
                ' only once a download is actually started.
                UpdatingApp = True
                ad.UpdateAsync()
            Catch ex As Exception
                logger.Error(ex, "Could not get update.  {0}", ex.Message)
            End Try
        Else
            Try
                Dim releases = Await reg.GetNewAppReleasesAsync("AttendantPro", Application.GetAppVersion())
                Dim productLicenseTable As Release() = releases
                ' An empty release list means no newer version, and nothing further happens.
                If productLicenseTable.Count > 0 Then

                    ' Sorting by AppVersion descending makes the first item the release with the
                    ' greatest version, for example 2.3 ahead of 2.1.
                    Dim currentRelease = (From c In productLicenseTable
                                Order By c.AppVersion Descending).FirstOrDefault()
                    If Not String.IsNullOrEmpty(currentRelease.DownloadURL) Then

                        Dim productMSIDownload = New Uri(currentRelease.DownloadURL)
                        ' The last segment of the URL path becomes the local file name, so a path
                        ' ending in /files/setup.msi saves as setup.msi.
                        Dim msiFileName As String = productMSIDownload.Segments.LastOrDefault()
                        Dim downloadFolder As String = KnownFolders.Downloads.Path
                        ' If the Downloads folder path is empty, the user's temp folder is used
                        ' instead.
                        downloadFolder = If(Not String.IsNullOrEmpty(downloadFolder), downloadFolder, Path.GetTempPath())
                        If (Not String.IsNullOrEmpty(msiFileName) AndAlso Not String.IsNullOrEmpty(downloadFolder)) Then
                            Dim downloadFile As String = Path.Combine(downloadFolder, msiFileName)

                            Dim client = New WebClient()
                            AddHandler client.DownloadFileCompleted, AddressOf MSI_DownloadCompleted
                            AddHandler client.DownloadProgressChanged, AddressOf MSI_DownloadProgressChanged

                            UpdatingApp = True
                            ' The source Uri and target path are passed together as the WebClient
                            ' user state, so the completion handler can read both from its event
                            ' arguments.
                            client.DownloadFileAsync(productMSIDownload, downloadFile, Tuple.Create(productMSIDownload, downloadFile))
                        End If
                    End If
                End If
            Catch exAll As Exception
                logger.Error(exAll, "Could not check for new version of the application. Reason: {0}", exAll.Message)
            End Try

        End If
    End Sub

    Private Async Sub OpenHelpExecute()
        Try
            Await Help.ShowHelp()
        Catch ex As Exception
            logger.Error(ex, "Could not show help.  {0}", ex.Message)
        End Try
    End Sub

    Private Async Sub MeetNowExecute()
        ' The meeting is started first, and then its instant message modality is connected, so the
        ' conversation opens with chat available.
        Dim conv = Await _automation.MeetNowAsync()
        Await conv.Conversation.Modalities(ModalityTypes.InstantMessage).ConnectAsync()
    End Sub

    ''' <summary>
    ''' Each read creates a new command, and it can run only while _repo is set. The three Remove
    ''' commands differ only in the contact type whose records are all deleted from the repository.
    ''' </summary>
    Public ReadOnly Property RemoveGALContacts As ICommand
        Get
            Return New RelayCommand(Async Sub()
                                        Await _repo.DeleteAllContacts(Of ContactExternal_GAL)()
                                    End Sub, Function() _repo IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property RemovePFContacts As ICommand
        Get
            Return New RelayCommand(Async Sub()
                                        Await _repo.DeleteAllContacts(Of ContactExternal_PF)()
                                    End Sub, Function() _repo IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property RemovePOCContacts As ICommand
        Get
            Return New RelayCommand(Async Sub()
                                        Await _repo.DeleteAllContacts(Of ContactExternal_POC)()
                                    End Sub, Function() _repo IsNot Nothing)
        End Get
    End Property

#End Region

End Class
