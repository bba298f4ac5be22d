' Wraps an end-operation delegate as an async callback; any exception it throws is written to the
' console, not rethrown.
Imports System

Public Class AsyncOperationHandler
    Dim endOperation As Action(Of IAsyncResult)

    Public Sub New(ByVal endOperation As Action(Of IAsyncResult))
        Me.endOperation = endOperation
    End Sub

    Public Sub Callback(ByVal ar As IAsyncResult)
        Try
            endOperation.Invoke(ar)
        Catch ex As Exception
            System.Console.Out.WriteLine(ex)
        End Try
    End Sub
End Class
