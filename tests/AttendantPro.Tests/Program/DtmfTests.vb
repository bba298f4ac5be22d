Imports AttendantPro

Public Class DtmfTests
    <Theory>
    <InlineData("abcdefghijklmnopqrstuvwxyz", "22233344455566677778889999")>
    <InlineData("1-800-FLOWERS", "1-800-3569377")>
    <InlineData("*12#, 0", "*12#, 0")>
    Public Sub LettersBecomeKeypadDigits_OtherCharactersPassThrough(letters As String, tones As String)
        Assert.Equal(tones, ConvertLetterToDTMF.ConvertLettersToDTMFString(letters))
    End Sub
End Class
