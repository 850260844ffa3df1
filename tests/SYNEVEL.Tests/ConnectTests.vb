' J02-J09: connect and the OS tab, on the stand-in computer of data/localhost.txt (WS-LAB01, CORP\jdoe
' logged on, its clock 37 s behind).
Public Class ConnectTests
    ''' <summary>
    ''' As in the other test class, each Fact gets a new instance, so Reset runs before every test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ' Raises a control's event the way a person's click, double click or hover does.
    Private Shared ReadOnly Twice As New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)

    Private Shared Function Data(Optional ByVal name As String = "localhost") As String
        Return Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), name & ".txt")
    End Function

    Private Shared Function Text(ByVal c As Control) As String
        Return Ui(Function() c.Text)
    End Function

    Private Shared Function Shares() As String()
        Return Ui(Function() Main.ListView_shares.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Function

    ''' <summary>
    ''' First throws InvalidOperationException when no item has the name, so asking for a share that
    ''' is not listed fails the test at this point.
    ''' </summary>
    Private Shared Sub SelectShare(ByVal name As String)
        Ui(Sub() Main.ListView_shares.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).Selected = True)
    End Sub

    ' What happens to the connected computer outside the program: it is powered off, or a share is
    ' added (as the share wizard would).
    Private Shared Sub PowerOff()
        ' This goes through the program's own WMI scope, so it acts on the computer the form is
        ' connected to; flag 1 of Win32Shutdown is a shutdown.
        For Each o As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher(SYNEVEL.wmiConnection.wmiScope, New System.Management.ObjectQuery("SELECT * FROM Win32_OperatingSystem")).Get()
            o.InvokeMethod("Win32Shutdown", New Object() {1, 0})
        Next
    End Sub

    Private Shared Sub NewShare(ByVal name As String)
        ' Win32_Share.Create takes its arguments in the order Path, Name, Type, and type 0 is a
        ' disk share; "Call New" runs the method on a new object without keeping it.
        Call New System.Management.ManagementClass(SYNEVEL.wmiConnection.wmiScope, New System.Management.ManagementPath("Win32_Share"), Nothing).InvokeMethod("Create", New Object() {"C:\" & name, name, 0})
    End Sub

    Private Shared Function LastLogLine() As String
        ' The log path is a private field of the form, so it is read by reflection; the last line
        ' is the newest entry.
        Return File.ReadAllLines(CStr(GetType(Form1).GetField("LogFilePath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main))).Last()
    End Function

    ''' <summary>
    ''' A negative result means the shown time is behind the local clock: a remote clock 37 s behind
    ''' gives about -37, which the ranges of -39 to -35 below allow.
    ''' </summary>
    Private Shared Function SecondsOff(ByVal shown As String) As Double
        Return (Date.Parse(shown) - Now).TotalSeconds
    End Function

    <Fact>
    Public Sub J02_GoConnectsAndFillsTheOsTab()
        Try
            SYNEVEL.My.MySettings.Default.sv = True  ' a tab ticked in options loads at once
            Connect()
        Finally
            ' Finally puts the setting back even when Connect throws, so the next tests start with
            ' it off.
            SYNEVEL.My.MySettings.Default.sv = False
        End Try
        ' The services list is filled some time after the connect, so its count of 14 is polled.
        WaitUntil(Function() Main.ListView_Services.Items.Count = 14)
        Assert.True(Ui(Function() Main.ConnectionExists))
        Assert.Equal({"WS-LAB01", "127.0.0.1", "Microsoft Windows 7 Enterprise", "Service Pack 1", "6.1.7601", "CORP\jdoe", "9.0.8112.16421"},
                     {Text(Main.Label_Name), Text(Main.Label_IP), Text(Main.Label_OS), Text(Main.Label_SP), Text(Main.Label_Ver), Text(Main.Label_User), Text(Main.ie)})
        ' 93784 s is 1 day, 2 h, 3 min and 4 s, so the boot time shown must lie that far back,
        ' give or take a minute.
        Assert.Equal(Now.AddSeconds(-93784), Date.Parse(Text(Main.Label_Boot)), TimeSpan.FromMinutes(1))
        ' And does not short-circuit here: all three buttons must be enabled.
        Assert.True(Ui(Function() Main.HWButton.Enabled And Main.addshare.Enabled And Main.button_clock.Enabled))
        Assert.Equal("localhost", Ui(Function() Main.computername.Items(0)))
        ' The connected name must be saved in the HistoryItems value (an array of strings) under
        ' Software\Zalrorio of the current user.
        Assert.Contains("localhost", CType(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Zalrorio").GetValue("HistoryItems"), String()))
        Assert.EndsWith("localhost - connected", LastLogLine())
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J02_GoRefusesAnEmptyNameASilentNameAndAComputerThatRefusesWmi()
        ' Each name reaches a different refusal: a blank name, a name under the reserved .invalid
        ' domain that never resolves, and this machine's own host name, which resolves but is
        ' expected to refuse WMI.
        For Each name As String In {" ", "nosuchpc.invalid", Net.Dns.GetHostName()}
            Connect(name)
        Next
        Assert.Equal({"SYNEVEL: Please enter a computer name", "SYNEVEL: nosuchpc.invalid does not answer", "SYNEVEL: unable to connect to " & Net.Dns.GetHostName() & " through WMI"}, Messages)
        ' The assertion fails if any attempt left a connection, or left the GO button disabled.
        Assert.False(Ui(Function() Main.ConnectionExists Or Not Main.GO_Button.Enabled))
    End Sub

    <Fact>
    Public Sub J03_PingShowsTheAddressOrNoReply()
        Ui(Sub()
               Main.computername.Text = "localhost"
               Main.Ping.PerformClick()
           End Sub)
        Assert.Equal({"127.0.0.1", "localhost answers"}, {Text(Main.Label_IP), Ui(Function() Main.Panel2.Text)})
        Ui(Sub()
               Main.computername.Text = "nosuchpc.invalid"
               Main.Ping.PerformClick()
           End Sub)
        ' A failed ping clears the address shown by the successful one before it.
        Assert.Equal({"", "no reply from nosuchpc.invalid"}, {Text(Main.Label_IP), Ui(Function() Main.Panel2.Text)})
        Assert.Equal("", PingClass.GetIPfromName(""))
    End Sub

    <Fact>
    Public Sub J04_LostConnectionShowsTheMessageOnceAndClearsTheForm()
        Connect()
        PowerOff()
        SelectShare("tools")
        ' Deleting asks for confirmation, so a Yes is queued before the click.
        Replies.Enqueue(DialogResult.Yes)
        Ui(Sub() Main.delete_Share.PerformClick())  ' the delete and the refresh after it both fail
        ' Both the delete and the refresh hit the lost connection, but the broken-connection
        ' message must appear only once.
        Assert.Single(Messages.Where(Function(m) m.StartsWith("SYNEVEL - Remote Connection Broken: The connection with LOCALHOST")))
        Assert.False(Ui(Function() Main.ConnectionExists Or Main.HWButton.Enabled))
        Assert.Equal("", Text(Main.Label_Name) & Text(Main.Label_User))
    End Sub

    <Fact>
    Public Sub J05_AlternativeCredentialsConnectAndClearStripsTheComputerName()
        Ui(Sub()
               Main.SettingAltPass.Text = "wrong"
               Main.AltUserCheckBox.Checked = True
               Main.altusername_TextBox.Text = "admin"
           End Sub)
        Connect()
        Assert.Equal({"SYNEVEL: unable to connect to localhost through WMI"}, Messages)
        Assert.Equal("localhost\admin", Text(Main.altusername_TextBox))
        Ui(Sub() Main.SettingAltPass.Text = "Secret1")
        Connect()
        Assert.True(Ui(Function() Main.ConnectionExists))
        Assert.Equal("CORP\jdoe", Text(Main.Label_User))
        Ui(Sub() Main.ButtonClear.PerformClick())
        Assert.Equal("admin", Text(Main.altusername_TextBox))
        ' After Clear, the IPC$ session made for the other credentials is expected to be deleted
        ' through net use.
        WaitUntil(Function() Calls().Contains("net use \\localhost\ipc$ /delete /y"))
    End Sub

    <Fact>
    Public Sub J06_DisplayTogglesOfTheOsTab()
        Connect()
        Raise(Main.LabelOS, "OnClick")
        ' Clicking the OS caption label switches the value between the OS name and its version; a
        ' double click on the value switches it back.
        Assert.Equal({"6.1.7601", "os version"}, {Text(Main.Label_OS), Text(Main.LabelOS)})
        Raise(Main.Label_OS, "OnMouseDoubleClick", Twice)
        Assert.Equal("Microsoft Windows 7 Enterprise", Text(Main.Label_OS))
        Dim boot As String = Text(Main.Label_Boot)
        Raise(Main.LabelBoot, "OnClick")
        Assert.Equal("time", Text(Main.LabelBoot))
        Dim clock As String = Text(Main.Label_Boot)
        ' In "time" mode the label shows the remote clock, which the data file sets 37 s behind.
        Assert.InRange(SecondsOff(clock), -39, -35)
        ' A change of the text within the wait shows that the remote clock keeps ticking instead
        ' of being shown once.
        WaitUntil(Function() Main.Label_Boot.Text <> clock, 5)
        Raise(Main.Label_Boot, "OnMouseDoubleClick", Twice)
        Assert.Equal({boot, "last boot"}, {Text(Main.Label_Boot), Text(Main.LabelBoot)})
        Raise(Main.ielabel, "OnClick")
        ' Proxy mode clears the IE box for typing and shows the proxyset button; a second click
        ' restores the IE version.
        Assert.Equal({"proxy", ""}, {Text(Main.ielabel), Text(Main.ie)})
        Assert.True(Ui(Function() Main.proxyset.Visible))
        Raise(Main.ielabel, "OnClick")
        Assert.Equal({"ie version", "9.0.8112.16421"}, {Text(Main.ielabel), Text(Main.ie)})
        SYNEVEL.pc.IEProxy = "proxy.corp.example.com:8080"  ' what the remote registry gives on Windows
        Raise(Main.ie, "OnMouseEnter")
        Assert.Equal("proxy.corp.example.com:8080", Text(Main.ie))
        Raise(Main.ie, "OnMouseLeave")
        Assert.Equal("9.0.8112.16421", Text(Main.ie))
        Raise(Main.Label_User, "OnDoubleClick")
        ' A double click on the user shows that user's SID; a second one goes back to the name.
        Assert.Equal("S-1-5-21-1715567821-926492609-3039255073-1108", Text(Main.Label_User))
        Raise(Main.Label_User, "OnDoubleClick")
        Assert.Equal("CORP\jdoe", Text(Main.Label_User))
    End Sub

    <Fact>
    Public Sub J07_ClockButtonShowsComputerLocalAndRemoteTime()
        Connect()
        Dim shown As String() = Nothing
        ' The handler copies the dialog's fields and then closes the dialog, so it does not stay
        ' open after the clock button's click.
        OnDialog = Sub(f)
                       Dim t As SYNEVEL.time = CType(f, SYNEVEL.time)
                       shown = {t.txt_computername.Text, t.lbl_localtime.Text, t.txt_RemoteTime.Text}
                       f.Close()
                   End Sub
        Ui(Sub() Main.button_clock.PerformClick())
        Assert.Equal("localhost", shown(0))
        ' The local time shown must be within 2 s behind to 1 s ahead of now.
        Assert.InRange(SecondsOff(shown(1)), -2, 1)
        Assert.InRange(SecondsOff(shown(2)), -39, -35)
    End Sub

    <Fact>
    Public Sub J08_ProxySetChecksServerColonPort()
        Connect()
        Raise(Main.ielabel, "OnClick")
        ' The first value has no port and must get the format message; only the first and the last
        ' of the three messages are checked.
        For Each proxy As String In {"proxyhost", "proxy.corp.example.com:3128", ""}
            Ui(Sub()
                   Main.ie.Text = proxy
                   Main.proxyset.PerformClick()
               End Sub)
        Next
        ' The write itself needs the remote registry (follow-through): its error is shown.
        Assert.Equal(3, Messages.Count)
        Assert.EndsWith("proxy server should be in the form:" & vbCrLf & "<server>:<port>", Messages(0))
        Assert.Contains("unable to set proxy", Messages(2))
        Raise(Main.ielabel, "OnClick")  ' back to "ie version": clearing the form keeps the label's mode
    End Sub

    <Fact>
    Public Sub J09_SharesListOpenAndProperties()
        Connect()
        Assert.Equal({"admin$", "c$", "scans", "tools"}, Shares())
        SelectShare("scans")
        ' Opening is tried by double click, context menu and button; the log must end with the
        ' access entry.
        Raise(Main.ListView_shares, "OnMouseDoubleClick", Twice)
        Ui(Sub() Main.shareMenu_open.PerformClick())
        Ui(Sub() Main.Button_openshare.PerformClick())
        Assert.EndsWith("localhost - scans accessed", LastLogLine())
        Dim shown As Object() = Nothing
        OnDialog = Sub(f)
                       Dim s As SYNEVEL.ShareInfo = CType(f, SYNEVEL.ShareInfo)
                       shown = {s.txt_PCName.Text, s.txtShareName.Text, s.txtSharePath.Text, s.PictureBox1.Image IsNot Nothing}
                       s.Cancel_Button.PerformClick()
                   End Sub
        Ui(Sub() Main.shareMenu_path.PerformClick())
        ' The path comes from the share itself, d:\scans, not from its name.
        Assert.Equal(New Object() {"localhost", "scans", "d:\scans", True}, shown)
    End Sub

    <Fact>
    Public Sub J09_AddThroughTheWizardThenRefresh()
        Connect()
        NewShare("Data")
        Ui(Sub() Main.addshare.PerformClick())
        Assert.Contains("data", Shares())
        NewShare("Logs")
        Ui(Sub() Main.shareMenu_add.PerformClick())
        Assert.Contains("logs", Shares())
        Assert.Equal(2, Calls().Count(Function(c) c = "SHRPUBW.EXE /s localhost"))
    End Sub

    <Fact>
    Public Sub J09_DeleteOnlyAfterConfirmation()
        Connect()
        SelectShare("tools")
        ' No keeps the share and Yes removes it; every message shown must be the confirmation
        ' prompt, whose caption has the share name in capitals.
        Replies.Enqueue(DialogResult.No)
        Ui(Sub() Main.shareMenu_delete.PerformClick())
        Assert.Contains("tools", Shares())
        Replies.Enqueue(DialogResult.Yes)
        Ui(Sub() Main.delete_Share.PerformClick())
        Assert.Equal({"admin$", "c$", "scans"}, Shares())
        Assert.All(Messages, Sub(m) Assert.StartsWith("DELETE TOOLS ?: Are you sure", m))
    End Sub

    <Fact>
    Public Sub J09_RuleDriveAndAdminSharesCannotBeDeleted()
        Connect()
        ' Only scans may be deleted: for c$ and admin$ both the button and the menu entry must be
        ' disabled, for scans both enabled.
        For Each share As String In {"c$", "admin$", "scans"}
            SelectShare(share)
            Assert.Equal(share = "scans", Ui(Function() Main.delete_Share.Enabled))
            Assert.Equal(share = "scans", Ui(Function() Main.shareMenu_delete.Enabled))
        Next
    End Sub

    <Fact>
    Public Sub J09_RuleAtMost49SharesListed()
        ' Sixty shares S1 to S60 are added to the four the computer already has, 64 in all, but
        ' only 49 may be listed.
        File.AppendAllText(Data(), String.Concat(Enumerable.Range(1, 60).Select(Function(i) vbLf & "[Win32_Share]" & vbLf & "Name=S" & i & vbLf & "Path=C:\S" & i & vbLf & "Type:uint32=0" & vbLf)))
        Connect()
        Assert.Equal(49, Shares().Length)
        Assert.Equal("share limit reached", Ui(Function() Main.Panel2.Text))
    End Sub

    <Fact>
    Public Sub J02_RuleSeveralUsersAndScreenSaver()
        ' A second explorer.exe owned by CORP\asmith adds a second logged-on user, and a running
        ' .scr process stands for a screen saver.
        File.AppendAllText(Data(), vbLf & "[Win32_Process]" & vbLf & "Name=explorer.exe" & vbLf & "Caption=explorer.exe" & vbLf & "@User=asmith" & vbLf & "@Domain=CORP" & vbLf & "@Sid=S-1-5-21-1-2-3-1110" & vbLf &
                           "[Win32_Process]" & vbLf & "Name=ssText3d.scr" & vbLf & "Caption=ssText3d.scr" & vbLf)
        Connect()
        Assert.Equal({"CORP\jdoe", "CORP\asmith"}, Ui(Function() Main.comboUsers.Items.Cast(Of String).ToArray()))
        Assert.True(Ui(Function() Main.comboUsers.Visible And Main.Label_User.BackColor = Color.LightGray))
        ' The combo box must be the control found at a point inside it, that is, not hidden behind
        ' the user label.
        Assert.Same(Main.comboUsers, Ui(Function() Main.comboUsers.Parent.GetChildAtPoint(Main.comboUsers.Location + New Size(5, 5))))
        Raise(Main.Label_User, "OnMouseEnter")
        Assert.Equal("screen saver running", Text(Main.Label_User))
        Raise(Main.Label_User, "OnMouseLeave")
        ' After the hover the label shows the second user, CORP\asmith, and not the first one
        ' listed.
        Assert.Equal("CORP\asmith", Text(Main.Label_User))
    End Sub

    <Fact>
    Public Sub J02_RuleNoOneLoggedOnShowsTheLastUser()
        Connect()
        Ui(Sub() Main.LogOffMenu.PerformClick())
        ' After the log off, a new connect finds no one logged on; hovering shows the last user
        ' instead.
        Connect()
        Assert.Equal("no one is logged on", Text(Main.Label_User))
        Raise(Main.Label_User, "OnMouseEnter")
        Assert.Equal("Last User: CORP\jdoe", Text(Main.Label_User))
    End Sub

    <Fact>
    Public Sub J02_RuleIeVersionFromMicrosoftIESummaryOnVersion5()
        File.WriteAllText(Data("127.0.0.1"), File.ReadAllText(Data()).Replace("Version=6.1.7601", "Version=5.1.2600") & vbLf & "[MicrosoftIE_Summary]" & vbLf & "Version=6.0.2900.5512" & vbLf)
        Connect("127.0.0.1")
        Assert.Equal({"5.1.2600", "6.0.2900.5512"}, {Text(Main.Label_Ver), Text(Main.ie)})
    End Sub
End Class
