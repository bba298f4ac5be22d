''' <summary>
''' Plain data holders. They cover the details of an email reminder about a call, one contact's
''' stored note with its recent transferors, and a single transferor entry with its last transfer
''' time and transfer count.
''' </summary>
Public Class EmailMessageReminder
    Public Property ContactEmailToBeReminded As String
    Public Property ContactNameToBeReminded As String
    Public Property CallerName As String
    Public Property CallerNumber As String
    Public Property CallDate As String
    Public Property CallTime As String
    Public Property MyName As String
    Public Property ExchangeNote As String
End Class

Public Class EWS_Contact_DB
    Public Property ContactNote As String
    ''' <summary>
    ''' Starts as an empty list, so a new record can take transferors at once.
    ''' </summary>
    Public Property RecentTransferors As Immutable.ImmutableList(Of RecentTransferor) = Immutable.ImmutableList.Create(Of RecentTransferor)()
End Class

Public Class RecentTransferor
    Public Property sip As String
    ''' <summary>
    ''' Only enabled transferors are offered by the transfer adviser; a new one is enabled.
    ''' </summary>
    Public Property Enabled As Boolean = True
    ''' <summary>
    ''' Serves as the primary key when the oldest entry is chosen for eviction.
    ''' </summary>
    Public Property lasttransferred As Date
    Public Property transfercount As Integer
End Class
