' Acts on a chosen contact after its initialization completes. If the conversation other than the
' consult one is in a park state, the contact's URI is parked and the method stops. Otherwise a
' call starts with the type from the double-click setting. It falls back to Smart when that
' setting is blank or the contact cannot start that type.
Partial Public Class MainViewModel

    Private Async Sub InitializeConversationForTransfer(targetContact As ContactBase)
        If targetContact Is Nothing Then
            Exit Sub
        End If

        Await targetContact.Initialization

        Dim conv = Me(consultstate.OtherThanConsult)
        If conv IsNot Nothing Then
            If conv.ConversationTransferState = ConversationTransferStateEnum.ParkForIndividual OrElse
                conv.ConversationTransferState = ConversationTransferStateEnum.ParkFor Then

                If conv.Park.CanExecute(Nothing) Then
                    Dim uris As New List(Of String)
                    uris.Add(targetContact.Uri)

                    conv.ParkCall(uris)
                End If
                ' This exit applies even when Park cannot execute, so a conversation in a park
                ' state never falls through to starting a call.
                Exit Sub
            End If
        End If

        Dim startType As String = My.Settings.ContactDoubleClickAction
        Dim ccType As ContactCallType
        If String.IsNullOrWhiteSpace(startType) Then
            ccType = ContactCallType.Smart
        Else
            ccType = Translate_ContactDoubleClickActionSetting_to_ContactCallType(startType)
        End If

        If targetContact.CanStartCallExecute(ccType) = False Then
            ccType = ContactCallType.Smart
        End If
        targetContact.StartCall(ccType)

    End Sub


End Class
