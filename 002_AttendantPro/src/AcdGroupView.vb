' Wraps one AcdGroup snapshot as a bindable view that exposes its sign-in state, call-queue
' figures and agent list, and raises PropertyChanged so bound controls update. Instances come only
' from Create, which builds one AcdAgentView per agent at construction. Refresh swaps in a newer
' group snapshot and announces the properties derived from it. Setting IsSignedIn sends the
' request through RGSManager.Current, keyed by the group Id.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports AttendantPro.RGS

Public Class AcdGroupView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Filled once at construction, one AcdAgentView per entry of the group's AllAgents and in the
    ''' same order. Refresh does not rebuild it.
    ''' </summary>
    Private ReadOnly m_agents As ObservableCollection(Of AcdAgentView)
    ''' <summary>
    ''' The current snapshot that every getter reads. Refresh replaces it, so values are only as
    ''' fresh as the last group passed in.
    ''' </summary>
    Private group As AcdGroup

    Public ReadOnly Property Agents As ObservableCollection(Of AcdAgentView)
        Get
            Return m_agents
        End Get
    End Property

    Public ReadOnly Property CanSignIn As Boolean
        Get
            Return group.CanSignIn
        End Get
    End Property

    Public ReadOnly Property Diagnostics As String
        Get
            ' Builds one line per value, ending each line with CRLF. SignInState is printed as its
            ' raw enum value, not as a Boolean.
            Dim sb As New StringBuilder()
            sb.AppendLine(Me.group.Name)
            sb.AppendLine(Me.group.Id.ToString())
            sb.AppendFormat("IsSignedIn: {0}" & vbCrLf, Me.group.SignInState)
            sb.AppendFormat("CanSignIn: {0}" & vbCrLf, Me.group.CanSignIn)
            sb.AppendFormat("NumberOfCallswaiting {0}" & vbCrLf, Me.group.NumberOfCallsWaiting)
            sb.AppendFormat("LongestWaitingTime {0}" & vbCrLf, Me.group.LongestWaitingTime)
            Return sb.ToString()
        End Get
    End Property

    Friend ReadOnly Property Id As Guid
        Get
            Return group.Id
        End Get
    End Property

    Public ReadOnly Property IsRinging As Boolean
        Get
            ' For example, 0 waiting calls gives False and 3 gives True.
            Return group.NumberOfCallsWaiting > 0
        End Get
    End Property

    ''' <summary>
    ''' True if the agent is signed into the group, sets the value by calling
    ''' RGSManager.SignInSingle or RGSManager.SignOutSingle.
    ''' </summary>
    Public Property IsSignedIn As Boolean
        Get
            Return group.SignInState = SignInState.SignedIn
        End Get
        Set(value As Boolean)
            ' The request goes to RGSManager.Current by group Id. The getter still reads
            ' SignInState from the stored group.
            If value Then
                RGSManager.Current.SignInSingle(Me.Id)
            Else
                RGSManager.Current.SignOutSingle(Me.Id)
            End If
            ' The status and icon are derived from IsSignedIn, so all three names are raised
            ' together for their bindings to update.
            RaisePropertyChanged("IsSignedIn")
            RaisePropertyChanged("IsSignedIn_Status")
            RaisePropertyChanged("IsSignedIn_IconUri")
        End Set
    End Property

    Public ReadOnly Property IsSignedIn_IconUri As Uri
        Get
            Return LyncHelpers.GetLyncContAvailImageURI(IsSignedIn_Status, PresenceIconType.Square)
        End Get
    End Property

    Public ReadOnly Property IsSignedIn_Status As PresenceIconStatus
        Get
            ' If reading IsSignedIn throws, for example because group is Nothing, this returns
            ' Unknown instead of DND.
            Try
                If Me.IsSignedIn Then
                    Return PresenceIconStatus.Available
                Else
                    Return PresenceIconStatus.DND
                End If
            Catch ex As Exception
                Return PresenceIconStatus.Unknown
            End Try
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return group.Name
        End Get
    End Property

    Public ReadOnly Property NumberOfCallsWaiting As Integer
        Get
            Return group.NumberOfCallsWaiting
        End Get
    End Property

    Public ReadOnly Property LongestWaitingTime As Integer
        Get
            Return group.LongestWaitingTime
        End Get
    End Property

    Public ReadOnly Property ToolTip As String
        Get
            Dim sb As New StringBuilder()
            sb.AppendLine("Agent Group Info")
            sb.AppendLine(Me.group.Name)
            sb.AppendFormat("IsSignedIn: {0}", Me.IsSignedIn)
            sb.AppendLine()
            sb.AppendFormat("NumberOfCallswaiting: {0}", Me.group.NumberOfCallsWaiting)
            sb.AppendLine()
            sb.AppendFormat("LongestWaitingTime: {0}", Me.group.LongestWaitingTime)
            sb.AppendLine()
            sb.AppendFormat("IsRinging: {0}", Me.IsRinging)
            sb.AppendLine()
            sb.AppendFormat("NumberOfAgents: {0}", Me.group.NumberOfAgents)
            sb.AppendLine()
            sb.AppendLine("AllAgents:")
            Dim i As Integer = 1
            For Each agent In Me.group.AllAgents
                ' The null-conditional operator writes an empty indented line for a Nothing agent
                ' instead of throwing.
                sb.AppendLine(String.Format("  {0}", agent?.DisplayName))
                i += 1
            Next

            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Private, so Create is the only way to build an instance.
    ''' </summary>
    Private Sub New(ByVal group As AcdGroup)
        Me.group = group
        Me.m_agents = New ObservableCollection(Of AcdAgentView)()
        LoadAgents(group)
    End Sub

    Friend Shared Function Create(ByVal group As AcdGroup) As AcdGroupView
        Return New AcdGroupView(group)
    End Function

    Private Sub LoadAgents(ByVal group As AcdGroup)
        ' Clearing first means a repeated call cannot leave duplicate agent views.
        m_agents.Clear()
        For i As Integer = 0 To group.AllAgents.Length - 1
            Dim agentView As AcdAgentView = AcdAgentView.Create(group.AllAgents(i))
            m_agents.Add(agentView)
        Next
    End Sub

    Private Sub RaisePropertyChanged(ByVal propertyName As String)
        ' The string must match a property name exactly, or bound views ignore the notification.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only these seven names are announced. A new property that reads group must be added here for
    ''' bindings to see changes.
    ''' </summary>
    Public Sub Refresh(ByVal group As AcdGroup)
        Me.group = group
        RaisePropertyChanged("IsSignedIn")
        RaisePropertyChanged("IsSignedIn_Status")
        RaisePropertyChanged("IsSignedIn_IconUri")
        RaisePropertyChanged("NumberOfCallsWaiting")
        RaisePropertyChanged("IsRinging")
        RaisePropertyChanged("ToolTip")
        RaisePropertyChanged("LongestWaitingTime")
    End Sub
End Class
