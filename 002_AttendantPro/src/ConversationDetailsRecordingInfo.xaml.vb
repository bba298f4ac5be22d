''' <summary>
''' Adds no members of its own and relies entirely on APUserControl.
''' </summary>
Public Class ConversationDetailsRecordingInfo
    Inherits APUserControl

End Class
