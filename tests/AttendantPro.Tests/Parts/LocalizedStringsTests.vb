Imports LocalizedResources

Public Class LocalizedStringsTests

    <Fact>
    Public Sub Property_ReadsItsTextFromTheEmbeddedTable()
        Assert.Equal("Call Status Parked", LocalizedStrings._CallStatus_Parked)
    End Sub

End Class
