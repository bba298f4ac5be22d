' Carries the outcome of an asynchronous request for active response groups (results array, error,
' cancellation flag, caller state) and exposes its first element as a typed array.
Option Strict On
Option Explicit On


Namespace RGS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class GetActiveResponseGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As ResponseGroupEntry()
            Get
                ' Throws if the operation failed or was cancelled, so results are never read in
                ' those cases.
                Me.RaiseExceptionIfNecessary
                ' Only element 0 is used.
                Return CType(Me.results(0),ResponseGroupEntry())
            End Get
        End Property
    End Class
    
End Namespace
