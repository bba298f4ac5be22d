''' <summary>
''' contact records from different sources, like Lync Client, Text File, GAL or Personal Contacts
''' </summary>
Public MustInherit Class ContactExternal
    Public Property DisplayName As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property SipAddress As String
    Public Property EmailAddress As String
    Public Property WorkPhone As String
    Public Property MobilePhone As String
    Public Property JobTitle As String
    Public Property Department As String
    Public Property Company As String
    Public Property Location As String
    Public Property Office As String
    Public Property AssistantName As String
    ''' <summary>
    ''' Each subclass sets this in its constructor; a record built without one keeps Unknown.
    ''' </summary>
    Protected _contactType As ContactTypeEnum = ContactTypeEnum.Unknown



    Public ReadOnly Property ContactType As ContactTypeEnum
        Get
            Return _contactType
        End Get
    End Property

    ''' <summary>
    ''' Depending on the source for the contact record, the destination address could be 
    ''' any one of four values: SIP address, email, Office phone or Office mobile.
    ''' If provided, use the SIP address first; else test each one in order.
    ''' </summary>
    Public ReadOnly Property LyncSipAddress As String
        Get
            ' Nothing and empty strings are skipped, but whitespace-only text counts as a value.
            ' If all four are empty, Nothing is returned. A record with only MobilePhone set
            ' yields MobilePhone.
            Return {SipAddress, EmailAddress, WorkPhone, MobilePhone}.FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s))
        End Get
    End Property

    Public Enum ContactTypeEnum
        Unknown
        TextFile
        ExchangeGAL
        ExchangePF
    End Enum

End Class
