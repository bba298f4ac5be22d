' Defines two actions that act on the shared MainViewModel.Current. SavedSearch puts its stored
' text into the contact search box. GroupVoicemail keeps the settings for dialling a group
' voicemail box and builds the tone sequence from the extension and PIN unless a custom sequence
' is set. On Execute it resolves the access number to a contact endpoint and starts a call that
' sends that sequence.
Imports APModels
Imports NLog
Imports NAudio
Public Class SavedSearch
    Inherits LyncAction
    Private _searchstring As String
    ''' <summary>
    ''' Shadows hides the base member of the same name, and the setter raises change notification so
    ''' bound UI refreshes.
    ''' </summary>
    Public Shadows Property SearchString() As String
        Get
            Return _searchstring
        End Get
        Set(value As String)
            _searchstring = value
            MyBase.RaisePropertyChanged("SearchString")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Execute a Saved Search"
    End Sub
    Public Overrides Sub Execute()
        ' A null or empty search string leaves the search box and focus untouched.
        If Not String.IsNullOrEmpty(SearchString) Then
            MainViewModel.Current.ContactSearch = SearchString
            MainViewModel.Current.SetFocusOnEndOfSearchBox()
        End If
    End Sub
End Class
Public Class GroupVoicemail
    Inherits LyncAction
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    Private _groupvoicemail_emailaddress As String
    Public Overloads Property GroupVoicemail_EmailAddress() As String
        Get
            Return _groupvoicemail_emailaddress
        End Get
        Set(value As String)
            _groupvoicemail_emailaddress = value
            MyBase.RaisePropertyChanged("GroupVoicemail_EmailAddress")
        End Set
    End Property
    Private _groupvoicemail_subscriberaccessnumber As String
    Public Overloads Property GroupVoicemail_SubscriberAccessNumber() As String
        Get
            Return _groupvoicemail_subscriberaccessnumber
        End Get
        Set(value As String)
            _groupvoicemail_subscriberaccessnumber = value
            MyBase.RaisePropertyChanged("GroupVoicemail_SubscriberAccessNumber")
        End Set
    End Property
    Private _groupvoicemail_extension As String
    Public Overloads Property GroupVoicemail_Extension() As String
        Get
            Return _groupvoicemail_extension
        End Get
        Set(value As String)
            _groupvoicemail_extension = value
            MyBase.RaisePropertyChanged("GroupVoicemail_Extension")
            ' The extension also notifies GroupVoicemail_DTMF, because the default sequence is
            ' built from it; the PIN setter does the same.
            MyBase.RaisePropertyChanged("GroupVoicemail_DTMF")
        End Set
    End Property
    Private _groupvoicemail_pin As String
    Public Overloads Property GroupVoicemail_Pin() As String
        Get
            Return _groupvoicemail_pin
        End Get
        Set(value As String)
            _groupvoicemail_pin = value
            MyBase.RaisePropertyChanged("GroupVoicemail_Pin")
            MyBase.RaisePropertyChanged("GroupVoicemail_DTMF")
        End Set
    End Property
    ''' <summary>
    ''' Builds extension, #, PIN, #: extension "1234" with PIN "5678" gives "1234#5678#". If either
    ''' is empty the result is empty.
    ''' </summary>
    Private ReadOnly Property dtmfdefault() As String
        Get
            If Not String.IsNullOrEmpty(GroupVoicemail_Extension) AndAlso Not String.IsNullOrEmpty(GroupVoicemail_Pin) Then
                Return String.Format("{0}#{1}#", GroupVoicemail_Extension, GroupVoicemail_Pin)

            Else
                Return String.Empty
            End If
        End Get
    End Property
    Private _groupvoicemail_dtmf As String
    Public Overloads Property GroupVoicemail_DTMF() As String
        Get
            ' A stored custom sequence wins; an empty one falls back to the live default, so the
            ' value follows later extension or PIN edits.
            If Not String.IsNullOrEmpty(_groupvoicemail_dtmf) Then
                Return _groupvoicemail_dtmf
            Else
                Return Me.dtmfdefault
            End If
        End Get
        Set(value As String)
            ' A value equal to the current default is stored as empty, so the property keeps
            ' tracking the default rather than freezing a copy of it.
            _groupvoicemail_dtmf = If(value <> dtmfdefault, value, String.Empty)
            MyBase.RaisePropertyChanged("GroupVoicemail_DTMF")
        End Set
    End Property
    ' remove Xml serialization as this field is only for UI
    Private _unreadVoicemailcount As Integer = 2
    <System.Xml.Serialization.XmlIgnore>
    Public Overloads Property UnreadVoicemailCount() As Integer
        Get
            Return _unreadVoicemailcount
        End Get
        Set(value As Integer)
            _unreadVoicemailcount = value
            MyBase.RaisePropertyChanged("UnreadVoicemailCount")
        End Set
    End Property
    Public Sub New()
        _actiondescription = "Call a Group Voicemail"
    End Sub

    Public Overrides Sub Execute()
        ' All three values are required, and the DTMF value is not checked here. With an extension
        ' and PIN set, it is at least the non-empty default unless overridden.
        If Not String.IsNullOrEmpty(GroupVoicemail_SubscriberAccessNumber) AndAlso Not String.IsNullOrEmpty(GroupVoicemail_Extension) AndAlso Not String.IsNullOrEmpty(GroupVoicemail_Pin) Then
            ' The log line records the number and extension but leaves out the PIN.
            logger.Info(String.Format("Execute {0} Action - Num:{1}, Ext:{2}", "GroupVoicemail", GroupVoicemail_SubscriberAccessNumber, GroupVoicemail_Extension))

            ' find the group voice mail subscriber

            Dim gvmContact As Microsoft.Lync.Model.ContactEndpoint
            ' The access number serves both as the lookup URI and as the endpoint address.
            gvmContact = MainViewModel.Current.client.ContactManager.GetContactByUri(GroupVoicemail_SubscriberAccessNumber).CreateContactEndpoint(GroupVoicemail_SubscriberAccessNumber)

            ' Passes the effective sequence, meaning the custom value if set and otherwise
            ' "extension#pin#".
            MainViewModel.Current.StartCall_NoTransfer(gvmContact, GroupVoicemail_DTMF)
        End If
    End Sub


End Class
