Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>The user32 calls that move, show and hide windows (the program's and the Lync client's).</summary>
Public Module Win32Interop

    Public Enum ShowWindowEnum
        Hide = 0
        ShowNormal = 1
        Minimize = 6
    End Enum

    Public Declare Function GetForegroundWindow Lib "user32" () As IntPtr
    Public Declare Function SetForegroundWindow Lib "user32" (hWnd As IntPtr) As Boolean
    Public Declare Function SetActiveWindow Lib "user32" (hWnd As IntPtr) As IntPtr
    Public Declare Function BringWindowToTop Lib "user32" (hWnd As IntPtr) As Boolean
    Public Declare Function ShowWindow Lib "user32" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    ''' <summary>Returns the thread id of the window's thread; the process id goes to processId.</summary>
    Public Declare Function GetWindowThreadProcessId Lib "user32" (hWnd As IntPtr, ByRef processId As IntPtr) As IntPtr
    Public Declare Function AttachThreadInput Lib "user32" (idAttach As IntPtr, idAttachTo As IntPtr, fAttach As Boolean) As Boolean

End Module

''' <summary>
''' The windows under a parent (top-level windows for IntPtr.Zero) whose class name and title
''' match the patterns (Nothing matches any), in Z order; maxCount 0 means no limit.
''' </summary>
Public Class FindWindow
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Declare Function EnumWindows Lib "user32" (callback As EnumWindowsProc, lParam As IntPtr) As Boolean
    Private Declare Function EnumChildWindows Lib "user32" (parent As IntPtr, callback As EnumWindowsProc, lParam As IntPtr) As Boolean
    Private Declare Auto Function GetClassName Lib "user32" (hWnd As IntPtr, text As StringBuilder, maxCount As Integer) As Integer
    Private Declare Auto Function GetWindowText Lib "user32" (hWnd As IntPtr, text As StringBuilder, maxCount As Integer) As Integer

    Public ReadOnly Property [Handles] As New List(Of IntPtr)

    Public Sub New(parent As IntPtr, maxCount As Integer, className As Regex, title As Regex)
        Dim callback As EnumWindowsProc =
            Function(hWnd, lParam)
                Dim cls As New StringBuilder(256), txt As New StringBuilder(512)
                GetClassName(hWnd, cls, cls.Capacity)
                GetWindowText(hWnd, txt, txt.Capacity)
                If (className Is Nothing OrElse className.IsMatch(cls.ToString())) AndAlso (title Is Nothing OrElse title.IsMatch(txt.ToString())) Then [Handles].Add(hWnd)
                Return maxCount <= 0 OrElse [Handles].Count < maxCount
            End Function
        If parent = IntPtr.Zero Then EnumWindows(callback, IntPtr.Zero) Else EnumChildWindows(parent, callback, IntPtr.Zero)
        GC.KeepAlive(callback)
    End Sub
End Class

Public NotInheritable Class EnumWindowsHelper
    Private Declare Function IsWindowVisible Lib "user32" (hWnd As IntPtr) As Boolean
    Private Declare Function IsIconic Lib "user32" (hWnd As IntPtr) As Boolean

    ''' <summary>One window, read live: whether it is visible and whether it is minimized.</summary>
    Public Class EnumWindowsItem
        Public ReadOnly Property Handle As IntPtr

        Public Sub New(handle As IntPtr)
            Me.Handle = handle
        End Sub

        Public ReadOnly Property Visible As Boolean
            Get
                Return IsWindowVisible(Handle)
            End Get
        End Property

        Public ReadOnly Property Iconic As Boolean
            Get
                Return IsIconic(Handle)
            End Get
        End Property
    End Class
End Class

Public NotInheritable Class Sounds
    Public Enum SoundEnum
        Click1
    End Enum

    ''' <summary>
    ''' Plays Sounds\{sound}.wav from the program folder when the PlayClickSound setting is on. A
    ''' missing file or sound device plays nothing.
    ''' </summary>
    Public Shared Sub PlaySound(sound As SoundEnum)
        If Not My.Settings.PlayClickSound Then Exit Sub
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sounds", sound.ToString() & ".wav")
        Try
            If IO.File.Exists(file) Then Call New System.Media.SoundPlayer(file).Play()
        Catch ex As Exception
        End Try
    End Sub
End Class

Public NotInheritable Class L10N
    ''' <summary>True when Windows was installed in an English language.</summary>
    Public Shared ReadOnly Property IsEnglishOS As Boolean
        Get
            Return CultureInfo.InstalledUICulture.TwoLetterISOLanguageName = "en"
        End Get
    End Property
End Class

Public NotInheritable Class KnownFolders
    Private Declare Unicode Function SHGetKnownFolderPath Lib "shell32" (ByRef id As Guid, flags As Integer, token As IntPtr, ByRef path As IntPtr) As Integer

    Public Shared ReadOnly Property Downloads As New KnownFolder(New Guid("374DE290-123F-4565-9164-39C4925E467B"))

    Public Class KnownFolder
        Private _id As Guid

        Public Sub New(id As Guid)
            _id = id
        End Sub

        ''' <summary>The folder's path, or Nothing where Windows cannot tell it.</summary>
        Public ReadOnly Property Path As String
            Get
                Dim p As IntPtr
                Try
                    If SHGetKnownFolderPath(_id, 0, IntPtr.Zero, p) = 0 Then Return Marshal.PtrToStringUni(p)
                Catch ex As Exception
                Finally
                    If p <> IntPtr.Zero Then Marshal.FreeCoTaskMem(p)
                End Try
                Return Nothing
            End Get
        End Property
    End Class
End Class

Public Class Help
    ''' <summary>Opens the manual: the HelpPath setting with the program's major.minor version for {0}.</summary>
    Public Shared Function ShowHelp() As Task
        Dim url = String.Format(My.Settings.HelpPath, GetType(Help).Assembly.GetName().Version.ToString(2))
        Return Task.Run(Sub() Process.Start(url))
    End Function
End Class
