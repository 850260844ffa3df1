''' <summary>
''' Checks the main window's starting state. It finds the tab control named "Tabholder1", then reads
''' tab names, menu texts, toolbar and status bar counts, status text, three flags and the selected
''' tab, each inside a Ui call.
''' </summary>
Public Class StartTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so Reset runs before every test in this
        ' class.
        Reset()
    End Sub

    <Fact>
    Public Sub J01_MainWindowOpensWithEveryTabMenuAndToolbarAndIsCleared()
        Dim tabs As TabControl = Find(Of TabControl)("Tabholder1")
        Dim names As String() = Ui(Function() tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Name).ToArray())
        ' Array equality is checked element by element, so renaming or reordering any tab fails
        ' this test.
        Assert.Equal({"os", "network", "services", "processes", "software", "printers", "startup", "message", "aduser", "tools", "test", "deploy", "gpo", "options", "about"}, names)
        Assert.Equal({"File", "View", "Actions", "Power", "Group Policy", "Settings", "Help"}, Ui(Function() Main.MenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()))
        Assert.Equal(8, Ui(Function() Main.ToolStrip1.Items.Count))
        Assert.Equal(3, Ui(Function() Main.StatusBar1.Panels.Count))
        Assert.Equal("ready", Ui(Function() Main.Panel2.Text))
        ' Or combines all three values, so the assertion fails if any one of them is True.
        Assert.False(Ui(Function() Main.HWButton.Enabled Or Main.refreshsvc.Enabled Or Main.ConnectionExists))
        Assert.Equal(0, Ui(Function() tabs.SelectedIndex))
    End Sub
End Class
