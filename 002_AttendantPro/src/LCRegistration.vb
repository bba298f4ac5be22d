Option Strict On
Option Explicit On


Namespace LCRegistration
    
    ''' <summary>
    ''' This is the data contract for the caller information that GetKey, GetNewTrialKey and
    ''' LogActivityAsync carry. The KnownType attribute lets a LogInfo_AttendantPro stand in that
    ''' place; the serializer writes its type name into the message so the receiver can rebuild the
    ''' derived type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="LogInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/LCRegistration"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LogInfo_AttendantPro))>  _
    Public Class LogInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' This field is excluded from classic Serializable serialization. The data contract
        ''' serializer fills it instead, through IExtensibleDataObject, with any members a received
        ''' message carries that this class does not declare. Those members then go back out
        ''' unchanged when the object is sent again.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Browsable(false) keeps this plumbing out of property grids and designers.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Raised through RaisePropertyChanged when a setter in a derived class stores a value it
        ''' counts as new.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Copies the event's implicit backing delegate, PropertyChangedEvent, into a local before
        ''' the Nothing test. A handler removed on another thread between the test and the call
        ''' therefore cannot leave it invoking Nothing. It is Protected so the setters of
        ''' LogInfo_AttendantPro can raise it.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Extends LogInfo with four data members. No Order is set, so in the message the base members
    ''' come first, then these in alphabetical order: AppVersion, ComputerName, SipAddress,
    ''' UserName.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="LogInfo_AttendantPro", [Namespace]:="http://schemas.datacontract.org/2004/07/LCRegistration")>  _
    Public Class LogInfo_AttendantPro
        Inherits LogInfo
        
        ''' <summary>
        ''' The backing fields hold Nothing until they are set or filled by deserialization.
        ''' </summary>
        Private AppVersionField As System.Version
        
        Private ComputerNameField As String
        
        Private SipAddressField As String
        
        Private UserNameField As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AppVersion() As System.Version
            Get
                Return Me.AppVersionField
            End Get
            Set
                ' Compares by reference, not by value. A new but equal Version still replaces the
                ' field and raises PropertyChanged, while setting the same instance again, or
                ' Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.AppVersionField, value) <> true) Then
                    Me.AppVersionField = value
                    Me.RaisePropertyChanged("AppVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ComputerName() As String
            Get
                Return Me.ComputerNameField
            End Get
            Set
                ' Strings get the same reference test, so an equal string that is a different
                ' instance still counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.ComputerNameField, value) <> true) Then
                    Me.ComputerNameField = value
                    Me.RaisePropertyChanged("ComputerName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SipAddress() As String
            Get
                Return Me.SipAddressField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SipAddressField, value) <> true) Then
                    Me.SipAddressField = value
                    Me.RaisePropertyChanged("SipAddress")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserName() As String
            Get
                Return Me.UserNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UserNameField, value) <> true) Then
                    Me.UserNameField = value
                    Me.RaisePropertyChanged("UserName")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply of GetKey and GetNewTrialKey. It does not derive from LogInfo, so it carries its
    ''' own ExtensionData, event and RaisePropertyChanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="KeyReturn", [Namespace]:="http://schemas.datacontract.org/2004/07/LCRegistration")>  _
    Public Class KeyReturn
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Key holds Nothing and KeyExists holds False until a reply fills them.
        ''' </summary>
        Private KeyField As String
        
        Private KeyExistsField As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Key() As String
            Get
                Return Me.KeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.KeyField, value) <> true) Then
                    Me.KeyField = value
                    Me.RaisePropertyChanged("Key")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property KeyExists() As Boolean
            Get
                Return Me.KeyExistsField
            End Get
            Set
                ' A Boolean is compared by value, so assigning the value it already holds raises
                ' no event, unlike the reference test on the string properties.
                If (Me.KeyExistsField.Equals(value) <> true) Then
                    Me.KeyExistsField = value
                    Me.RaisePropertyChanged("KeyExists")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One item of the array that GetNewAppReleasesAsync returns: a version and its download
    ''' address.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Release", [Namespace]:="http://schemas.datacontract.org/2004/07/LCRegistration")>  _
    Public Class Release
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private AppVersionField As System.Version
        
        Private DownloadURLField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AppVersion() As System.Version
            Get
                Return Me.AppVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AppVersionField, value) <> true) Then
                    Me.AppVersionField = value
                    Me.RaisePropertyChanged("AppVersion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DownloadURL() As String
            Get
                Return Me.DownloadURLField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DownloadURLField, value) <> true) Then
                    Me.DownloadURLField = value
                    Me.RaisePropertyChanged("DownloadURL")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Uses the same copy-then-test pattern as LogInfo.RaisePropertyChanged, for the same
        ''' reason.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' ConfigurationName is the contract name that the client's endpoint entries in the
    ''' configuration file must use. LCRegistrationClient's constructor picks one of those entries
    ''' by name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="LCRegistration.ILCRegistration")>  _
    Public Interface ILCRegistration
        
        ''' <summary>
        ''' A blocking call whose reply comes back as a KeyReturn.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILCRegistration/GetKey", ReplyAction:="http://tempuri.org/ILCRegistration/GetKeyResponse")>  _
        Function GetKey(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal logInfo As LogInfo) As KeyReturn
        
        ''' <summary>
        ''' Has the same Action and ReplyAction as GetKey, so the two are one operation with one
        ''' message pair. The caller chooses blocking or Task-based waiting, and nothing changes on
        ''' the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILCRegistration/GetKey", ReplyAction:="http://tempuri.org/ILCRegistration/GetKeyResponse")>  _
        Function GetKeyAsync(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal logInfo As LogInfo) As System.Threading.Tasks.Task(Of KeyReturn)
        
        ''' <summary>
        ''' Offered only in blocking form. The parameters go into the message in this order, ending
        ''' with contactType after logInfo.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILCRegistration/GetNewTrialKey", ReplyAction:="http://tempuri.org/ILCRegistration/GetNewTrialKeyResponse")>  _
        Function GetNewTrialKey(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal contactName As String, ByVal contactEmail As String, ByVal contactPhone As String, ByVal logInfo As LogInfo, ByVal contactType As String) As KeyReturn
        
        ''' <summary>
        ''' Offered only in Task form. The Async suffix is dropped from the operation name, which is
        ''' why its action names GetNewAppReleases.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILCRegistration/GetNewAppReleases", ReplyAction:="http://tempuri.org/ILCRegistration/GetNewAppReleasesResponse")>  _
        Function GetNewAppReleasesAsync(ByVal appName As String, ByVal currentVersion As System.Version) As System.Threading.Tasks.Task(Of Release())
        
        ''' <summary>
        ''' The Boolean is the service's own reply for the logged activity.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILCRegistration/LogActivity", ReplyAction:="http://tempuri.org/ILCRegistration/LogActivityResponse")>  _
        Function LogActivityAsync(ByVal appName As String, ByVal logInfo As LogInfo) As System.Threading.Tasks.Task(Of Boolean)
    End Interface
    
    ''' <summary>
    ''' The licence and registration service client. Its endpoint (address and binding) comes from
    ''' the named endpoint configuration in the application configuration file.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class LCRegistrationClient
        Inherits System.ServiceModel.ClientBase(Of ILCRegistration)
        Implements ILCRegistration
        
        ''' <summary>
        ''' The name selects an endpoint element for this contract in the configuration file;
        ''' construction fails when no element has that name. Each instance owns its channel, so the
        ''' caller closes it when done, or aborts it once it has faulted.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Function GetKey(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal logInfo As LogInfo) As KeyReturn Implements ILCRegistration.GetKey
            ' Forwards to the channel proxy, which sends the request and blocks until the reply
            ' arrives. A fault or transport error comes back as an exception from this call.
            Return MyBase.Channel.GetKey(appName, sipDomain, appMajorVersion, logInfo)
        End Function
        
        Public Function GetKeyAsync(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal logInfo As LogInfo) As System.Threading.Tasks.Task(Of KeyReturn) Implements ILCRegistration.GetKeyAsync
            ' Returns at once; the reply, or the exception, arrives through the Task.
            Return MyBase.Channel.GetKeyAsync(appName, sipDomain, appMajorVersion, logInfo)
        End Function
        
        Public Function GetNewTrialKey(ByVal appName As String, ByVal sipDomain As String, ByVal appMajorVersion As Integer, ByVal contactName As String, ByVal contactEmail As String, ByVal contactPhone As String, ByVal logInfo As LogInfo, ByVal contactType As String) As KeyReturn Implements ILCRegistration.GetNewTrialKey
            Return MyBase.Channel.GetNewTrialKey(appName, sipDomain, appMajorVersion, contactName, contactEmail, contactPhone, logInfo, contactType)
        End Function
        
        ''' <summary>
        ''' The data contract serializer rebuilds each Release in the reply array, keeping any
        ''' members it does not declare in that Release's ExtensionData.
        ''' </summary>
        Public Function GetNewAppReleasesAsync(ByVal appName As String, ByVal currentVersion As System.Version) As System.Threading.Tasks.Task(Of Release()) Implements ILCRegistration.GetNewAppReleasesAsync
            Return MyBase.Channel.GetNewAppReleasesAsync(appName, currentVersion)
        End Function
        
        Public Function LogActivityAsync(ByVal appName As String, ByVal logInfo As LogInfo) As System.Threading.Tasks.Task(Of Boolean) Implements ILCRegistration.LogActivityAsync
            ' The Task completes with the service's Boolean, or faults with the call's exception.
            Return MyBase.Channel.LogActivityAsync(appName, logInfo)
        End Function
    End Class
End Namespace
