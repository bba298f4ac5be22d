' Moves this contact between contact-list groups and looks up a contact endpoint for a call type.
' Each does its work only after the asynchronous setup it depends on has finished.
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Threading
Imports System.Xaml.Schema
Imports TalsaRen.Model
Imports AttendantPro.My.Resources
Imports Com.PhilChuang.Utils.MvvmNotificationChainer
Imports MahApps.Metro.IconPacks
Imports MahApps.Metro.SimpleChildWindow
Imports MicroMvvm
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Group
Imports Microsoft.VisualBasic.CompilerServices
Imports Nito.AsyncEx

Partial Public Class ContactViewModel
    Inherits ObservableObject

#Disable Warning BC42301
#Disable Warning BC42353
    Private Async Function MoveContact(fromgroup As Group, togroup As Group) As Task
#Enable Warning BC42353
#Enable Warning BC42301
        ' Starts initialization only when no initialization task exists yet, so later moves await
        ' the task already there instead of starting another.
        If LyncContactInitialization Is Nothing Then
            InitializeLyncContactAndPropertiesFromContactExternal(CancellationToken.None)
        End If
        Await LyncContactInitialization
        ' Nothing happens when the contact did not resolve or either group is missing; the move
        ' call takes the target group first and the source group second.
        If Not LyncContact Is Nothing AndAlso Not fromgroup Is Nothing AndAlso Not togroup Is Nothing Then
            Await LyncContact.MoveToGroupAsync(togroup, fromgroup)
        End If
    End Function

    Private Enum ContactPropertyRetrievalType
        AlwaysRetrieveFromLync
        LocalCache_BatchMode
        LocalCache_SingleMode
    End Enum


    Public Async Function GetContactEndpointAsync(CallType As ContactCallType) As Task(Of ContactEndpoint)
        ' Waits for any pending endpoint-list build so the synchronous lookup below runs against
        ' the finished list; with no build task it looks up at once.
        If Not _buildContactEndpointVMListTask Is Nothing Then Await _buildContactEndpointVMListTask
        Return GetContactEndpoint(CallType)
    End Function

End Class
