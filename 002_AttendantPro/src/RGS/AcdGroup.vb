Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

Namespace RGS
    
    ''' <summary>
    ''' A data contract for one ACD group as sent by the service. The contract name and namespace
    ''' here must match what the service sends, or the serializer will not map incoming data onto
    ''' this class; the two namespace pieces joined by &amp; form one string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AcdGroup", [Namespace]:="http://schemas.microsoft.com/acd/2007/12/Microsoft.Rtc.Acd.Clien"& _ 
        "ts.Proxy")>  _
    Public Class AcdGroup
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Marked NonSerialized so that binary serialization, which the Serializable attribute
        ''' enables, skips this field; the data contract serializer fills it through ExtensionData
        ''' instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private IdField As System.Guid
        
        Private NameField As String
        
        Private CanSignInField As Boolean
        
        Private SignInStateField As SignInState
        
        Private NumberOfAgentsField As Integer
        
        Private NumberOfCallsWaitingField As Integer
        
        Private LongestWaitingTimeField As Integer
        
        Private AllAgentsField As AcdAgent()
        
        ''' <summary>
        ''' Holds members the service sent that this class does not declare, so that writing the
        ''' object back out still includes them.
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
        ''' IsRequired means deserializing a payload without an Id fails instead of leaving
        ''' Guid.Empty.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property Id() As System.Guid
            Get
                Return Me.IdField
            End Get
            Set
                ' Each setter raises PropertyChanged only when the new value differs; assigning
                ' the same Guid again raises nothing.
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue false, a Name of Nothing is left out of serialized output rather
        ''' than written as null.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                ' Strings are compared by reference, so assigning a different string instance with
                ' the same text still raises PropertyChanged, while assigning the same instance
                ' does not.
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Not required, so a payload without this member leaves CanSignIn False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CanSignIn() As Boolean
            Get
                Return Me.CanSignInField
            End Get
            Set
                If (Me.CanSignInField.Equals(value) <> true) Then
                    Me.CanSignInField = value
                    Me.RaisePropertyChanged("CanSignIn")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A missing value deserializes as SignInState.SignedOut, the enum's zero member.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SignInState() As SignInState
            Get
                Return Me.SignInStateField
            End Get
            Set
                If (Me.SignInStateField.Equals(value) <> true) Then
                    Me.SignInStateField = value
                    Me.RaisePropertyChanged("SignInState")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfAgents() As Integer
            Get
                Return Me.NumberOfAgentsField
            End Get
            Set
                If (Me.NumberOfAgentsField.Equals(value) <> true) Then
                    Me.NumberOfAgentsField = value
                    Me.RaisePropertyChanged("NumberOfAgents")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NumberOfCallsWaiting() As Integer
            Get
                Return Me.NumberOfCallsWaitingField
            End Get
            Set
                If (Me.NumberOfCallsWaitingField.Equals(value) <> true) Then
                    Me.NumberOfCallsWaitingField = value
                    Me.RaisePropertyChanged("NumberOfCallsWaiting")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LongestWaitingTime() As Integer
            Get
                Return Me.LongestWaitingTimeField
            End Get
            Set
                If (Me.LongestWaitingTimeField.Equals(value) <> true) Then
                    Me.LongestWaitingTimeField = value
                    Me.RaisePropertyChanged("LongestWaitingTime")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Like Name, a null array is omitted when serialized.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property AllAgents() As AcdAgent()
            Get
                Return Me.AllAgentsField
            End Get
            Set
                ' Only a new array reference raises PropertyChanged; changing elements inside the
                ' current array raises nothing.
                If (Object.ReferenceEquals(Me.AllAgentsField, value) <> true) Then
                    Me.AllAgentsField = value
                    Me.RaisePropertyChanged("AllAgents")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the hidden backing field of the event; copying it to a local
            ' means the null check and the call use the same handler list even if a handler is
            ' removed in between.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Enum members are written by name; the EnumMember attributes make both values part of the
    ''' contract.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="SignInState", [Namespace]:="http://schemas.microsoft.com/acd/2007/12/Microsoft.Rtc.Acd.Clien"& _ 
        "ts.Proxy")>  _
    Public Enum SignInState As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SignedOut = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SignedIn = 1
    End Enum
End Namespace
