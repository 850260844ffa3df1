' Services and processes tabs (J18-J28): one test a job, then the rules they rest on.
Public Class ServicesProcessesTests
    Public Sub New()
        Reset()
        Connect()
    End Sub

    Private Shared Function Svc() As ListView
        Return Main.ListView_Services
    End Function

    Private Shared Function Procs() As ListView
        Return Main.ListView_Processes
    End Function

    ' Shows the list's tab, presses its refresh button and waits for the list.
    Private Shared Sub Load(ByVal lv As ListView)
        ' Controls.Find searches all nested controls and the first match is taken. A missing name
        ' throws instead of returning Nothing.
        Dim tabs As TabControl = Find(Of TabControl)("Tabholder1")
        Ui(Sub()
               tabs.SelectedTab = CType(lv.Parent, TabPage)
               If lv Is Svc() Then Main.refreshsvc.PerformClick() Else Main.ProcessRefresh.PerformClick()
           End Sub)
        ' The list must hold rows and both wait panels must be hidden, so a half-finished load is
        ' not read.
        WaitUntil(Function() lv.Items.Count > 0 AndAlso Not Main.svc_wait_panel.Visible AndAlso Not Main.proc_wait_panel.Visible)
    End Sub

    Private Shared Function Row(ByVal lv As ListView, ByVal col As Integer, ByVal text As String) As ListViewItem
        ' Returns Nothing when no row has that text in that column. Pick and Cells then fail, so
        ' callers must name rows that exist.
        Return Ui(Function() lv.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.SubItems(col).Text = text))
    End Function

    Private Shared Sub Pick(ByVal lv As ListView, ByVal col As Integer, ByVal text As String)
        Dim item As ListViewItem = Row(lv, col, text)
        Ui(Sub() item.Selected = True)
    End Sub

    Private Shared Function Cells(ByVal lv As ListView, ByVal col As Integer, ByVal text As String) As String()
        ' Row makes its own Ui call here. Invoke from the UI thread runs the delegate directly, so
        ' this nesting does not block.
        Return Ui(Function() Row(lv, col, text).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(i) i.Text).ToArray())
    End Function

    Private Shared Function Texts(ByVal lv As ListView, ByVal col As Integer) As String()
        Return Ui(Function() lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(col).Text).ToArray())
    End Function

    ' Raises a control's event through its protected On... method.
    ' A property of the matching instances on the stand-in computer.
    Private Shared Function Wmi(ByVal wql As String, ByVal prop As String) As String
        ' Joins the property of every matching instance with commas. A query with no match gives
        ' "", which the tests use to check that a service or job is gone.
        Return Ui(Function() String.Join(",", Main.wmi.wmiQuery(wql).Cast(Of Management.ManagementObject).Select(Function(o) Convert.ToString(o(prop)))))
    End Function

    Private Shared Function Service(ByVal name As String, Optional ByVal prop As String = "State") As String
        ' The name goes straight into the WQL. Service("Spooler") reads the State of the Spooler
        ' service, or "" once it is deleted.
        Return Wmi("SELECT * FROM Win32_Service WHERE Name='" & name & "'", prop)
    End Function

    Private Shared Function OpenProcInfo() As ProcInfo
        Return Ui(Function() Application.OpenForms.OfType(Of ProcInfo).LastOrDefault())
    End Function

    <Fact>
    Public Sub J18_RefreshListsServicesInColourAndSortsEachColumnBothWays()
        Load(Svc)
        Assert.Equal(14, Ui(Function() Svc.Items.Count))
        Assert.Equal({"Fax", "Stopped", "Manual"}, Cells(Svc, 3, "Fax").Take(3))
        ' A stopped service gets image 1 in dark red; a running one gets image 0 in dark green.
        Assert.Equal({1, Color.DarkRed.ToArgb, 0, Color.DarkGreen.ToArgb}, Ui(Function() {Row(Svc, 3, "Fax"), Row(Svc, 3, "Spooler")}.SelectMany(Function(i) {i.ImageIndex, i.ForeColor.ToArgb})))
        ' A leading "." marks the sorted column and its ascending order. A second click on the
        ' same column turns the mark into a space and reverses the order.
        Assert.Equal(".Name", Ui(Function() Svc.Columns(0).Text))
        Raise(Svc, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal({"Name", ".State"}, Ui(Function() {Svc.Columns(0).Text, Svc.Columns(1).Text}))
        Assert.Equal({"Paused", "Running", "Stopped"}, Texts(Svc, 1).Distinct())
        Raise(Svc, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal(" State", Ui(Function() Svc.Columns(1).Text))
        Assert.Equal({"Stopped", "Running", "Paused"}, Texts(Svc, 1).Distinct())
        Ui(Sub() Main.RefreshMenu.PerformClick())
        ' After a refresh the State header has no mark left.
        WaitUntil(Function() Svc.Items.Count = 14 AndAlso Svc.Columns(1).Text = "State")
    End Sub

    <Fact>
    Public Sub J19_StartRestartAndStopShowProgressAndTheNewState()
        Load(Svc)
        ' Restarting should start a new fxssvc.exe, so a changed CreationDate shows that the
        ' restart really stopped and started the service.
        Dim made As Func(Of String) = Function() Wmi("SELECT CreationDate FROM Win32_Process WHERE Name='fxssvc.exe'", "CreationDate")
        Pick(Svc, 3, "Fax")
        Ui(Sub() Main.svcstart.PerformClick())
        ' Once started, the row shows Running, the action label names the service, and the
        ' progress panel is hidden again with its bar at 100.
        Assert.Equal({"Running", "Starting Fax", "100", "False"}, Ui(Function() {Cells(Svc, 3, "Fax")(1), Main.Label_SvcAction.Text, CStr(Main.ProgressBar_SvcAction.Value), CStr(Main.Panel_SvcAction.Visible)}))
        Dim started As String = made()
        Pick(Svc, 3, "Fax")
        Ui(Sub() Main.svcrestart.PerformClick())
        Assert.Equal("Running", Service("Fax"))
        Assert.NotEqual(started, made())
        Pick(Svc, 3, "Fax")
        Ui(Sub() Main.svcstop.PerformClick())
        Assert.Equal("Stopped|Stopped|1", Service("Fax") & "|" & Cells(Svc, 3, "Fax")(1) & "|" & Ui(Function() Row(Svc, 3, "Fax").ImageIndex))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J19_RefusedControlsShowTheirCodesText()
        Load(Svc)
        Pick(Svc, 3, "Schedule")
        Ui(Sub() Main.svcstop.PerformClick())
        Pick(Svc, 3, "Netlogon")
        Ui(Sub() Main.svcstart.PerformClick())
        Pick(Svc, 3, "TlntSvr")
        ' The start and close are posted with BeginInvoke, so they run after the harness's tick
        ' has returned. The message box raised by the disabled service is then answered by a later
        ' tick.
        OnDialog = Sub(f) f.BeginInvoke(Sub()
                                            CType(f, SvcInfo).btnSvcStart.PerformClick()
                                            f.Close()
                                        End Sub)
        Ui(Sub() Main.mnuSvcProperties.PerformClick())
        Assert.Equal({"Error: The requested control code cannot be sent to the service because the state of the service.",
                      "Error: The service is already running", "Service Properties: The service has been disabled from the system."}, Messages)
        ' All three refused controls leave the services as they were.
        Assert.Equal("Running,Paused,Stopped", Service("Schedule") & "," & Service("Netlogon") & "," & Service("TlntSvr"))
    End Sub

    <Fact>
    Public Sub J20_StartModeMenusChangeTheModeAndTheTicksFollow()
        Load(Svc)
        Pick(Svc, 3, "Fax")
        Ui(Sub() Main.AutomaticMenu.PerformClick())
        Assert.Equal("Auto", Service("Fax", "StartMode"))
        Pick(Svc, 3, "Fax")
        Assert.Equal({"Auto", "True", "False"}, Ui(Function() {Cells(Svc, 3, "Fax")(2), CStr(Main.AutomaticMenu.Checked), CStr(Main.ManualMenu.Checked)}))
    End Sub

    <Fact>
    Public Sub J20_StartModeAndStateDecideWhichControlsAreOffered()
        Load(Svc)
        ' Lists the enabled control items, followed by the checked start-mode item, e.g.
        ' "Stop,Restart,Automatic" for a running automatic service.
        Dim offered As Func(Of String) = Function() String.Join(",", {Main.svcstart, Main.svcstop, Main.svcrestart}.Where(Function(m) m.Enabled).Concat({Main.AutomaticMenu, Main.ManualMenu, Main.DisabledMenu}.Where(Function(m) m.Checked)).Select(Function(m) m.Text))
        Dim seen As New List(Of String)
        For Each name As String In {"Spooler", "Fax", "Netlogon", "TlntSvr", "TermService"}
            Pick(Svc, 3, name)
            seen.Add(Ui(offered))
        Next
        ' Fax, stopped and manual, gets only Start. Netlogon, which is paused, gets all three
        ' controls. Disabled TlntSvr gets no control.
        Assert.Equal({"Stop,Restart,Automatic", "Start,Manual", "Start,Stop,Restart,Automatic", "Disabled", "Stop,Restart,Manual"}, seen)
    End Sub

    <Fact>
    Public Sub J21_PropertiesFromDoubleClickEnterAndMenuAndTheirButtonsActOnTheService()
        Load(Svc)
        Pick(Svc, 3, "LanmanServer")
        Dim seen As New List(Of String)
        Dim show As Action(Of SvcInfo) = Sub(d) seen.Add(d.lblSvcStatus.Text & ":" & String.Concat({d.btnSvcStart, d.btnSvcStop, d.btnSvcPause, d.btnSvcResume}.Where(Function(b) b.Enabled).Select(Function(b) b.Text)))
        ' Double click and Enter each open the properties dialog; the menu opens it a third time
        ' below.
        For Each open As Action In {Sub() Raise(Svc, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)), Sub() Raise(Svc, "OnKeyDown", New KeyEventArgs(Keys.Return))}
            OnDialog = Sub(f)
                           Dim d As SvcInfo = CType(f, SvcInfo)
                           seen.Add(String.Join("|", d.txtSvcCaption.Text, d.txtSvcName.Text, d.txtSvcPath.Text, d.svcStartupCombo.Text))
                           show(d)
                           f.Close()
                       End Sub
            open()
        Next
        OnDialog = Sub(f)
                       Dim d As SvcInfo = CType(f, SvcInfo)
                       ' The order pause, resume, stop, start ends with the service running, and
                       ' each step's status and enabled buttons are recorded.
                       For Each b As Button In {d.btnSvcPause, d.btnSvcResume, d.btnSvcStop, d.btnSvcStart}
                           b.PerformClick()
                           show(d)
                       Next
                       ' Index 1 of the start-up list sets Manual, as the checks below show.
                       d.svcStartupCombo.SelectedIndex = 1
                       f.Close()
                   End Sub
        Ui(Sub() Main.mnuSvcProperties.PerformClick())
        Dim props As String = "Server|LanmanServer|C:\Windows\system32\svchost.exe -k netsvcs|Auto"
        Assert.Equal({props, "Running:StopPause", props, "Running:StopPause", "Paused:Resume", "Running:StopPause", "Stopped:Start", "Running:StopPause"}, seen)
        Assert.Equal("Running", Service("LanmanServer"))
        Assert.Equal("Manual", Service("LanmanServer", "StartMode"))
        Assert.Equal({"Running", "Manual"}, Cells(Svc, 3, "LanmanServer").Skip(1).Take(2))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J22_DeleteServiceIsConfirmedStopsARunningServiceAndDropsTheRow()
        Load(Svc)
        Pick(Svc, 3, "Spooler")
        ' Answering No keeps the service; the Yes below deletes it.
        Replies.Enqueue(DialogResult.No)
        Ui(Sub() Main.DeleteServiceToolStripMenuItem.PerformClick())
        Assert.Equal("Running", Service("Spooler"))
        Replies.Enqueue(DialogResult.Yes)
        Ui(Sub() Main.DeleteServiceToolStripMenuItem.PerformClick())
        Assert.Equal("", Service("Spooler"))
        Assert.Null(Row(Svc, 3, "Spooler"))
        ' One row fewer than the fourteen loaded.
        Assert.Equal(13, Ui(Function() Svc.Items.Count))
        Assert.All(Messages, Sub(m) Assert.StartsWith("DELETE  SPOOLER ?: Are you sure", m))
        ' Deleting a service that is not there gives the not-found code.
        Assert.Equal(-1, Form1.UninstallService("NoSuchService"))
    End Sub

    <Fact>
    Public Sub J19_J26_LostConnectionIsAFailedStopAndEndsTheSvchostListing()
        Load(Procs)
        ' A process row is picked first, so the svchost menu below has a process to list.
        Pick(Procs, 1, "988")
        Load(Svc)
        Pick(Svc, 3, "Spooler")
        Ui(Sub() Main.wmi.wmiQuery("SELECT * FROM Win32_OperatingSystem").Cast(Of Management.ManagementObject).First().InvokeMethod("Win32Shutdown", New Object() {1, 0}))
        Ui(Sub() Main.svcstop.PerformClick())
        Ui(Sub() Main.svchostMenuItem.PerformClick())
        Assert.Equal("Error: Unknown return code [-1]", Messages.Last())
    End Sub

    <Fact>
    Public Sub J23_GoogleLookupsHandTheSearchToTheShellWhichMonoCannotOpen()
        Load(Svc)
        Pick(Svc, 3, "Spooler")
        ' The menu's exception reaches the test through Invoke and is unwrapped once. Its stack
        ' trace must show that Process.Start was called from the click handler.
        Dim failed As Exception = Record.Exception(Sub() Ui(Sub() Main.GoogleLookupToolStripMenuItem.PerformClick())).InnerException
        Assert.IsType(Of ComponentModel.Win32Exception)(failed)
        Assert.Matches("(?s)Process.Start .*GoogleLookupToolStripMenuItem_Click", failed.StackTrace)
        Load(Procs)
        Pick(Procs, 0, "notepad.exe")
        Ui(Sub() Main.mnuProcGoogle.PerformClick())
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J24_RefreshListsProcessesWithSystemIconsAndSortsNumbersAsNumbers()
        Load(Procs)
        Assert.Equal(13, Ui(Function() Procs.Items.Count))
        Assert.Equal(".Name", Ui(Function() Procs.Columns(0).Text))
        Assert.Equal({"System Idle Process", "System", "csrss.exe"}, Ui(Function() Procs.Items.Cast(Of ListViewItem).Where(Function(i) i.ImageIndex = 2).Select(Function(i) i.Text).ToArray()))
        Assert.Equal({"explorer.exe", "2412", "57324", "C:\Windows\Explorer.EXE", "21"}, Cells(Procs, 0, "explorer.exe"))
        Raise(Procs, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal({"Name", ".ID"}, Ui(Function() {Procs.Columns(0).Text, Procs.Columns(1).Text}))
        ' The IDs sort as numbers, so 988 comes before 1080, which a text sort would put the other
        ' way round.
        Assert.Equal({"0", "4", "372", "500", "600", "900", "988", "1080", "1344", "2412", "2840", "3120", "3560"}, Texts(Procs, 1))
        Raise(Procs, "OnColumnClick", New ColumnClickEventArgs(1))
        Assert.Equal({"3560", "3120", "2840"}, Texts(Procs, 1).Take(3))
        Ui(Sub() Main.RefreshToolStripMenuItem.PerformClick())
        WaitUntil(Function() Procs.Items.Count = 13 AndAlso Main.ProcessRefresh.Enabled)
        Assert.Equal({".Name", " ID"}, Ui(Function() {Procs.Columns(0).Text, Procs.Columns(1).Text}))
    End Sub

    <Fact>
    Public Sub J25_KillFromTheMenuAndFromProcInfoEndsTheProcessAndDropsItsRow()
        Load(Procs)
        Pick(Procs, 0, "notepad.exe")
        Ui(Sub() Main.mnuProcKill.PerformClick())
        Pick(Procs, 0, "mspaint.exe")
        Ui(Sub() Main.PropertiesToolStripMenuItem.PerformClick())
        ' Kill in the ProcInfo dialog ends the process, closes the dialog and drops the row.
        Ui(Sub() OpenProcInfo().Button_Kill.PerformClick())
        Assert.Null(Row(Procs, 0, "mspaint.exe"))
        Assert.Null(OpenProcInfo())
        Assert.DoesNotMatch("notepad|mspaint", Wmi("SELECT Name FROM Win32_Process", "Name"))
        ' Thirteen rows less the two killed processes.
        Assert.Equal(11, Ui(Function() Procs.Items.Count))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J25_SystemProcessesCannotBeKilledOrLookedUp()
        Load(Procs)
        Dim offered As New List(Of String)
        For Each name As String In {"System Idle Process", "System", "csrss.exe", "winlogon.exe"}
            Pick(Procs, 0, name)
            Ui(Sub() Main.PropertiesToolStripMenuItem.PerformClick())
            ' The menus and the dialog's Kill button are all disabled for the three system
            ' processes. winlogon.exe, listed after them, gets all three.
            offered.Add(Ui(Function() String.Join(",", Main.mnuProcKill.Enabled, Main.mnuProcGoogle.Enabled, OpenProcInfo().Button_Kill.Enabled)))
            Ui(Sub() OpenProcInfo().Close())
        Next
        Assert.Equal({"False,False,False", "False,False,False", "False,False,False", "True,True,True"}, offered)
    End Sub

    <Fact>
    Public Sub J26_ProcInfoCopyPathAndTheServicesOfAnSvchost()
        Load(Procs)
        ' 1344 is spoolsv.exe, not an svchost, so the svchost menu stays hidden.
        Pick(Procs, 1, "1344")
        Dim shown As New List(Of String)
        For Each open As Action In {Sub() Raise(Procs, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)),
                                    Sub() Raise(Procs, "OnKeyDown", New KeyEventArgs(Keys.Enter)),
                                    Sub() Ui(Sub() Main.PropertiesToolStripMenuItem.PerformClick())}
            open()
            Dim d As ProcInfo = OpenProcInfo()
            shown.Add(Ui(Function() String.Join("|", d.Text, d.txtProcName.Text, d.txtProcPath.Text, d.txtProcPid.Text)))
            Ui(Sub() d.btnClose.PerformClick())
        Next
        Assert.Equal(Enumerable.Repeat("spoolsv.exe Properties|spoolsv.exe|C:\Windows\System32\spoolsv.exe|1344", 3), shown)
        Ui(Sub() Main.mnuCopyPath.PerformClick())
        Assert.Equal("C:\Windows\System32\spoolsv.exe", Ui(Function() Clipboard.GetText()))
        Assert.False(Ui(Function() Main.svchostMenuItem.Visible))
        ' 988 is an svchost, and its listing names the four services it hosts.
        Pick(Procs, 1, "988")
        Ui(Sub() Main.svchostMenuItem.PerformClick())
        Assert.Equal({"svchost  [988]", "LanmanServer,Schedule,Winmgmt,wuauserv", "True"}, Ui(Function() {Main.svcHostTitile.Text, String.Join(",", Main.svchostTextBox.Lines.Where(Function(l) l <> "")), CStr(Main.svchostPanel.Visible)}))
        Ui(Sub() Main.btn_closeSvcHost.PerformClick())
        Assert.False(Ui(Function() Main.svchostPanel.Visible))
    End Sub

    <Fact>
    Public Sub J27_RunStartsTheCommandDirectlyThroughPsexecOrAsAnInteractiveJob()
        Load(Procs)
        Ui(Sub()
               Main.newprocess.Text = "calc.exe"
               Main.RunNewProcess.PerformClick()
           End Sub)
        WaitUntil(Function() Main.ProcessRefresh.Enabled AndAlso Row(Procs, 0, "calc.exe") IsNot Nothing)
        ' The psexec path as the options load it, set here: Save_Button would write the shared user settings.
        Dim psexec As Reflection.FieldInfo = GetType(Form1).GetField("psexecfile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim saved As Object = psexec.GetValue(Main)
        Try
            For Each path As String In {"", IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Harness).Assembly.Location), "files", "psexec.exe")}
                ' The private field is set as well as the box, because the run reads the path the
                ' options loaded.
                psexec.SetValue(Main, path)
                Ui(Sub()
                       Main.psexecpath.Text = path
                       Main.interactive.Checked = True
                       Main.newprocess.Text = "notepad.exe"
                       Main.RunNewProcess.PerformClick()
                   End Sub)
                WaitUntil(Function() Main.ProcessRefresh.Enabled)
            Next
        Finally
            ' Both the field and the box are put back, since Main is shared with later tests.
            psexec.SetValue(Main, saved)
            Ui(Sub()
                   Main.psexecpath.Text = CStr(saved)
                   Main.interactive.Checked = False
               End Sub)
        End Try
        Assert.Equal("True", Wmi("SELECT * FROM Win32_ScheduledJob WHERE Command='notepad.exe'", "InteractWithDesktop"))
        Assert.Contains("psexec.exe \\localhost -w C:\ -d -i notepad.exe", Calls())
    End Sub

    <Fact>
    Public Sub J28_ScheduleCreatesTheJobForTheTimeAndShowsItsId()
        Load(Procs)
        Ui(Sub()
               Main.newprocess.Text = "defrag c:"
               Main.ScheduleTime.Text = "14:30"
               Main.ScheduleButton.PerformClick()
           End Sub)
        Assert.Equal({"Task Scheduled: Scheduled task created successfully." & vbCrLf & "JobID: 1"}, Messages)
        ' VB's Mod keeps the sign of its left side, so adding 24 and applying Mod again keeps the
        ' hour in 0 to 23. With a +16 offset, 14 - 16 = -2, and -2 Mod 24 = -2, giving 22.
        Dim hour As Integer = ((14 - TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).Hours) Mod 24 + 24) Mod 24
        Assert.Equal("********" & hour.ToString("00") & "3000.000000-000", Wmi("SELECT * FROM Win32_ScheduledJob WHERE Command='defrag c:'", "StartTime"))
    End Sub

    <Fact>
    Public Sub J28_ScheduleButtonOnlyForAValidTimeAndACommand()
        Load(Procs)
        Dim enabled As New List(Of Boolean)
        ' Only 00:00 and 23:59 pass. A one-digit hour, hour 24, minute 60, letters, no colon and
        ' two colons all leave the button disabled.
        For Each time As String In {"9:30", "24:00", "12:60", "ab:cd", "12345", "1:2:3", "00:00", "23:59"}
            Ui(Sub() Main.ScheduleTime.Text = time)
            enabled.Add(Ui(Function() Main.ScheduleButton.Enabled))
        Next
        Assert.Equal({False, False, False, False, False, False, True, True}, enabled)
        ' The last time tried, 23:59, left the button enabled, so this click reaches its handler.
        ' No command is set in this test, and it must create no job and show no box.
        Ui(Sub() Main.ScheduleButton.PerformClick())
        Assert.Empty(Messages)
        Assert.Equal("", Wmi("SELECT * FROM Win32_ScheduledJob", "Command"))
    End Sub
End Class
