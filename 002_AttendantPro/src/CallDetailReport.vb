Imports TalsaRen.Model
Imports Humanizer.DateTimeHumanizeStrategy
Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Conversation


''' <summary>
''' One handled call as shown by the desk, built empty or from a stored CallDetailRecord.
''' </summary>
Public Class CallDetailReport

    ''' <summary>
    ''' The provider specific generated unique identification for a call. 
    ''' </summary>
    ''' <value></value>
    Public Property CallID As String = String.Empty

    ''' <summary>
    ''' The tenant representing the service plans and subscribed resources.
    ''' </summary>
    ''' <value></value>
    Public Property TenantDomain As String = String.Empty


    ''' <summary>
    ''' Address of the call attendant.
    ''' </summary>
    ''' <value></value>
    Public Property AttendantUser As String = String.Empty


    ''' <summary>
    ''' Originator Caller ID
    ''' </summary>
    ''' <value></value>
    Public Property CallerName As String = String.Empty

    ''' <summary>
    ''' Caller's telephone number if the caller was from outside of the organization or the address if the caller was from inside of the organization. 
    ''' </summary>
    ''' <value></value>
    Public Property CallerUri As String = String.Empty

    ''' <summary>
    ''' Office 365 account of the targeted user or Resource Account that was called based on the dial plan.
    ''' </summary>
    ''' <value></value>
    Public Property CalleeName As String = String.Empty

    ''' <summary>
    ''' Callee's telephone number if the callee had assigned an Office 365 phone number and the call routed via PSTN. 
    ''' </summary>
    ''' <value></value>
    Public Property CalleeUri As String = String.Empty


    ''' <summary>
    ''' The date time the call started from the Call Agent perspective which started the call. 
    ''' </summary>
    ''' <value></value>
    Public Property StartDateTime As Date

    ''' <summary>
    ''' The time the call ended. 
    ''' </summary>
    ''' <value></value>
    Public Property EndDateTime As Date


    ''' <summary>
    ''' The duration of time from the point of the call connected between originator and the targeted user with media flowing between. 
    ''' </summary>
    ''' <value></value>
    Public Property CallLength As TimeSpan

    ''' <summary>
    ''' The duration of time the call was ringing the targeted user.
    ''' </summary>
    ''' <value></value>
    Public Property RingTime As TimeSpan

    ''' <summary>
    ''' Accumulated time the call was in the held state.
    ''' </summary>
    ''' <value></value>
    Public Property HoldTime As TimeSpan

    ''' <summary>
    ''' Represents the treatment of the call which maps into an enumeration that represents the supported treatments. 
    ''' </summary>
    ''' <value></value>
    Public Property ActionTaken As String = String.Empty

    ''' <summary>
    ''' The end point that the action taken.
    ''' </summary>
    ''' <value></value>
    Public Property ActionTargetUri As String = String.Empty

    ''' <summary>
    ''' Direction of the call, whether inbound to the queue or component of the call attendant or outbound when the call attendant plays a prompt or conversing with the targeted user. 
    ''' </summary>
    ''' <value></value>
    Public Property CallDirection As String = String.Empty

    ''' <summary>
    ''' Type of user or resource account that initiated routing to another user or resource account of the call.  
    ''' </summary>
    ''' <value></value>
    Public Property TransferredByType As String = String.Empty

    ''' <summary>
    ''' The user or resource account that initiated routing to another user or resource account of the call. 
    ''' </summary>
    ''' <value></value>
    Public Property TransferredBy As String = String.Empty

    ''' <summary>
    ''' Call connected between originator and the targeted user within a service.
    ''' </summary>
    ''' <value></value>
    Public Property Connected As Boolean = False


    ''' <summary>
    ''' Leaves the defaults: empty strings, Date.MinValue for both times, zero spans and Connected
    ''' False.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Copies every field of the stored record one to one, with CallIdentification going to CallID.
    ''' A Nothing string in the record replaces the String.Empty default, and a Nothing record
    ''' throws on the first access.
    ''' </summary>
    Sub New(cdr As CallDetailRecord)
        ActionTaken = cdr.ActionTaken
        ActionTargetUri = cdr.ActionTargetUri
        AttendantUser = cdr.AttendantUser
        CallDirection = cdr.CallDirection
        CalleeName = cdr.CalleeName
        CalleeUri = cdr.CalleeUri
        CallerName = cdr.CallerName
        CallerUri = cdr.CallerUri
        CallID = cdr.CallIdentification
        CallLength = cdr.CallLength
        Connected = cdr.Connected
        EndDateTime = cdr.EndDateTime
        HoldTime = cdr.HoldTime
        RingTime = cdr.RingTime
        StartDateTime = cdr.StartDateTime
        TenantDomain = cdr.TenantDomain
        TransferredBy = cdr.TransferredBy
        TransferredByType = cdr.TransferredByType
    End Sub

    Public Overrides Function ToString() As String
        Try
            ' CallDirection is padded to at least three characters so short values line up, but
            ' longer values are not cut. Each party prints as name and address joined by "-", so
            ' two empty parts print as "-". The spans use the default TimeSpan format, so 65
            ' seconds prints as 00:01:05.
            Return String.Format("{0} Caller:{1}; Callee:{2}; CallLength:{3}; RingTime:{4}; HoldTime:{5}; Action:{6}; ActionTarget:{7}", Me.CallDirection.PadRight(3), String.Join("-", CallerName, CallerUri), String.Join("-", CalleeName, CalleeUri), CallLength, RingTime, HoldTime, ActionTaken, ActionTargetUri)

        Catch ex As Exception
            ' A formatting failure gives an empty string instead of an exception. For example, a
            ' CallDirection of Nothing makes PadRight throw, and that exception lands here.
            Return String.Empty
        End Try

    End Function

End Class
