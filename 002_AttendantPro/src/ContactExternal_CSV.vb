''' <summary>
''' Tags its contacts as TextFile, the value ContactType then returns.
''' </summary>
Public Class ContactExternal_CSV
    Inherits ContactExternal

    Public Sub New()
        MyBase.New

        _contactType = ContactTypeEnum.TextFile

    End Sub

End Class
