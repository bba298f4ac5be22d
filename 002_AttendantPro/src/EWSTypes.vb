Imports Microsoft.Exchange.WebServices.Data

Public Enum EWSAuthenticationMethod
    Automatic
    OAuth
End Enum

Partial Public NotInheritable Class EWSManager

    ''' <summary>
    ''' A folder watched by the streaming subscription, by unique id and mailbox.
    ''' </summary>
    Private Class EWSFolder
        Public Property ID As String
        Public Property Mailbox As String
        Public Property Type As AP_EWSFolderType
    End Class

    ''' <summary>
    ''' One mailbox's streaming subscription: what it asks for, and the subscription once made.
    ''' </summary>
    Private Class EWSSubscription
        Public Property EmailAddress As String
        Public Property EwsEventTypes As EventType()
        Public Property EwsFolderIds As IEnumerable(Of FolderId)
        Public Property EwsSubscription As StreamingSubscription
    End Class

    ''' <summary>
    ''' A calendar entry as read from Exchange, before it is split into days.
    ''' </summary>
    Private Class AgendaItem
        Public Property Start As Date
        Public Property [End] As Date
        Public Property Subject As String
        Public Property FreeBusyStatus As LegacyFreeBusyStatus
        Public Property AllDay As Boolean
    End Class
End Class
