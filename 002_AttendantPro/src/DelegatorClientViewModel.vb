' Wraps a Lync delegator client for the view layer, starting background initialization in the
' constructor that looks up the delegator's contact by URI and builds a ContactViewModel for it.
' Callers await Initialization before reading DelegateClientContact, which stays Nothing until
' that finishes, or for good if it fails.
Imports NLog

Public Class DelegatorClientViewModel
    Inherits MicroMvvm.ObservableObject
    Implements IAsyncInitialization

    Dim logger As Logger = LogManager.GetCurrentClassLogger()

    Friend _delegatorClient As Microsoft.Lync.Model.DelegatorClient
    Private _delegateclientCVM As ContactViewModel 'A Contact view model
    Private _initialization As Task 'The initialization task
    Public Sub New(dg As Microsoft.Lync.Model.DelegatorClient, ByRef mvm As MainViewModel)

        Try
            _delegatorClient = dg
            ' The task is stored rather than awaited, since a constructor cannot await; errors
            ' inside it are logged, not thrown.
            _initialization = InitializeAsync(mvm)
        Catch lyncEx As Microsoft.Lync.Model.LyncClientException

        Catch ex As Exception

        End Try

    End Sub
    Public ReadOnly Property DelegateClientContact As ContactViewModel
        Get
            Return _delegateclientCVM
        End Get
    End Property


    Public ReadOnly Property Initialization As Task Implements IAsyncInitialization.Initialization
        Get
            Return _initialization
        End Get
    End Property


    Private Async Function InitializeAsync(mvm As MainViewModel) As Task
        Await Task.Run(Async Function()

                           Try

                               Dim delegatorContact = mvm.client.ContactManager.GetContactByUri(_delegatorClient.Uri)
                               Dim cvm = New ContactViewModel(delegatorContact, mvm)
                               Await cvm.Initialization
                               ' Assigned only after the contact view model's own initialization
                               ' completes, so a non-Nothing value is fully initialized.
                               _delegateclientCVM = cvm
                           Catch ex As Exception
                               logger.Error(ex, String.Format("An error in InitializeAsync of {0}", NameOf(DelegatorClientViewModel)))
                           End Try

                       End Function)


    End Function
End Class
