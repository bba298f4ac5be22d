' Carries one agent's identity as a data contract exchanged with the agent web service: a required
' Guid plus optional SID, address and display-name strings. Each setter stores a value only when
' it differs from the current one, then raises PropertyChanged through RaisePropertyChanged so
' that bound views update. Elements the contract does not know are kept in ExtensionData, so they
' survive a read-then-write round trip.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace RGS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AcdAgent", [Namespace]:="http://schemas.microsoft.com/acd/2007/12/Microsoft.Rtc.Acd.Clien"& _ 
        "ts.Proxy")>  _
    Public Class AcdAgent
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds unrecognised elements from deserialization. NonSerialized makes binary
        ''' serialization skip this field, while the data-contract serializer fills and writes it
        ''' through ExtensionData.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As System.Guid
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field, leaving
        ''' it Nothing; the two string fields below behave the same way.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserSidField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SipAddressField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DisplayNameField As String
        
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
        ''' IsRequired makes data-contract deserialization fail when the Id element is absent. Id
        ''' and UserSid carry no Order, so they are written before SipAddress (Order 2) and
        ''' DisplayName (Order 3).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property Id() As System.Guid
            Get
                Return Me.IdField
            End Get
            Set
                ' Guid equality is by value, so assigning an identical Guid stores nothing and
                ' raises no event.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue false leaves the element out entirely when the string is Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property UserSid() As String
            Get
                Return Me.UserSidField
            End Get
            Set
                ' The comparison is by reference, not by content: a different String instance with
                ' the same text is still stored and still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.UserSidField, value) <> true) Then
                    Me.UserSidField = value
                    Me.RaisePropertyChanged("UserSid")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property DisplayName() As String
            Get
                Return Me.DisplayNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DisplayNameField, value) <> true) Then
                    Me.DisplayNameField = value
                    Me.RaisePropertyChanged("DisplayName")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The event's backing delegate is copied to a local first. If a handler is removed on
            ' another thread between the check and the call, this code still never invokes a
            ' Nothing delegate.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
