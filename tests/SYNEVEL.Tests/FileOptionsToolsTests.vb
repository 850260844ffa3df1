' File, View and Settings menus (J48), options (J42), about (J43), tools (J40) and test tab (J41).
' The registry and the settings file are shared with every test run here: what a test changes there
' it puts back.
Public Class FileOptionsToolsTests
    Implements IDisposable
    Private Shared ReadOnly here As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location)

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so Reset runs before every test in
    ''' this file.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>The next test starts on the first tab, as after a start.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, so the tab selection is put back even when an
        ' assert in the test failed.
        Ui(Sub() Find(Of TabControl)("Tabholder1").SelectedIndex = 0)
    End Sub

    ''' <summary>
    ''' The tab is selected before the click, inside the same Ui call, so the button's page is the
    ''' one shown when PerformClick runs. tabName is a TabPage name, and button is a control name
    ''' looked up by Find.
    ''' </summary>
    Private Shared Sub Press(ByVal tabName As String, ByVal button As String)
        Ui(Sub()
               Find(Of TabControl)("Tabholder1").SelectTab(tabName)
               Find(Of Button)(button).PerformClick()
           End Sub)
    End Sub

    Private Shared Function TabShown() As String
        ' Gives the Name of the selected TabPage, which tests compare with page names such as
        ' "os", "about" or "network".
        Return Ui(Function() Find(Of TabControl)("Tabholder1").SelectedTab.Name)
    End Function

    ''' <summary>The next file dialog gets this file name and is confirmed.</summary>
    Private Shared Sub ChooseFile(ByVal name As String)
        ' The handler fills the editable combo box, the one whose DropDownStyle is DropDown, with
        ' the path. It then clicks whichever of the Save or Open buttons the dialog has, so one
        ' helper serves both save and browse dialogs.
        OnDialog = Sub(f)
                       f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = name
                       f.Controls.OfType(Of Button).First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                   End Sub
    End Sub

    Private Shared Function Zalrorio() As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key and creates it when missing, so reads work on a fresh
        ' profile. GetValue on the result gives Nothing for a value that is absent.
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Zalrorio")
    End Function

    Private Shared Sub PutBack(ByVal name As String, ByVal value As Object)
        ' Nothing stands for a value that did not exist before the test, so it is deleted rather
        ' than written. throwOnMissingValue False keeps the delete quiet when the value is still
        ' absent.
        If value Is Nothing Then Zalrorio().DeleteValue(name, False) Else Zalrorio().SetValue(name, value)
    End Sub

    Private Shared Function Temp(ByVal name As String) As String
        ' The path lies under the folder held in the SYNEVEL_STANDINS environment variable.
        Return Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), name)
    End Function

    <Fact>
    Public Sub J48_SaveAndAppendWriteTheReportIntoTheChosenFile()
        Connect()
        Dim report As String = Temp("report.txt")
        ChooseFile(report)
        Ui(Sub() Main.SaveToolStripMenuItem.PerformClick())
        ' The file is read right after Save so that the Append step below can be checked against
        ' this exact text.
        Dim saved As String = File.ReadAllText(report)
        Assert.StartsWith("=====", saved)
        Assert.Contains("Resolved name" & vbTab & "WS-LAB01", saved)
        ChooseFile(report)
        Ui(Sub() Main.AppendToolStripMenuItem.PerformClick())
        Dim appended As String = File.ReadAllText(report)
        ' The appended file must begin with the saved text, which shows Append added to the file
        ' and did not overwrite it.
        Assert.StartsWith(saved, appended)
        ' Split on "Computer:" gives 3 pieces only when the marker occurs twice: once in the
        ' report from Save and once in the report from Append.
        Assert.Equal(3, appended.Split({"Computer:"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub J48_ReportHasOnlyTheSectionsWhoseFieldsAreFilled()
        Connect()
        ' Label_OS is emptied so the Operating System section is expected to be left out. Network,
        ' suffix and software fields are filled so that their lines appear in the report.
        Ui(Sub()
               Main.Label_OS.Text = ""
               Main.makemodel.Text = "Dell OptiPlex 790"
               Main.hostname.Text = "WS-LAB01"
               Main.ipaddress.Text = "127.0.0.1"
               Main.sfxlist.Items.Add("corp.example.com")
               Main.swListView.Items.Add(New ListViewItem({"Example Ledger", "14.0", "Example Corp"}))
           End Sub)
        Dim report As String = Temp("sections.txt")
        ChooseFile(report)
        Ui(Sub() Main.AppendToolStripMenuItem.PerformClick())
        Dim text As String = File.ReadAllText(report)
        Assert.DoesNotContain("Operating System", text)
        Assert.DoesNotContain("Hardware", text)
        Assert.Contains("DNS Hostname" & vbTab & "WS-LAB01", text)
        ' Each search suffix is expected on its own line, after a line feed and a tab.
        Assert.Contains(vbLf & vbTab & "corp.example.com", text)
        Assert.Contains("Example Ledger" & vbTab & "14.0" & vbTab & "Example Corp", text)
    End Sub

    <Fact>
    Public Sub J48_ClearEmptiesTheFormAndStripsThisComputerFromTheAlternativeUser()
        ' The alternative user is set before Connect, which turns "admin" into "localhost\admin"
        ' as the next assert shows.
        Ui(Sub()
               Main.AltUserCheckBox.Checked = True
               Main.altusername_TextBox.Text = "admin"
               Main.SettingAltPass.Text = "Secret1"
           End Sub)
        Connect()
        Assert.Equal("localhost\admin", Ui(Function() Main.altusername_TextBox.Text))
        Ui(Sub() Main.ButtonClear.PerformClick())
        ' ButtonClear strips the "localhost\" prefix back to "admin". It also empties the computer
        ' box and the name label, and sets ConnectionExists to False.
        Assert.Equal({"admin", "", "", "False"}, Ui(Function() {Main.altusername_TextBox.Text, Main.computername.Text, Main.Label_Name.Text, CStr(Main.ConnectionExists)}))
        ' With a domain other than the connected computer, the menu's Clear leaves "CORP\admin"
        ' untouched.
        Ui(Sub() Main.altusername_TextBox.Text = "CORP\admin")
        Connect()
        Ui(Sub() Main.ClearToolStripMenuItem.PerformClick())
        Assert.Equal({"CORP\admin", "", ""}, Ui(Function() {Main.altusername_TextBox.Text, Main.computername.Text, Main.Label_Name.Text}))
    End Sub

    <Fact>
    Public Sub J48_ViewLogOpensTheLogAndClearLogEmptiesIt()
        Connect()
        Dim log As String = Path.Combine(here, "synevel.log")
        Assert.Contains("localhost - connected", File.ReadAllText(log))
        Ui(Sub() Main.ViewLogToolStripMenuItem.PerformClick())
        ' The test polls until some recorded call starts with notepad.exe and ends with the log's
        ' file name.
        WaitUntil(Function() Calls().Any(Function(c) c.StartsWith("notepad.exe ") AndAlso c.EndsWith("synevel.log")))
        Ui(Sub() Main.ClearLogToolStripMenuItem.PerformClick())
        ' FileInfo.Length would throw if the file were gone, so a length of 0 shows the log is
        ' emptied and kept, not deleted.
        Assert.Equal(0L, New FileInfo(log).Length)
    End Sub

    <Fact>
    Public Sub J48_SettingsMenuKeepsAlwaysOnTopSwitchesTheToolbarAndClearsTheHistory()
        ' This is the stored setting before the test, "0" when none exists, and it is written back
        ' in Finally.
        Dim top As String = GetSetting("SYNEVEL", "defaults", "top", "0")
        Try
            ' Two clicks switch always-on-top on and then off again. Each time the menu check, the
            ' form's TopMost and the stored "1" or "0" must agree.
            For i As Integer = 1 To 2
                Ui(Sub() Main.AlwaysOnTopToolStripMenuItem.PerformClick())
                Dim onTop As Boolean = Ui(Function() Main.AlwaysOnTopToolStripMenuItem.Checked)
                Assert.Equal(onTop, Ui(Function() Main.TopMost))
                Assert.Equal(If(onTop, "1", "0"), GetSetting("SYNEVEL", "defaults", "top"))
            Next
        Finally
            SaveSetting("SYNEVEL", "defaults", "top", top)
        End Try
        Connect()
        ' The toolbar is switched off and then Clear is pressed, to show that Clear does not
        ' switch it back on. The second click re-enables it.
        Ui(Sub() Main.ToolbarEnabled.PerformClick())
        Ui(Sub() Main.ButtonClear.PerformClick())
        Assert.False(Ui(Function() Main.ToolStrip1.Enabled))
        Ui(Sub() Main.ToolbarEnabled.PerformClick())
        Assert.True(Ui(Function() Main.ToolStrip1.Enabled))
        Ui(Sub() Main.ClearHistoryToolStripMenuItem.PerformClick())
        ' Clear History must empty both the dropdown items and the autocomplete source.
        Assert.Equal(0, Ui(Function() Main.computername.Items.Count + Main.computername.AutoCompleteCustomSource.Count))
    End Sub

    <Fact>
    Public Sub J48_ViewMenusSelectTheirTabs()
        ' Each entry holds a menu item and the tab it must select. "Network~ network" becomes
        ' "NetworkToolStripMenuItem network", and "~1" yields names ending in ToolStripMenuItem1.
        ' Mapped drives share the printers tab.
        For Each pair As String In {"Network~ network", "Services~1 services", "Processes~ processes", "Software~ software", "Printers~ printers", "OperatingSystem~ os", "MappedDrives~ printers", "Message~ message", "Startup~ startup", "ADUser~ aduser", "GroupPolicy~ gpo", "Tools~1 tools", "Test~ test", "Deploy~ deploy", "About~ about"}
            Dim names As String() = pair.Replace("~", "ToolStripMenuItem").Split(" "c)
            ' The menu items are read as non-public instance properties of Form1 by reflection,
            ' then clicked through ToolStripItem.
            Ui(Sub() DirectCast(GetType(Form1).GetProperty(names(0), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main), ToolStripItem).PerformClick())
            Assert.Equal(names(1), TabShown())
        Next
    End Sub

    <Fact>
    Public Sub J48_HistoryPutsTheLastComputerFirstOnceAndKeepsForty()
        ' before is Nothing when no history is stored, and PutBack then deletes the value again.
        Dim before As Object = Zalrorio().GetValue("HistoryItems")
        Try
            Ui(Sub()
                   Main.computername.Items.Clear()
                   ' 45 entries, pc1 to pc45, plus "localhost" inserted at index 10 give 46
                   ' entries.
                   For i As Integer = 1 To 45
                       Main.computername.Items.Add("pc" & i)
                   Next
                   Main.computername.Items.Insert(10, "localhost")
               End Sub)
            ' The test connects as "LOCALHOST", yet the saved list holds "localhost" once and
            ' first. So the existing entry moved to the front, matched without regard to case. The
            ' 46 entries are cut to 40: localhost, then pc1 to pc39, which is why saved(39) is
            ' "pc39".
            Connect("LOCALHOST")
            Dim saved As String() = CType(Zalrorio().GetValue("HistoryItems"), String())
            Assert.Equal(40, saved.Length)
            Assert.Equal({"localhost", "pc1"}, saved.Take(2))
            Assert.Equal("pc39", saved(39))
            Assert.Single(saved, "localhost")
        Finally
            PutBack("HistoryItems", before)
        End Try
    End Sub

    ''' <summary>Runs a test that saves options, then saves the earlier ones back.</summary>
    Private Shared Sub KeepingOptions(ByVal test As Action)
        ' This snapshot of the five option controls is restored into the form before the options
        ' are saved again.
        Dim before As Object() = Ui(Function() New Object() {Main.defHW.Checked, Main.RadioButton_remreg.Checked, Main.SettingAltUser.Text, Main.SettingAltPass.Text, Main.psexecpath.Text})
        ' The raw registry values are kept so they can be written back unchanged; Nothing means
        ' absent.
        Dim alt As Object() = {Zalrorio().GetValue("Alt1"), Zalrorio().GetValue("Alt2")}
        Try
            test()
        Finally
            Ui(Sub()
                   ' Both radio buttons are set, because setting one to False does not check the
                   ' other.
                   Main.defHW.Checked = CBool(before(0))
                   Main.RadioButton_remreg.Checked = CBool(before(1))
                   Main.RadioButton_regedit.Checked = Not CBool(before(1))
                   Main.SettingAltUser.Text = CStr(before(2))
                   Main.SettingAltPass.Text = CStr(before(3))
                   Main.psexecpath.Text = CStr(before(4))
               End Sub)
            ' Saving persists the restored options. PutBack comes after it so the earlier Alt1 and
            ' Alt2 registry values win over whatever this save wrote.
            Press("options", "Save_Button")
            Ui(Sub() Main.altusername_TextBox.Text = "")
            PutBack("Alt1", alt(0))
            PutBack("Alt2", alt(1))
        End Try
    End Sub

    <Fact>
    Public Sub J42_SaveStoresTheOptionsAndTheStoredOnesComeBack()
        Dim psexec As String = Path.Combine(here, "files/psexec.exe")
        KeepingOptions(
            Sub()
                Ui(Sub()
                       ' The about tab is shown before the options, so the later check can see
                       ' that Cancel leaves about selected.
                       Main.AboutToolStripMenuItem.PerformClick()
                       Main.Prefs_Menu.PerformClick()
                       Main.defHW.Checked = True
                       Main.RadioButton_remreg.Checked = True
                       Main.SettingAltUser.Text = "CORP\helpdesk"
                       Main.SettingAltPass.Text = "Secret1"
                       Main.psexecpath.Text = psexec
                       Main.Save_Button.PerformClick()
                   End Sub)
                ' The password is stored in Alt2 changed, yet EncryptText.Decrypt turns it back
                ' into the typed text.
                Assert.NotEqual("Secret1", CStr(Zalrorio().GetValue("Alt2")))
                Assert.Equal("Secret1", EncryptText.Decrypt(CStr(Zalrorio().GetValue("Alt2"))))
                Ui(Sub()
                       ' These edits are not saved. Cancel must bring back the stored options, and
                       ' the next two asserts check the values from the save above.
                       Main.defHW.Checked = False
                       Main.RadioButton_regedit.Checked = True
                       Main.SettingAltUser.Text = ""
                       Main.psexecpath.Text = ""
                       Main.PrefCancel.PerformClick()
                   End Sub)
                Assert.Equal({True, True}, Ui(Function() {Main.defHW.Checked, Main.RadioButton_remreg.Checked}))
                Assert.Equal({"CORP\helpdesk", psexec, psexec}, Ui(Function() {Main.SettingAltUser.Text, Main.psexecpath.Text, SYNEVEL.My.MySettings.Default.psexecpath}))
                Assert.Equal("about", TabShown())
                Assert.Equal("LDAP://localhost:3389/DC=example,DC=local", SYNEVEL.My.MySettings.Default.adpath)
            End Sub)
    End Sub

    <Fact>
    Public Sub J42_PsexecPathIsKeptOnlyForAnExistingPsexecFile()
        Dim files As String = Path.Combine(here, "files")
        KeepingOptions(
            Sub()
                ' The three paths are a missing file, an existing file that is not psexec, and the
                ' real psexec. Only the last is expected to survive a save.
                For Each typed As String In {Path.Combine(files, "gone/psexec.exe"), Path.Combine(files, "lsgrab.exe"), Path.Combine(files, "psexec.exe")}
                    Ui(Sub() Main.psexecpath.Text = typed)
                    Press("options", "Save_Button")
                    ' A rejected path leaves both the box and the stored setting empty.
                    Dim kept As String = If(typed.EndsWith("files/psexec.exe"), typed, "")
                    Assert.Equal({kept, kept}, Ui(Function() {Main.psexecpath.Text, SYNEVEL.My.MySettings.Default.psexecpath}))
                Next
                ' Browsing to a file that is not psexec shows a message ending "psexec not found"
                ' and empties the box.
                ChooseFile(Path.Combine(files, "lsgrab.exe"))
                Press("options", "psexecbrowse")
                Assert.Contains(Messages, Function(m) m.EndsWith("psexec not found"))
                Assert.Equal("", Ui(Function() Main.psexecpath.Text))
                ChooseFile(Path.Combine(files, "psexec.exe"))
                Press("options", "psexecbrowse")
                Assert.Equal(Path.Combine(files, "psexec.exe"), Ui(Function() Main.psexecpath.Text))
            End Sub)
    End Sub

    <Fact>
    Public Sub J43_AboutShowsTheVersionAndItsButtonsGoBackToTheFirstTab()
        Ui(Sub() Main.AboutToolStripMenuItem.PerformClick())
        ' The label must carry the full assembly version after "SYNEVEL version ".
        Assert.Equal("SYNEVEL version " & GetType(Form1).Assembly.GetName().Version.ToString, Ui(Function() Main.version.Text))
        Press("about", "aboutOK")
        Assert.Equal("os", TabShown())
        Press("about", "Button1")
        Assert.Equal("os", TabShown())
    End Sub

    <Fact>
    Public Sub J40_SiteAndOrgAreReadAndWrittenOnTheComputer()
        Connect()
        Press("tools", "btn_GetSiteOrg")
        Assert.Equal({"HQ-2", "Finance"}, Ui(Function() {Main.sitename.Text, Main.org.Text}))
        Ui(Sub()
               Main.sitename.Text = "HQ-9"
               Main.org.Text = "Sales"
           End Sub)
        Press("tools", "setSiteOrg")
        ' The boxes are emptied so that the second read has to refill them from the computer,
        ' proving that setSiteOrg wrote "HQ-9" and "Sales" there.
        Ui(Sub()
               Main.sitename.Text = ""
               Main.org.Text = ""
           End Sub)
        Press("tools", "btn_GetSiteOrg")
        Assert.Equal({"HQ-9", "Sales"}, Ui(Function() {Main.sitename.Text, Main.org.Text}))
    End Sub

    <Fact>
    Public Sub J41_ExecCopiesAndRunsTheCommandOrSchedulesItInteractively()
        Connect()
        Dim tool As String = Temp("j41tool.exe")
        ' This is where the copy option is expected to put the tool: the c$ share of localhost,
        ' under windows/system32.
        Dim copied As String = "/localhost/c$/windows/system32/j41tool.exe"
        File.WriteAllText(tool, "stand-in")
        Try
            Ui(Sub()
                   ' Backslashes are used as in a Windows path; the Panel2 assert below expects
                   ' the same form.
                   Main.command.Text = tool.Replace("/", "\")
                   Main.copy.Checked = True
               End Sub)
            Press("test", "exec")
            Assert.True(File.Exists(copied))
            Assert.Contains(Messages, Function(m) m.EndsWith("exe done"))
            Assert.StartsWith("started " & tool.Replace("/", "\") & " [", Ui(Function() Main.Panel2.Text))
            Ui(Sub()
                   Main.copy.Checked = False
                   Main.interactively.Checked = True
                   Main.command.Text = "notepad.exe"
               End Sub)
            Press("test", "exec")
            ' Run interactively, the command is expected to give a positive number in returnval.
            Assert.True(CInt(Ui(Function() Main.returnval.Text)) > 0)
        Finally
            Ui(Sub() Main.interactively.Checked = False)
            ' File.Delete does not throw on a missing file, so cleanup still works when the copy
            ' never happened.
            File.Delete(copied)
        End Try
    End Sub

    <Fact>
    Public Sub J41_CommandWindowAndStdInRunALocalCommand()
        Ui(Sub() Main.cmdtorun.Text = "echo hello from cmd")
        ' Button4 runs the text of cmdtorun, and its output is expected in testbox.
        Press("test", "Button4")
        Assert.Contains("hello from cmd", Ui(Function() Main.testbox.Text))
        Ui(Sub() Main.testbox.Text = "echo again")
        ' stdInbtn sends the testbox text as input. The resulting messages must include the
        ' closing time and the echoed "again".
        Press("test", "stdInbtn")
        Assert.Contains(Messages, Function(m) m.Contains("command window closed at:"))
        Assert.Contains(Messages, Function(m) m.Contains("again"))
    End Sub

    <Fact>
    Public Sub J41_CommandWindowGoesOnPastALargeErrorOutput()
        ' About 200000 bytes go to standard error before "done" is printed on standard output.
        Ui(Sub() Main.cmdtorun.Text = "yes e | head -c 200000 >&2; echo done")
        ' BeginInvoke queues the click on the form's thread and returns at once, so this thread
        ' can keep polling while the command runs.
        Main.BeginInvoke(Sub() Press("test", "Button4"))
        ' The test polls every 200 ms for up to 30 seconds for "exit" to be written to cmd.exe's
        ' standard input.
        Dim until As Date = Now.AddSeconds(30)
        Do Until Calls().Contains("cmd.exe stdin: exit") OrElse Now > until
            Threading.Thread.Sleep(200)
        Loop
        Assert.Contains("cmd.exe stdin: exit", Calls())
        WaitUntil(Function() Main.testbox.Text.Contains("done"))
    End Sub

    <Fact>
    Public Sub J41_ScreenshotIsTakenWithTheCaptureTool()
        Connect()
        Dim image As String = Path.Combine(here, "localhost.jpg")
        ' The old picture is deleted so that the size check below sees a file made by this run.
        File.Delete(image)
        ' Showing the picture is Mono's shell execute, the step that cannot run here.
        Record.Exception(Sub() Press("test", "Button3"))
        Assert.Contains(Calls(), Function(c) c.StartsWith("lsgrab.exe /c:localhost"))
        ' More than 20000 bytes is expected from the capture tool, with no error message shown.
        Assert.True(New FileInfo(image).Length > 20000)
        Assert.Empty(Messages)
    End Sub
End Class
