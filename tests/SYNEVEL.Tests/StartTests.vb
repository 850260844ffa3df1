Public Class StartTests
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub J01_MainWindowOpensWithEveryTabMenuAndToolbarAndIsCleared()
        Dim tabs As TabControl = Find(Of TabControl)("Tabholder1")
        Dim names As String() = Ui(Function() tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Name).ToArray())
        Assert.Equal({"os", "network", "services", "processes", "software", "printers", "startup", "message", "aduser", "tools", "test", "deploy", "gpo", "options", "about"}, names)
        Assert.Equal({"File", "View", "Actions", "Power", "Group Policy", "Settings", "Help"}, Ui(Function() Main.MenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()))
        Assert.Equal(8, Ui(Function() Main.ToolStrip1.Items.Count))
        Assert.Equal(3, Ui(Function() Main.StatusBar1.Panels.Count))
        Assert.Equal("ready", Ui(Function() Main.Panel2.Text))
        Assert.False(Ui(Function() Main.HWButton.Enabled Or Main.refreshsvc.Enabled Or Main.ConnectionExists))
        Assert.Equal(0, Ui(Function() tabs.SelectedIndex))
    End Sub
End Class

Public Class ConnectTests
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub J02_GoConnectsAndFillsTheOsTab()
        Connect()
        Assert.True(Ui(Function() Main.ConnectionExists))
        Assert.Equal("127.0.0.1", Ui(Function() Main.Label_IP.Text))
        Assert.Equal("WS-LAB01", Ui(Function() Main.Label_Name.Text))
        Assert.Equal("CORP\jdoe", Ui(Function() Main.Label_User.Text))
        Assert.Contains("localhost", Ui(Function() Main.computername.Items.Cast(Of String).ToArray()))
        Assert.True(Ui(Function() Main.HWButton.Enabled))
    End Sub
End Class
