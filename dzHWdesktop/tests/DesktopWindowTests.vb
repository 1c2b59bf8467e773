''' <summary>
''' Builds a window with one menu of two entries and clicks the second through the form's menu tree.
''' It checks that MenuClick's sender array carries the window and the event name, and that
''' MenuSelectedText holds that entry's text.
''' </summary>
Public Class DesktopWindowTests

    <Fact>
    Public Sub MenuClickNamesTheEntry()
        Using w As New DesktopWindow(300, 200, "menuwin", "Menu test", False)
            Dim sender As Object() = Nothing
            AddHandler w.MenuClick, Sub(s, e) sender = s
            w.MainMenuStart()
            w.ItemMenuStart("File")
            w.AddMenuItem("Open")
            w.AddMenuItem("Quit")
            w.ItemMenuEnd()
            w.MainMenuEnd()
            w.Form.Menu.MenuItems(0).MenuItems(1).PerformClick()
            Assert.Same(w, sender(0))
            Assert.Equal("MenuClick", sender(1))
            Assert.Equal("Quit", w.MenuSelectedText)
        End Using
    End Sub

End Class
