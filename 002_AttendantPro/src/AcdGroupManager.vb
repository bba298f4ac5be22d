''' <summary>
''' Keeps one AcdGroupView for each response group the agent service last returned, and gives
''' RGSManager the ids of the groups to sign in or out of.
''' </summary>
Public NotInheritable Class AcdGroupManager
    Private Shared ReadOnly manager As New AcdGroupManager
    Private ReadOnly groups As New List(Of AcdGroupView)

    Public Shared ReadOnly Property Current As AcdGroupManager
        Get
            Return manager
        End Get
    End Property

    Private Sub New()
    End Sub

    Friend Sub ClearGroups()
        SyncLock groups
            groups.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A group seen before keeps its view, which is refreshed; groups no longer returned are dropped.
    ''' </summary>
    Friend Sub SetGroups(newgroups As RGS.AcdGroup())
        SyncLock groups
            Dim views As New List(Of AcdGroupView)
            For Each g In newgroups
                Dim v = groups.FirstOrDefault(Function(x) x.Id = g.Id)
                If v Is Nothing Then v = AcdGroupView.Create(g) Else v.Refresh(g)
                views.Add(v)
            Next
            groups.Clear()
            groups.AddRange(views)
        End SyncLock
    End Sub

    Friend Function GetSignedInGuid() As Guid()
        SyncLock groups
            Return groups.Where(Function(v) v.IsSignedIn).Select(Function(v) v.Id).ToArray()
        End SyncLock
    End Function

    Friend Function GetSignedOutGuid() As Guid()
        SyncLock groups
            Return groups.Where(Function(v) v.CanSignIn AndAlso Not v.IsSignedIn).Select(Function(v) v.Id).ToArray()
        End SyncLock
    End Function
End Class
