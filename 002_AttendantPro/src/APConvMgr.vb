Imports Microsoft.Lync.Model.Conversation
Imports Microsoft.Lync.Model

''' <summary>Object containing the Conversation Manager object and the name of a contact that has a conversation window
''' </summary>
Public Class APConvMgr
    ''' <summary>
    ''' Name of the contact whose conversation window this manager belongs to.
    ''' </summary>
    Public Property Name As String
    Public Property ConvMgr As ConversationManager
End Class
