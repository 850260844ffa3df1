' J37 and J44-J47: group policy, remote desktop, VNC, the admin programs and power, from the toolbar
' and the menus.
Public Class RemoteAdminTests
    Private Shared ReadOnly here As String = Path.GetDirectoryName(GetType(RemoteAdminTests).Assembly.Location)

    Public Sub New()
        Reset()
    End Sub

    Private Shared Sub Click(ByVal item As Object)
        Ui(Sub() item.PerformClick())
    End Sub

    ''' <summary>Changes the test's copy of the stand-in computer before it connects.</summary>
    Private Shared Sub Edit(ByVal find As String, ByVal replacement As String)
        Dim f As String = Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), "localhost.txt")
        File.WriteAllText(f, File.ReadAllText(f).Replace(find, replacement))
    End Sub

    Private Shared Function Query(ByVal wql As String) As String()
        Dim items = New System.Management.ManagementObjectSearcher(wmiConnection.wmiScope, New System.Management.ObjectQuery(wql)).Get()
        Return items.Cast(Of System.Management.ManagementObject).Select(Function(o) CStr(o(wql.Split(" "c)(1)))).ToArray()
    End Function

    Private Const TS As String = "SELECT AllowTSConnections FROM Win32_TerminalServiceSetting"

    Private Shared Function Reg(ByVal key As String, ByVal value As String) As Integer
        Return Main.wmi.RegistryGetDWORDValue("localhost", Microsoft.Win32.RegistryHive.LocalMachine, key, value)
    End Function

    ''' <summary>
    ''' Connects; the name stays in the box as a person typed it (Mono's box drops it when the
    ''' history already holds the name, since AddToHistory removes the selected item).
    ''' </summary>
    Private Shared Sub ConnectAsTyped()
        Connect()
        ' Putting the name back afterwards makes the later menu actions build their command lines
        ' from "localhost" again.
        Ui(Sub() Main.computername.Text = "localhost")
    End Sub

    Private Shared Sub WaitForCalls(ByVal count As Integer)
        ' Launched programs run apart from the UI thread and append to the calls log when they
        ' start. A count check right after a click could therefore read the log too early.
        WaitUntil(Function() Calls().Length >= count)
    End Sub

    <Fact>
    Public Sub J44_RdpButtonOffersToEnableRemoteDesktopAndTheMenusConnect()
        ConnectAsTyped()
        ' One queued answer per message box. With an empty queue the harness answers OK, so both
        ' Yes replies must be in place before the button is clicked.
        Replies.Enqueue(DialogResult.Yes)
        Replies.Enqueue(DialogResult.Yes)
        Click(Main.rdpToolStripButton)
        Assert.Equal({"1"}, Query(TS))
        Click(Main.RemoteDesktopConnectionToolStripMenuItem)
        Click(Main.RDPConsoleToolStripMenuItem)
        Click(Main.DisableRDPToolStripMenuItem)
        Assert.Equal({"0"}, Query(TS))
        Click(Main.EnableRDPToolStripMenuItem)
        Assert.Equal({"1"}, Query(TS))
        WaitForCalls(3)
        Assert.Equal({"mstsc.exe /v localhost", "mstsc.exe /v localhost", "mstsc.exe /v localhost /console"}, Calls().OrderBy(Function(c) c))
        Assert.Equal(2, Messages.Count)
        Assert.StartsWith("Enable Remote Desktop?: Remote Desktop is not enabled on localhost", Messages(0))
    End Sub

    <Fact>
    Public Sub J44_Version5KeepsRemoteDesktopInTheTSEnabledRegistryValue()
        ' Both edits are made before Connect, because the window reads the system version and the
        ' registry value when it connects.
        Edit("Version=6.1.7601", "Version=5.1.2600")
        Edit("TSEnabled:dword=1", "TSEnabled:dword=0")
        Connect()
        Replies.Enqueue(DialogResult.Yes)
        ' The second box is the "TS Enabled" notice checked below. Answering it No does not undo
        ' the change: the registry value is still 1.
        Replies.Enqueue(DialogResult.No)
        Click(Main.rdpToolStripButton)
        Assert.Equal(1, Reg("SYSTEM\CurrentControlSet\Control\Terminal Server", "TSEnabled"))
        Assert.StartsWith("TS Enabled: RDP has been enabled on localhost", Messages(1))
        Click(Main.DisableRDPToolStripMenuItem)
        Assert.Equal(0, Reg("SYSTEM\CurrentControlSet\Control\Terminal Server", "TSEnabled"))
        Assert.Equal(2, Messages.Count)
        ' On version 5 the disable menu also leaves AllowTSConnections at 0, so both stores agree.
        Assert.Equal({"0"}, Query(TS))
    End Sub

    <Fact>
    Public Sub J45_VncButtonInstallsTheServerAndConnectsAndTheMenusToo()
        File.Delete("/localhost/c$/windows/system32/winvnc.exe")
        Connect()
        Dim offered As Integer
        ' The harness clears OnDialog before it calls this handler, so it answers only the first
        ' VNC dialog. The later menu items act without opening a dialog.
        OnDialog = Sub(f)
                       Dim d As VNCDialog = DirectCast(f, VNCDialog)
                       offered = d.vncCombo.Items.Count
                       d.vncCombo.SelectedItem = "Install VNC and connect"
                       d.btnOK.PerformClick()
                   End Sub
        Click(Main.vncToolStripButton)
        WaitForCalls(1)
        Assert.Equal(2, offered)
        Assert.Equal({"vncviewer.exe localhost -shared"}, Calls())
        Assert.True(File.Exists("/localhost/c$/windows/system32/winvnc.exe"))
        Assert.Equal({"Running"}, Query("SELECT State FROM Win32_Service WHERE Name = 'WinVNC'"))
        ' QueryConnect tracks the variant used: 1 after a prompting install, 0 after the no-prompt
        ' menu, and 1 again after the prompting menu.
        Assert.Equal(1, Reg("SOFTWARE\ORL\WinVNC3\Default", "QueryConnect"))
        Click(Main.InstallAndConnectNoUserPromptToolStripMenuItem)
        WaitForCalls(2)
        Assert.Equal(0, Reg("SOFTWARE\ORL\WinVNC3\Default", "QueryConnect"))
        Click(Main.ConnectOnlyToolStripMenuItem)
        WaitForCalls(3)
        Click(Main.InstallAndConnectToolStripMenuItem)
        WaitForCalls(4)
        Assert.Equal(1, Reg("SOFTWARE\ORL\WinVNC3\Default", "QueryConnect"))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J45_VncDialogOffersWhatTheComputerAllows()
        File.AppendAllText(Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), "localhost.txt"), vbLf & "[Win32_Service]" & vbLf & "Name=WinVNC" & vbLf & "State=Running" & vbLf)
        Dim seen As New List(Of String)
        Dim look = Sub()
                       OnDialog = Sub(f)
                                      Dim d As VNCDialog = DirectCast(f, VNCDialog)
                                      seen.Add(d.vncCombo.Items.Count & " " & d.vncCombo.Text)
                                      f.DialogResult = DialogResult.Cancel
                                  End Sub
                       Click(Main.vncToolStripButton)
                       ' The harness sets OnDialog to Nothing as it takes the handler, so this
                       ' wait ends once the dialog has been seen and cancelled.
                       WaitUntil(Function() OnDialog Is Nothing)
                   End Sub
        Connect()
        look()
        Click(Main.LogOffMenu)
        Connect()
        look()
        Click(Main.ButtonClear)
        look()
        ' The default choice follows the connection. Connected, it is the prompting install. After
        ' LogOffMenu, with the connection kept, it is the no-prompt install. After ButtonClear
        ' only connecting to an existing server is left.
        Assert.Equal({"3 Install VNC and connect", "3 Install VNC and connect (No user prompt)", "1 Connect to existing VNC server"}, seen)
    End Sub

    <Fact>
    Public Sub J45_ClearAndExitWarnWhileVncInstalls()
        Connect()
        ' The flag is private, so it is set by reflection. Main is shared by every test, so the
        ' Finally below must clear it, or later Clear and Exit clicks would keep warning.
        Dim running = GetType(Form1).GetField("VNC_INSTALL_RUNNING", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Ui(Sub() running.SetValue(Main, True))
        Try
            Click(Main.ButtonExit)
            Click(Main.ClearToolStripMenuItem)
            ' While the flag is set, Exit and the Clear menu only warn: the window stays open and
            ' still connected.
            Assert.True(Ui(Function() Main.ConnectionExists))
            Click(Main.ButtonClear)
            ' ButtonClear warns too, but after the box is answered (OK by default) it still clears
            ' the connection. That makes the three warnings counted below.
            Assert.False(Ui(Function() Main.ConnectionExists))
            Assert.Equal(3, Messages.Count)
            Assert.All(Messages, Sub(m) Assert.StartsWith("SYNEVEL - VNC: VNC is still being installed on localhost", m))
        Finally
            Ui(Sub() running.SetValue(Main, False))
        End Try
    End Sub

    <Fact>
    Public Sub J46_AdminProgramsStartForTheComputer()
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Shared Tools\MSINFO").SetValue("Path", Path.Combine(here, "programs", "msinfo32.exe"))
        ConnectAsTyped()
        For Each item As Object In {Main.mmcToolStripButton, Main.usrsToolStripButton, Main.ComputerManagementToolStripMenuItem, Main.LocalUsersAndGroupsToolStripMenuItem,
                                    Main.ServicesToolStripMenuItem, Main.SharedFoldersToolStripMenuItem, Main.evntToolStripButton, Main.EventViewerToolStripMenuItem,
                                    Main.MSinfoToolStripMenuItem, Main.regToolStripButton, Main.WindRegMenuItem, Main.RemRegMenuItem, Main.cmdToolStripButton,
                                    Main.TelnetMenu, Main.RemoteAssistanceToolStripMenuItem, Main.ToolStripButton1, Main.PerformanceMonitorToolStripMenuItem,
                                    Main.ADUserInfoToolStripMenuItem}
            Click(item)
        Next
        ' Eighteen items are clicked, so the wait is for eighteen recorded calls.
        WaitForCalls(18)
        Dim expected As String() = {"cmd /c compmgmt.msc /computer=localhost", "cmd /c lusrmgr.msc /computer=localhost", "cmd /c compmgmt.msc /computer=localhost",
            "cmd /c lusrmgr.msc /computer=localhost", "cmd /c services.msc /computer=localhost", "cmd /c fsmgmt.msc /computer=localhost",
            "eventvwr.exe localhost", "eventvwr.exe localhost", "msinfo32.exe /computer localhost", "regedit.exe", "regedit.exe", "remreg.exe localhost",
            "telnet localhost", "telnet localhost", "cmd.exe /c start hcp://", "perfmonitor.exe \localhost /m:8079 /h /t:1 /x:",
            "perfmonitor.exe \localhost /m:8079 /h /t:1", "admgmt.exe /d:CORP /u:jdoe"}
        ' Each expected call is matched by prefix and then removed. Duplicates such as the two
        ' compmgmt lines therefore need two recorded calls, and extra trailing arguments are
        ' allowed, as after "/x:".
        Dim left As List(Of String) = Calls().ToList()
        For Each e As String In expected
            Dim c As String = left.FirstOrDefault(Function(x) x.StartsWith(e))
            Assert.True(c IsNot Nothing, e & " not in " & String.Join(" | ", Calls()))
            left.Remove(c)
        Next
    End Sub

    <Fact>
    Public Sub J46_RegistryEditorAndRemoteCmdFollowTheOptions()
        Connect()
        ' With the remreg option chosen, the registry button starts remreg.exe for the computer
        ' instead of regedit.exe.
        Ui(Sub() Main.RadioButton_remreg.Checked = True)
        Click(Main.regToolStripButton)
        Try
            UsePsexec(here & "\files\psexec.exe")
            Click(Main.cmdToolStripButton)
        Finally
            ' The Finally puts back an empty psexec path, so later tests that share the window do
            ' not start psexec.
            UsePsexec("")
        End Try
        WaitForCalls(2)
        Assert.Contains("remreg.exe localhost", Calls())
        Assert.Contains("psexec.exe \\localhost -w C:\ cmd", Calls())
    End Sub

    ''' <summary>The psexec path chosen but not saved: the options' Cancel loads it.</summary>
    Private Shared Sub UsePsexec(ByVal file As String)
        ' The options' Cancel reloads the settings, so a value written into the settings object
        ' between opening and cancelling reaches the window without being saved.
        Click(Main.Prefs_Menu)
        Ui(Sub() SYNEVEL.My.MySettings.Default.psexecpath = file)
        Click(Main.PrefCancel)
    End Sub

    <Fact>
    Public Sub J46_ViewRecordedDataDrawsTheRecordedFile()
        OnDialog = Sub(f)
                       ' The dialog's focused control gets the full path of the sample recording,
                       ' five folders up from the test assembly, and its accept button opens it.
                       f.ActiveControl.Text = Path.GetFullPath(Path.Combine(here, "../../../../../stubs/PerformanceGraph/sample.pff"))
                       f.AcceptButton.PerformClick()
                   End Sub
        Click(Main.ViewRecordedDataToolStripMenuItem)
        ' Last() takes the newest graph window, in case an earlier test left another FmGraph open.
        Dim graph As Form = Ui(Function() Application.OpenForms.OfType(Of PerformanceGraph.FmGraph).Last())
        Assert.Equal("Recorded data - sample.pff", Ui(Function() graph.Text))
        Assert.True(Ui(Function() graph.Visible))
        Ui(Sub() graph.Close())
    End Sub

    <Fact>
    Public Sub J47_PowerMenusLockLogOffAndTurnOffTheComputer()
        Connect()
        Click(Main.LockMenu)
        ' Lock is done by a scheduled job that may interact with the desktop and runs
        ' LockWorkStation.
        Assert.Contains("rundll32.exe user32.dll,LockWorkStation", Query("SELECT Command FROM Win32_ScheduledJob WHERE InteractWithDesktop = True"))
        Click(Main.LogOffMenu)
        Assert.True(Ui(Function() Main.ConnectionExists))
        Assert.Empty(Query("SELECT Name FROM Win32_Process WHERE Name = 'explorer.exe'"))
        Click(Main.TurnOffToolStripMenuItem)
        Assert.False(Ui(Function() Main.ConnectionExists))
        Connect()
        Assert.Equal({"SYNEVEL: unable to connect to localhost through WMI"}, Messages)
    End Sub

    ''' <summary>A job for "now" at 23:59:30 on the remote clock: the next minute is past midnight.</summary>
    <Fact>
    Public Sub J47_RuleAJobForNowWrapsPastMidnightAndSetsTheRemoteClockToItsOwnTime()
        ' The remote clock is fixed at 23:59:30 with a zero offset, so a job for the next minute
        ' falls on 00:00 of the next day.
        Edit("LocalDateTime:datetime=now-37", "LocalDateTime:datetime=20261215235930.000000+000")
        Connect()
        Click(Main.LockMenu)
        ' The job's StartTime is written in local hours with a -000 offset. The remote midnight
        ' therefore appears shifted by the local UTC offset: offset 0 gives 00, +2 gives 22 and -5
        ' gives 05. 24 - h stays positive for every real offset, so one Mod is enough.
        Dim hour As Integer = (24 - TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).Hours) Mod 24
        Assert.Equal({"********" & hour.ToString("00") & "0000.000000-000"}, Query("SELECT StartTime FROM Win32_ScheduledJob"))
        Assert.Contains("cmd /c time 23:59:56", Query("SELECT CommandLine FROM Win32_Process"))
    End Sub

    <Fact>
    Public Sub J47_EachPowerMenuSendsItsFlagAndOnlyLogOffKeepsTheForm()
        Dim log As String = Path.Combine(here, "synevel.log")
        Dim items As Object() = {Main.TurnOffToolStripMenuItem, Main.RestartToolStripMenuItem, Main.LogOffMenu, Main.ForceLogoffToolStripMenuItem,
                                 Main.ForceRebootToolStripMenuItem, Main.PowerDownToolStripMenuItem, Main.ForcePowerDownToolStripMenuItem}
        Dim flags As Integer() = {1, 2, 0, 4, 6, 8, 12}
        ' Runs before this test connects, right after the constructor's Reset: with no connection,
        ' none of the power items may be usable.
        Assert.DoesNotContain(items, Function(m) Ui(Function() m.Enabled And m.OwnerItem.Enabled))
        For i As Integer = 0 To 6
            Reset()
            Connect()
            Click(items(i))
            Assert.EndsWith("localhost - PowerOption: " & flags(i), File.ReadAllLines(log).Last())
            ' flags(i) belongs to items(i). Only the 0 flag, from LogOffMenu, leaves the
            ' connection in place; every other flag clears it.
            Assert.Equal(flags(i) = 0, Ui(Function() Main.ConnectionExists))
        Next
    End Sub

    <Fact>
    Public Sub J37_GroupPolicyMenusRefreshAndReport()
        Connect()
        Click(Main.GroupPolicyToolStripMenuItem)
        Assert.Equal("GPSvcDebugLevel = 0x30002 (verbose, log file)", Ui(Function() Main.debuglevelLabel.Text))
        For Each item As ToolStripMenuItem In {Main.BothComputerAndUserToolStripMenuItem, Main.OnlyComputerToolStripMenuItem, Main.OnlyUserToolStripMenuItem,
                                               Main.LocalPolicyMenuItem, Main.GPMCRSOPReportToolStripMenuItem, Main.RSOPReportToolStripMenuItem, Main.GPResultToolStripMenuItem}
            Click(item)
        Next
        ' Clicks the first link of linkGPResult through LinkLabel's protected OnLinkClicked, as a
        ' mouse click would.
        Ui(Sub() GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main.linkGPResult, {New LinkLabelLinkClickedEventArgs(Main.linkGPResult.Links(0))}))
        ' The three GPUpdate menu items each report success in a box; the report items report
        ' nothing.
        Assert.Equal(3, Messages.Where(Function(m) m.EndsWith("gpupdate started ok")).Count)
        Assert.Equal({"GPUpdate", "GPUPDATE /target:Computer", "GPUPDATE /target:User"}, Query("SELECT CommandLine FROM Win32_Process WHERE Name = 'GPUpdate.exe'"))
        WaitForCalls(5)
        ' Two report menus start gpresult, two start rsop.msc, and the local policy item starts
        ' gpedit.msc. Sorting removes the dependence on start order.
        Assert.Equal({"cmd /k gpresult /s localhost /user CORP\jdoe /v", "cmd /k gpresult /s localhost /user CORP\jdoe /v", "gpedit.msc /gpcomputer:localhost",
                      "rsop.msc /RsopMode:Logging /RsopTargetComp:localhost /RsopTargetUser:CORP\jdoe", "rsop.msc /RsopMode:Logging /RsopTargetComp:localhost /RsopTargetUser:CORP\jdoe"},
                     Calls().OrderBy(Function(c) c))
    End Sub

    <Fact>
    Public Sub J37_GPUpdateGoesBySystemVersionAndOnlyToDomainMembers()
        ' On version 5.1 the refresh runs SECEDIT instead of GPUPDATE. "Only computer" gives one
        ' machine refresh, and "Both" gives a machine and a user refresh.
        Edit("Version=6.1.7601", "Version=5.1.2600")
        Connect()
        Click(Main.OnlyComputerToolStripMenuItem)
        Click(Main.BothComputerAndUserToolStripMenuItem)
        Assert.Equal({"SECEDIT /REFRESHPOLICY MACHINE_POLICY /ENFORCE", "SECEDIT /REFRESHPOLICY MACHINE_POLICY /ENFORCE", "SECEDIT /REFRESHPOLICY USER_POLICY /ENFORCE"},
                     Query("SELECT CommandLine FROM Win32_Process WHERE Name = 'SECEDIT.exe'"))
        Click(Main.GroupPolicyToolStripMenuItem)
        Assert.Equal("UserEnvDebugLevel = 0x0 (none)", Ui(Function() Main.debuglevelLabel.Text))
        Reset()
        Edit("DomainRole:uint16=1", "DomainRole:uint16=0")
        Connect()
        ' Without domain membership the GPUpdate menus are disabled, so the click below starts
        ' nothing and shows no box.
        Assert.False(Ui(Function() Main.GPUpdateToolStripMenuItem.Enabled Or Main.OnlyComputerToolStripMenuItem.Enabled))
        Click(Main.OnlyComputerToolStripMenuItem)
        Assert.Empty(Query("SELECT Name FROM Win32_Process WHERE Name = 'GPUPDATE.exe'"))
        Assert.Empty(Messages)
    End Sub
End Class
