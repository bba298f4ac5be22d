''' <summary>
''' Contact whose constructor tags it ExchangePF, which ContactType then reports.
''' </summary>
Public Class ContactExternal_PF
    Inherits ContactExternal

    Public Sub New()
        MyBase.New

        _contactType = ContactTypeEnum.ExchangePF

    End Sub
End Class
