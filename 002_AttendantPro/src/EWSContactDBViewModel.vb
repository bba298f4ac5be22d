' Holds one contact's Exchange-stored record, keyed by the SIP URI given at construction: a
' free-text note and a bounded list of recent transferors. Setting either property writes the
' whole record back through EWSManager.SaveOutlook_EWSContactDB and notifies bound views. Refresh
' swaps in a record loaded elsewhere without saving it.
Imports MicroMvvm

Public Class EWSContactDBViewModel : Inherits ObservableObject
    Private ews_savecontactnotetask As Task(Of Boolean)


    Private cdb As New EWS_Contact_DB

    Private _SipURI As String
    Public ReadOnly Property SipURI As String
        Get
            Return _SipURI
        End Get
    End Property

    ''' <summary>
    ''' Private so that every instance has the SIP URI that SaveDB uses as its storage key.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(sipuri As String)
        _SipURI = sipuri
    End Sub

    Public Property ContactNote As String
        Get
            Return cdb?.ContactNote
        End Get
        Set
            cdb.ContactNote = Value
            SaveDB()
            RaisePropertyChanged
        End Set
    End Property

    Public Property RecentTransferors As Immutable.ImmutableList(Of RecentTransferor)
        Get
            Return cdb?.RecentTransferors
        End Get
        Private Set
            cdb.RecentTransferors = Value
            SaveDB()
            RaisePropertyChanged
        End Set
    End Property

    ''' <summary>
    ''' A Nothing record is ignored, so the previously loaded note and list stay in place.
    ''' </summary>
    Friend Sub Refresh(ews_cdb As EWS_Contact_DB)
        If ews_cdb Is Nothing Then Return
        cdb = ews_cdb
        RaisePropertyChanged("ContactNote")
        RaisePropertyChanged("RecentTransferors")
    End Sub

    ''' <summary>
    ''' A new sip is added with count 1, and the list first evicts the entry with the earliest
    ''' lasttransferred (lowest transfercount on a tie) once it holds
    ''' TransferAdvisor_NumberOfRecentTransferorsToSave entries. A known sip is replaced by a copy
    ''' with its time set to now and its count plus one.
    ''' </summary>
    Friend Sub SetRecentTransferors(transferorsip As String)
        If RecentTransferors Is Nothing Then
            cdb.RecentTransferors = Immutable.ImmutableList.Create(Of RecentTransferor)
        End If

        Dim existingtransferor = RecentTransferors?.FirstOrDefault(Function(r) r.sip = transferorsip)
        If existingtransferor Is Nothing Then
            '' transferor was not found.
            ''If the cache is at it's max, pop one off before adding new
            If RecentTransferors.Count >= My.Settings.TransferAdvisor_NumberOfRecentTransferorsToSave Then
                Dim oldesttransferor = RecentTransferors.OrderBy(Function(r) r.lasttransferred).ThenBy(Function(r) r.transfercount).First
                ' ImmutableList methods return new lists, so each result is assigned back through
                ' the private setter, which saves and notifies. An evict-then-add therefore saves
                ' twice.
                RecentTransferors = RecentTransferors.Remove(oldesttransferor)
            End If
            RecentTransferors = RecentTransferors.Add(New RecentTransferor With {.sip = transferorsip, .lasttransferred = Now, .transfercount = 1})
        Else
            ''update existing
            Dim newtransferor = New RecentTransferor With {.sip = existingtransferor.sip, .lasttransferred = Now, .transfercount = existingtransferor.transfercount + 1}
            RecentTransferors = RecentTransferors.Replace(existingtransferor, newtransferor)
        End If

    End Sub

    Private Async Sub SaveDB()
        ews_savecontactnotetask = EWSManager.Current.SaveOutlook_EWSContactDB(SipURI, cdb)
        Await ews_savecontactnotetask
    End Sub
End Class
