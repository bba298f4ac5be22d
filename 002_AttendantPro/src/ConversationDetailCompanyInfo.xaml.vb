''' <summary>
''' Adds no members of its own, so all its behaviour comes from APUserControl.
''' </summary>
Public Class ConversationDetailCompanyInfo
    Inherits APUserControl
End Class
