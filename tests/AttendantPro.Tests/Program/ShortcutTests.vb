Imports System.Collections.ObjectModel
Imports AttendantPro

''' <summary>
''' Tests in this named xUnit collection run one after another, which matters because each one swaps
''' the shared My.Settings shortcut list and uses ShortcutManager.Current.
''' </summary>
<Collection("AttendantPro.Application")>
Public Class ShortcutTests
    Private Shared ReadOnly Property Settings As AttendantPro.My.MySettings = AttendantPro.My.Settings

    Private Shared Function Describe(list As IEnumerable(Of LyncShortcuts)) As String
        ' The lambda takes Object, so these members are looked up late, at run time, on each
        ' shortcut. GetType().Name keeps the concrete class, so an import that rebuilds a shortcut
        ' as another subclass gives a different string.
        Return String.Join(";", list.Select(Function(x As Object) $"{x.GetType().Name}|{x.Name}|{x.ActionWhich}|{x.Hotkey}|{x.HotkeyIsGlobal}"))
    End Function

    Private Shared Sub WithShortcuts(list As ObservableCollection(Of LyncShortcuts), test As Action(Of ShortcutManager))
        ' The list in the settings is saved before the swap and put back in Finally.
        ' CustomShortcutXML is cleared there too, so no test leaves its XML text to the next one.
        Dim s = Settings, saved = s.QASCollection, m = ShortcutManager.Current
        Try
            s.QASCollection = list
            test(m)
        Finally
            m.CustomShortcutXML = Nothing
            s.QASCollection = saved
        End Try
    End Sub

    <Fact>
    Public Sub ExportedShortcuts_ImportBackWithTheirActions()
        WithShortcuts(New ObservableCollection(Of LyncShortcuts) From {
            New LyncShortcut_ShortcutMenu With {.Name = "Missed calls", .Hotkey = "Shift + Control + F3", .Action = New ExecuteURLorEXE With {.URLorEXE = "outlook", .Arguments = "/select"}},
            New LyncShortcut_ShortcutMenu With {.Name = "Sales", .Action = New SavedSearch With {.SearchString = "sales"}},
            New LyncShortcut_Conversation With {.Name = "To desk", .HotkeyIsGlobal = True, .Action = New CallContact With {.SipURI = "sip:desk@example.test", .DTMF = ",12#"}}},
            Sub(m)
                Dim before = Describe(Settings.QASCollection)
                Assert.True(m.ExportCustomShortcutXML.CanExecute(Nothing))
                m.ExportCustomShortcutXML.Execute(Nothing)
                ' With the list emptied, every shortcut found after the import has to come from
                ' the exported XML.
                Settings.QASCollection.Clear()
                m.ImportCustomShortcutXML.Execute(Nothing)
                Dim after = Settings.QASCollection
                Assert.Equal(before, Describe(after))
                ' Describe does not cover the action's own fields, so one field of each action
                ' kind is checked at its position.
                Assert.Equal("/select", DirectCast(after(0).Action, ExecuteURLorEXE).Arguments)
                Assert.Equal("sales", DirectCast(after(1).Action, SavedSearch).SearchString)
                Assert.Equal(",12#", DirectCast(after(2).Action, CallContact).DTMF)
            End Sub)
    End Sub

    <Fact>
    Public Sub BadFile_ShowsTheErrorAndKeepsTheShortcuts()
        WithShortcuts(New ObservableCollection(Of LyncShortcuts) From {New LyncShortcut_ShortcutMenu With {.Name = "Keep", .Action = New SavedSearch()}},
            Sub(m)
                ' The root and inner elements are left unclosed, so reading this text fails.
                m.CustomShortcutXML = "<ArrayOfLyncShortcuts><LyncShortcuts"
                ' The code shows the error in a message box, which has no display here and throws.
                Dim ex = Record.Exception(Sub() m.ImportCustomShortcutXML.Execute(Nothing))
                ' Record.Exception returns Nothing when nothing throws; then ex?.StackTrace is
                ' Nothing and Contains fails.
                Assert.Contains("Interaction.MsgBox", ex?.StackTrace)
                ' Single also checks that the failed import added nothing beside the kept
                ' shortcut.
                Assert.Equal("Keep", Settings.QASCollection.Single().Name)
            End Sub)
    End Sub
End Class
