''' <summary>
''' Contact tagged ExchangeGAL that adds a PersonaID and a Friend PersonaFilled flag, which starts
''' False.
''' </summary>
Public Class ContactExternal_GAL
    Inherits ContactExternal

    Public Property PersonaID As String
    Friend Property PersonaFilled As Boolean = False

    Public Sub New()
        MyBase.New

        _contactType = ContactTypeEnum.ExchangeGAL

    End Sub
End Class
