Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace RGS
    
    ''' <summary>
    ''' Data contract for the response-group entries the agent service returns; the contract name
    ''' and namespace must match the service's exactly, or the serializer will not map incoming
    ''' elements onto this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ResponseGroupEntry", [Namespace]:="http://schemas.microsoft.com/acd/2007/12/Microsoft.Rtc.Acd.Clien"& _ 
        "ts.Proxy")>  _
    Public Class ResponseGroupEntry
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements the service sends that this class has no member for, so they survive a
        ''' round trip; NonSerialized keeps it out of binary serialization, which the Serializable
        ''' attribute would otherwise include.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private DisplayNameField As String
        
        Private UriField As String
        
        Private IsAnonymizedField As Boolean
        
        Private IsOutboundAllowedField As Boolean
        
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
        ''' With EmitDefaultValue false, a DisplayName of Nothing is left out of the message rather
        ''' than written as an empty element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property DisplayName() As String
            Get
                Return Me.DisplayNameField
            End Get
            Set
                ' The check is by reference, so assigning the same string instance raises no
                ' event, while an equal string held in a different instance is stored and raises
                ' PropertyChanged.
                If (Object.ReferenceEquals(Me.DisplayNameField, value) <> true) Then
                    Me.DisplayNameField = value
                    Me.RaisePropertyChanged("DisplayName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property Uri() As String
            Get
                Return Me.UriField
            End Get
            Set
                If (Object.ReferenceEquals(Me.UriField, value) <> true) Then
                    Me.UriField = value
                    Me.RaisePropertyChanged("Uri")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Without EmitDefaultValue false, the Boolean members are written even when False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsAnonymized() As Boolean
            Get
                Return Me.IsAnonymizedField
            End Get
            Set
                ' A value comparison: setting True over True changes nothing and raises no
                ' notification.
                If (Me.IsAnonymizedField.Equals(value) <> true) Then
                    Me.IsAnonymizedField = value
                    Me.RaisePropertyChanged("IsAnonymized")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsOutboundAllowed() As Boolean
            Get
                Return Me.IsOutboundAllowedField
            End Get
            Set
                If (Me.IsOutboundAllowedField.Equals(value) <> true) Then
                    Me.IsOutboundAllowedField = value
                    Me.RaisePropertyChanged("IsOutboundAllowed")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by each setter only after its field has changed, with the property's name;
        ''' ExtensionData never raises it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the event's hidden backing field. Copying it to a local
            ' means a handler removed on another thread between the Nothing check and the call
            ' cannot leave a Nothing delegate to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
End Namespace
