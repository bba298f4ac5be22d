Imports System.Windows
Imports AttendantPro
Imports NLog

<Collection("AttendantPro.Application")>
Public Class DtmfTests
    ''' <summary>
    ''' The keypad maps each letter to its digit: in "1-800-FLOWERS", F→3, L→5, O→6, W→9, E→3, R→7,
    ''' S→7 gives 3569377. Digits, '-', '*', '#', ',' and space come through unchanged.
    ''' </summary>
    <Theory>
    <InlineData("abcdefghijklmnopqrstuvwxyz", "22233344455566677778889999")>
    <InlineData("1-800-FLOWERS", "1-800-3569377")>
    <InlineData("*12#, 0", "*12#, 0")>
    Public Sub LettersBecomeKeypadDigits_OtherCharactersPassThrough(letters As String, tones As String)
        Assert.Equal(tones, ConvertLetterToDTMF.ConvertLettersToDTMFString(letters))
    End Sub

    <Theory>
    <InlineData(KeypadModeEnum.DTMF, True, Visibility.Visible)>
    <InlineData(KeypadModeEnum.DTMF, False, Visibility.Collapsed)>
    <InlineData(KeypadModeEnum.Dial, True, Visibility.Collapsed)>
    <InlineData(KeypadModeEnum.Dial, False, Visibility.Visible)>
    Public Sub KeypadParts_ShowOnTheirOwnSideOfTheMode(mode As KeypadModeEnum, dtmfSide As Boolean, shown As Visibility)
        ' A part is Visible only when its side matches the mode, that is when (mode = DTMF) equals
        ' dtmfSide; otherwise it is Collapsed.
        Assert.Equal(shown, DTMFConvertFunction.GetVisibility(mode, GetType(Visibility), dtmfSide))
        ' Any target type other than Visibility makes the converter throw, whatever the mode or
        ' side.
        Assert.Throws(Of InvalidOperationException)(Function() DTMFConvertFunction.GetVisibility(mode, GetType(String), dtmfSide))
    End Sub

    ' The stand-in client keeps no record of the tones, so the order is read from the program's own log line for each tone.
    <Fact>
    Public Sub SendDTMF_SendsTheTonesInTurn_LettersAsDigits_CommaAsAPause()
        Using calls As New Calls()
            Dim c = calls.Answer()
            ' The layout keeps only the message text, so lines can be matched by their prefix.
            Dim log As New Targets.MemoryTarget With {.Layout = "${message}"}
            Dim rule As New Config.LoggingRule(GetType(ConversationViewModel).FullName, LogLevel.Debug, log)
            Try
                LogManager.Configuration.LoggingRules.Add(rule)
                ' Loggers that already exist only pick up the added rule after this call; the
                ' Finally removes the rule and reconfigures again, so later tests do not log here.
                LogManager.ReconfigExistingLoggers()
                Dim time = Stopwatch.StartNew()
                c.SendDTMF("1a,b#")
                time.Stop()
                ' The 9 characters skipped are "To Lync: ", so what is left is the tone sent.
                Dim tones = log.Logs.Where(Function(l) l.StartsWith("SendDTMF  From User")).Select(Function(l) l.Substring(l.IndexOf("To Lync: ") + 9))
                ' "1a,b#" gives 1, then a→2, then the comma sends no tone, then b→2, then #.
                Assert.Equal({"1", "2", "2", "#"}, tones)
                ' The bound is 2000 + 3 × 180 = 2540 ms: the comma's pause plus a gap between each
                ' of the four tones.
                Assert.True(time.ElapsedMilliseconds >= 2000 + 3 * 180)
            Finally
                LogManager.Configuration.LoggingRules.Remove(rule)
                LogManager.ReconfigExistingLoggers()
            End Try
        End Using
    End Sub
End Class
