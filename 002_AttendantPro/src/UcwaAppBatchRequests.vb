Imports NLog

Public Class UcwaAppBatchRequests

    ''' <summary>
    ''' Field initializers run before the constructor body, so the trace in New already has a
    ''' logger.
    ''' </summary>
    Dim logger As Logger = NLog.LogManager.GetCurrentClassLogger()
    Private ucwaAppInstance As UcwaApp

    'Batch Requests
    'This is a non-functional command that is only present and documented in Lync Online. In Lync Online, all communication between the UCWA client and the Lync back-end is done through a single URL endpoint, so at the moment any requests to that endpoint are 'batched' together - for example, it is possible to initiate a request to add a contact to the buddy list and send an IM back-to-back without the need to wait for a response to the buddy list update request.

    Public Sub New(app As UcwaApp)
        logger.Trace("UCWA: Setup new batchRequests resource.")
        ' The owning client is stored as passed, unchecked, even when Nothing.
        ucwaAppInstance = app
    End Sub

End Class
