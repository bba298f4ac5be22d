Imports LocalizedResources

Public Class LocTests

    <Fact>
    Public Sub ProvideValue_ReadsTheKeyWithItsLeadingUnderscore()
        ' Each key is looked up in the string table as "_" & Key, so "Hold" reads the entry _Hold.
        Assert.Equal("Hold", New Loc("Hold").ProvideValue(Nothing))
        Assert.Equal("Refresh Presence", New Loc("RefreshPresence").ProvideValue(Nothing))
        Assert.Equal("Transfer to Ann", String.Format(CStr(New Loc("TransferTo").ProvideValue(Nothing)), "Ann"))
    End Sub

    <Fact>
    Public Sub ProvideValue_ShowsAnUnknownKeyItself()
        ' GetString gives Nothing for a missing entry, so the If returns the key itself.
        Assert.Equal("NoSuchKey", New Loc("NoSuchKey").ProvideValue(Nothing))
    End Sub

End Class
