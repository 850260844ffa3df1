' J29-J35: software, printers, mapped drives and startup tabs. Where a step needs the
' remote-registry client (not in Mono), the tests stop at it.
Public Class SoftwarePrintersTests
    Private Const Uninst As String = "[HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"

    ''' <summary>
    ''' xUnit constructs a new instance of the class for each test, so calling Reset here runs it
    ''' once before every test in this class.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    Private Shared Sub AddData(text As String)
        ' Appends to localhost.txt in the folder named by SYNEVEL_STANDINS. The text is wrapped in
        ' line feeds so the block starts on a line of its own even if the file lacks a final
        ' newline. Call this before the step that reads the data (LoadSoftware, Connect).
        File.AppendAllText(Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), "localhost.txt"), vbLf & text & vbLf)
    End Sub

    ''' <summary>Raises a control's own event (OnMouseDown, OnKeyDown...) as Windows would.</summary>
    Private Shared Function Names(list As ListView) As String()
        ' Returns item texts in list order, read on the UI thread through Ui. Assertions on it
        ' therefore check display order as well as content.
        Return Ui(Function() list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Function

    ''' <summary>
    ''' The steps run in order: connect, open the software tab from the menu, press the read button,
    ''' then poll until the wait panel hides. Asserting before that wait could see a partly filled
    ''' list.
    ''' </summary>
    Private Shared Sub LoadSoftware()
        Connect()
        Ui(Sub() Main.SoftwareToolStripMenuItem.PerformClick())
        Ui(Sub() Main.software_button.PerformClick())
        WaitUntil(Function() Not Main.sw_Wait_Panel.Visible)
    End Sub

    Private Shared Sub SelectSoftware(name As String)
        ' First throws if no item has exactly this text, so a misspelt name fails the test here
        ' rather than later.
        Ui(Sub() Main.swListView.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).Selected = True)
    End Sub

    Private Shared Function OpenSwInfo() As SwInfo
        ' OpenForms keeps opening order, so this gives the most recent SwInfo window, or Nothing
        ' when none is open.
        Return Ui(Function() Application.OpenForms.OfType(Of SwInfo).LastOrDefault())
    End Function

    Private Shared Function Processes(commandLine As String) As Integer
        ' Counts processes whose command line matches exactly. Backslashes are doubled because WQL
        ' string literals treat backslash as an escape, so "C:\Program Files\x" is sent as
        ' "C:\\Program Files\\x".
        Return Ui(Function() Main.wmi.wmiQuery("SELECT * FROM Win32_Process WHERE CommandLine = '" & commandLine.Replace("\", "\\") & "'").Count)
    End Function

    Private Shared Function PrinterRows() As String()
        ' One "name|type" string per grid row. Concatenation with & turns an empty cell into an
        ' empty string rather than failing.
        Return Ui(Function() Main.printerGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value & "|" & r.Cells(1).Value)).ToArray())
    End Function

    ''' <summary>Right-clicks the printer in that grid row, or below the rows when -1.</summary>
    Private Shared Sub RightClick(row As Integer)
        ' For -1 the point is 5 pixels in from the left and 5 pixels above the grid's bottom edge,
        ' below the rows when the grid is taller than its rows. Otherwise it is 5 pixels inside
        ' the top-left of that row's first cell.
        Dim at As Point = Ui(Function() If(row < 0, New Point(5, Main.printerGrid.Height - 5), Main.printerGrid.GetCellDisplayRectangle(0, row, False).Location + New Size(5, 5)))
        ' The grid's own mouse-down handling sets the menu items' Enabled states from the row hit.
        ' Closing the menu afterwards leaves no popup open, and those states remain for the caller
        ' to assert.
        Raise(Main.printerGrid, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, at.X, at.Y, 0))
        Ui(Sub() Main.printermenu.Close())
    End Sub

    Private Shared Sub ShowPrinters()
        Connect()
        Ui(Sub() Main.PrintersToolStripMenuItem.PerformClick())
        Ui(Sub() Main.printerRefresh.PerformClick())
    End Sub

    ''' <summary>Waits for these calls of the stand-in programs, quotes left out (the runtime moves them).</summary>
    Private Shared Sub Called(ParamArray expected As String())
        ' Rebuilt on every call so each poll sees new calls. Quotes are stripped from the recorded
        ' calls only, so expected strings must be written without quotes. Duplicate calls collapse
        ' into one entry.
        Dim seen As Func(Of HashSet(Of String)) = Function() New HashSet(Of String)(Calls().Select(Function(c) c.Replace("""", "")))
        Dim until As Date = Now.AddSeconds(20)
        ' Polls every 100 ms for up to 20 seconds, since the programs are started without waiting
        ' for them.
        While Not seen().IsSupersetOf(expected) AndAlso Now < until
            Threading.Thread.Sleep(100)
        End While
        ' Repeated after the loop so a timeout fails with the missing calls shown.
        Assert.Superset(New HashSet(Of String)(expected), seen())
    End Sub

    ''' <summary>The step reached is the remote-registry client, which Mono lacks.</summary>
    Private Shared Sub StopsAtRemoteRegistry(action As Action)
        ' ToString includes the stack trace, so the check passes when OpenRemoteBaseKey appears
        ' anywhere in the failure's trace.
        Assert.Contains("OpenRemoteBaseKey", Record.Exception(Sub() Ui(action)).ToString())
    End Sub

    <Fact>
    Public Sub J29_SoftwareButtonReadsBothUninstallKeysWithProgressAndHidesUpdates()
        LoadSoftware()
        ' Four entries in read order. The update entries in the data do not appear while
        ' ShowUpdates is unchecked.
        Assert.Equal({"Example Packer 9.20 (x64 edition)", "Example Ledger 2010", "Example Browser 17.0.1 (x86 en-US)", "Example Document Viewer 10.1.4"}, Names(Main.swListView))
        Assert.Equal(100, Ui(Function() Main.sw_ProgressBar.Value))
        Assert.Equal("ready.", Ui(Function() Main.Panel2.Text))
    End Sub

    <Fact>
    Public Sub J29_CancelKeepsWhatWasRead()
        ' Adds 1500 keys, Pkg0001 to Pkg1500, each with DisplayName "Tool n". Zero-padding keeps
        ' every key name four digits long.
        AddData(String.Join(vbLf, Enumerable.Range(1, 1500).Select(Function(i) Uninst & "Pkg" & i.ToString("0000") & "]" & vbLf & "DisplayName=Tool " & i)))
        ' Presses Cancel once progress reaches 5 percent. Later ProgressChanged events may press
        ' it again.
        Dim cancel As ComponentModel.ProgressChangedEventHandler = Sub(s, e) If e.ProgressPercentage >= 5 Then Main.sw_Cancel_Button.PerformClick()
        AddHandler Main.BackgroundWorker_SW.ProgressChanged, cancel
        Try
            LoadSoftware()
        Finally
            ' Removed in Finally so the handler cannot fire in later tests that share the same
            ' Main form.
            RemoveHandler Main.BackgroundWorker_SW.ProgressChanged, cancel
        End Try
        Assert.Contains("Example Packer 9.20 (x64 edition)", Names(Main.swListView))
        ' Between 2 and 1000 of the roughly 1500 entries remain. Reading stopped early, but what
        ' was already read is kept.
        Assert.InRange(Names(Main.swListView).Length, 2, 1000)
    End Sub

    <Fact>
    Public Sub J29_ShowUpdatesRefiltersWhatWasReadAndOnlyWindowsUpdatesAndHotfixesAreHidden()
        ' Three extra entries: a hotfix, one whose name merely starts with "Windows", and a
        ' lowercase "windows update" name. Only the hotfix is expected to be hidden.
        AddData(Uninst & "H1]" & vbLf & "DisplayName=Hotfix for Windows XP (KB1)" & vbLf & Uninst & "M1]" & vbLf & "DisplayName=Windows Media Player" & vbLf & Uninst & "U1]" & vbLf & "DisplayName=windows update agent")
        LoadSoftware()
        Dim shown As String() = {"Example Packer 9.20 (x64 edition)", "Windows Media Player", "windows update agent", "Example Ledger 2010", "Example Browser 17.0.1 (x86 en-US)", "Example Document Viewer 10.1.4"}
        Assert.Equal(shown, Names(Main.swListView))
        ' Gone from the registry now: only what was read can bring it back.
        Ui(Sub() Main.wmi.RegistryDeleteKey("localhost", Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\KB2532531"))
        Ui(Sub() Main.ShowUpdates.Checked = True)
        ' The deleted KB2532531 entry still appears, so checking the box filters the stored
        ' results again instead of reading the registry. The two updates show up after the first
        ' entry, at their read positions.
        Assert.Equal(shown.Take(1).Concat({"Hotfix for Windows XP (KB1)", "Security Update for Windows 7 (KB2532531)"}).Concat(shown.Skip(1)), Names(Main.swListView))
        Ui(Sub() Main.ShowUpdates.Checked = False)
        Assert.Equal(shown, Names(Main.swListView))
    End Sub

    <Fact>
    Public Sub J30_PropertiesByMenuEnterAndDoubleClickAndUninstallThroughRemoteExec()
        LoadSoftware()
        SelectSoftware("Example Ledger 2010")
        Ui(Sub() Main.mnuSwProps.PerformClick())
        Dim info As SwInfo = OpenSwInfo()
        ' Field order is host, OS, name, version, publisher, install date, path, uninstall string,
        ' silent string, URL. The silent string is derived from the MSI one: "MsiExec.exe
        ' /X{guid}" becomes "msiexec /x {guid} /qn".
        Assert.Equal({"localhost", "Microsoft Windows 7 Enterprise", "Example Ledger 2010", "14.0.4763.1000", "Example Corp", "20120315", "C:\Program Files\Example Ledger\", "MsiExec.exe /X{4F2A8C31-7B0E-4D52-9C1A-2E6B70D5A913}", "msiexec /x {4F2A8C31-7B0E-4D52-9C1A-2E6B70D5A913} /qn", "http://www.example.com/ledger"},
                     Ui(Function() New String() {info.swHostname.Text, info.swOS.Text, info.swname.Text, info.swver.Text, info.swpub.Text, info.swdate.Text, info.swpath.Text, info.swuninstall.Text, info.swuninstsilent.Text, info.swURL.Text}))
        Ui(Sub() info.btnUninstall.PerformClick())
        Assert.Contains("SYNEVEL - Software Removal: uninstall initiated successfully", Messages)
        ' The silent string, not the displayed uninstall string, is what gets launched, and
        ' exactly once.
        Assert.Equal(1, Processes("msiexec /x {4F2A8C31-7B0E-4D52-9C1A-2E6B70D5A913} /qn"))
        Ui(Sub() info.Close())
        Raise(Main.swListView, "OnKeyDown", New KeyEventArgs(Keys.Return))
        Raise(Main.swListView, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0))
        ' With the first window closed, Enter and double-click each open one more window for the
        ' same selected row, giving two.
        Assert.Equal(2, Ui(Function() Application.OpenForms.OfType(Of SwInfo).Count(Function(f) f.swname.Text = "Example Ledger 2010")))
        ' Every SwInfo window is closed so none stays open into the next test.
        Ui(Sub() Application.OpenForms.OfType(Of SwInfo).ToList().ForEach(Sub(f) f.Close()))
    End Sub

    ''' <summary>A window as it starts: nothing read and no row selected yet.</summary>
    <Fact>
    Public Sub J29_J30_RuleShowUpdatesAndPropertiesBeforeAnySoftwareWasRead()
        Connect()
        ' A Form1 that never read any software: checking ShowUpdates and asking for properties
        ' must not throw, and the list stays empty.
        Ui(Sub()
               Using fresh As New Form1
                   fresh.ShowUpdates.Checked = True
                   fresh.mnuSwProps.PerformClick()
                   Assert.Empty(fresh.swListView.Items)
               End Using
           End Sub)
        ' Properties still opens a SwInfo window, with an empty uninstall string. That window
        ' outlives the disposed form.
        Assert.Equal("", Ui(Function() OpenSwInfo().swuninstall.Text))
        Ui(Sub() OpenSwInfo().Close())
    End Sub

    <Fact>
    Public Sub J30_OnlyMsiUninstallStringsAreRewrittenAndNoStringMeansNoUninstall()
        ' N1 has an MsiExec string without a braced product code. N2 has no UninstallString value
        ' at all.
        AddData(Uninst & "N1]" & vbLf & "DisplayName=No Brace" & vbLf & "UninstallString=MsiExec.exe /X NoBrace" & vbLf & Uninst & "N2]" & vbLf & "DisplayName=No String")
        LoadSoftware()
        SelectSoftware("Example Packer 9.20 (x64 edition)")
        Assert.True(Ui(Function() Main.mnuSwUninst.Enabled))
        Ui(Sub() Main.mnuSwUninst.PerformClick())
        ' For a non-MSI entry the uninstall string runs unchanged.
        Assert.Equal(1, Processes("C:\Program Files\Example Packer\Uninstall.exe"))
        SelectSoftware("Example Document Viewer 10.1.4")
        Ui(Sub() Main.mnuSwProps.PerformClick())
        Assert.Equal("msiexec /x {9D3E61B2-0C4F-4A87-B5E2-61F0A7C48D05} /qn", Ui(Function() OpenSwInfo().swuninstsilent.Text))
        ' An msiexec string with no product code in braces is kept as it is.
        SelectSoftware("No Brace")
        Ui(Sub() Main.mnuSwProps.PerformClick())
        ' And evaluates both sides; the window's button and the main menu item must both be
        ' enabled.
        Assert.True(Ui(Function() OpenSwInfo().btnUninstall.Enabled And Main.mnuSwUninst.Enabled))
        Ui(Sub() Main.mnuSwUninst.PerformClick())
        Assert.Equal(1, Processes("MsiExec.exe /X NoBrace"))
        SelectSoftware("No String")
        ' Without an uninstall string, both the menu item and the window's button are disabled.
        Assert.False(Ui(Function() Main.mnuSwUninst.Enabled))
        Ui(Sub() Main.mnuSwProps.PerformClick())
        Assert.False(Ui(Function() OpenSwInfo().btnUninstall.Enabled))
        Ui(Sub() Application.OpenForms.OfType(Of SwInfo).ToList().ForEach(Sub(f) f.Close()))
    End Sub

    <Fact>
    Public Sub J31_PrintersFromWmiLocalOrNetworkByAttributeColouredThenTheUsersConnections()
        ShowPrinters()
        Dim rows As String() = {"HP LaserJet P2055dn|Local", "Microsoft XPS Document Writer|Local", "\\printsrv01\HP4|Network"}
        Assert.Equal(rows, PrinterRows())
        ' InheritedStyle merges row, column and grid defaults, so the colour may come from any of
        ' them.
        Assert.True(Ui(Function() Main.printerGrid.Rows.Cast(Of DataGridViewRow).All(Function(r) r.InheritedStyle.BackColor = Color.GreenYellow)))
        ' The user's connections need the remote-registry client: logged and shown, nothing else.
        Assert.Equal("error enumerating network printers - see log", Ui(Function() Main.Panel2.Text))
        ' Emptying the grid and using the second refresh control yields the same three rows, so
        ' that control reloads as well.
        Ui(Sub() Main.printerGrid.Rows.Clear())
        Ui(Sub() Main.ptrrefresh.PerformClick())
        Assert.Equal(rows, PrinterRows())
    End Sub

    <Fact>
    Public Sub J32_RightClickMenuPropertiesServerWizardAndDefault()
        ShowPrinters()
        RightClick(0)
        ' Row 0 is a local printer, so only the network-delete item is disabled.
        Assert.Equal({True, True, True, True, False}, Ui(Function() {Main.ptrproperties.Enabled, Main.ptsvrproperties.Enabled, Main.SetPrinterAsDefaultToolStripMenuItem.Enabled, Main.DeletePrinterMenu.Enabled, Main.DeleteNetworkPrinterMenu.Enabled}))
        Ui(Sub() Main.ptrproperties.PerformClick())
        Ui(Sub() Main.ptsvrproperties.PerformClick())
        Ui(Sub() Main.addptr.PerformClick())
        Ui(Sub() Main.SetPrinterAsDefaultToolStripMenuItem.PerformClick())
        Assert.Equal("error setting default printer - see log", Ui(Function() Main.Panel2.Text))
        ' Compared as a set, so the order in which the commands ran is not checked. The
        ' default-printer click adds no call and only sets the status text.
        Called("rundll32 printui.dll, PrintUIEntry /p /n\\localhost\HP LaserJet P2055dn", "rundll32 printui.dll, PrintUIEntry /s /t1 /n\\localhost", "rundll32 printui.dll, PrintUIEntry /il /c\\localhost")
        RightClick(-1)
        ' Or evaluates every item; all three must be disabled when clicking below the rows.
        Assert.False(Ui(Function() Main.ptrproperties.Enabled Or Main.ptsvrproperties.Enabled Or Main.SetPrinterAsDefaultToolStripMenuItem.Enabled))
    End Sub

    <Fact>
    Public Sub J32_DeleteLocalPrinterByRegistryElseByWmiThenRestartsTheSpooler()
        ShowPrinters()
        Dim spooler As Func(Of Object) = Function() Main.wmi.wmiQuery("SELECT ProcessId FROM Win32_Service WHERE Name = 'Spooler'").Cast(Of Management.ManagementObject).First()("ProcessId")
        Dim before As Object = Ui(spooler)
        RightClick(1)
        Ui(Sub() Main.DeletePrinterMenu.PerformClick())
        ' A different spooler process id after the delete shows the service was restarted.
        Assert.NotEqual(before, Ui(spooler))
        Assert.Equal({"HP LaserJet P2055dn|Local", "\\printsrv01\HP4|Network"}, PrinterRows())
        ' The registry key for the deleted printer is gone as well as its grid row.
        Assert.DoesNotContain("Microsoft XPS Document Writer", Ui(Function() Main.wmi.RegistryEnumKeys("localhost", Microsoft.Win32.RegistryHive.LocalMachine, "System\CurrentControlSet\Control\Print\Printers")).Cast(Of String))
        ' No registry key for this one: the WMI delete follows.
        RightClick(1)
        Ui(Sub() Main.DeletePrinterMenu.PerformClick())
        ' The network row now sits at index 1. WMI finds nothing to delete, yet the row still
        ' leaves the grid.
        Assert.Contains("printer not found", Messages.Last())
        Assert.Equal({"HP LaserJet P2055dn|Local"}, PrinterRows())
    End Sub

    <Fact>
    Public Sub J32_DeleteNetworkPrinterForThisUserOrAllUsers()
        ShowPrinters()
        ' A row as the user's connections (remote registry) give it: printer, server.
        Ui(Sub() Main.printerGrid.Rows.Add("HP4", "printsrv01"))
        ' Index 3 is the added row, after the three rows read through WMI.
        RightClick(3)
        ' A row with a server in the second column counts as a network connection: only the
        ' network-delete item is enabled.
        Assert.Equal({False, True}, Ui(Function() {Main.DeletePrinterMenu.Enabled, Main.DeleteNetworkPrinterMenu.Enabled}))
        Ui(Sub() Main.ptrproperties.PerformClick())
        Ui(Sub() Main.ForThisUserToolStripMenuItem.PerformClick())
        ' Deleting for this user leaves that user's Connections key with no subkeys to enumerate.
        Assert.Null(Ui(Function() Main.wmi.RegistryEnumKeys("localhost", Microsoft.Win32.RegistryHive.Users, "S-1-5-21-1715567821-926492609-3039255073-1108\Printers\Connections")))
        ' No connections left: nothing to delete.
        Ui(Sub() Main.ForThisUserToolStripMenuItem.PerformClick())
        Ui(Sub() Main.printerGrid.Rows.Add("HP4", "printsrv01"))
        RightClick(3)
        Ui(Sub() Main.ForAllUsersToolStripMenuItem.PerformClick())
        ' Properties open on \\server\printer built from the row's two cells. The all-users delete
        ' goes through printui with the same name.
        Called("rundll32 printui.dll, PrintUIEntry /p /n\\printsrv01\HP4", "rundll32 printui.dll,PrintUIEntry /gd /c\\localhost /n\\printsrv01\HP4")
    End Sub

    <Fact>
    Public Sub J33_AddNetworkPrinterChecksSyntaxThenAllUsersByPrintuiOrTheCurrentUser()
        ShowPrinters()
        Ui(Sub() Main.AddPrinterButton.Enabled = False)
        Ui(Sub() Main.addnwkptrMenuItem.PerformClick())
        ' Rejected forms: no leading \\, no printer part, an empty printer part, and a bare \\.
        For Each wrong As String In {"printsrv01\HP5", "\\printsrv01", "\\printsrv01\", "\\"}
            Ui(Sub() Main.addthisprinter.Text = wrong)
            Ui(Sub() Main.AddPrinterButton.PerformClick())
            Assert.EndsWith("check syntax. (\\servername\printer)", Messages.Last())
        Next
        Ui(Sub() Main.addthisprinter.Text = "\\printsrv01\HP5")
        Ui(Sub() Main.addptr4all.Checked = True)
        Ui(Sub() Main.AddPrinterButton.PerformClick())
        Called("rundll32 printui.dll,PrintUIEntry /ga /c\\localhost /n\\printsrv01\HP5")
        ' After a successful add the button ends up disabled.
        Assert.False(Ui(Function() Main.AddPrinterButton.Enabled))
        Ui(Sub() Main.addnwkptrMenuItem.PerformClick())
        Ui(Sub() Main.addptr4all.Checked = False)
        ' The remote-registry client is missing here: the failure is shown and the cursor restored.
        Ui(Sub() Main.AddPrinterButton.PerformClick())
        Assert.EndsWith("unable to add printer", Messages.Last())
        ' The cursor is restored to the default even when the add fails.
        Assert.Equal(Cursors.Default, Ui(Function() Main.Cursor))
    End Sub

    <Fact>
    Public Sub J34_MappedDrivesListedByButtonOrMenuWithTheSidOpenedByDoubleClick()
        Connect()
        Ui(Sub() Main.PrintersToolStripMenuItem.PerformClick())
        StopsAtRemoteRegistry(Sub() Main.MappedDrivesButton.PerformClick())
        Ui(Sub() Main.OperatingSystemToolStripMenuItem.PerformClick())
        StopsAtRemoteRegistry(Sub() Main.MappedDrivesMenu.PerformClick())
        ' The mapped-drives menu item leaves the printers tab selected, even though the OS tab was
        ' opened just before.
        Assert.Equal("printers", Ui(Function() Find(Of TabControl)("Tabholder1").SelectedTab.Name))
        ' An entry as the listing gives it.
        Ui(Sub() Main.mappings.Items.Add("Z: \\filesrv01\data"))
        Ui(Sub() Main.mappings.SelectedIndex = 0)
        ' Selecting an entry enables the delete button.
        Assert.True(Ui(Function() Main.deletemappeddrive.Enabled))
        Raise(Main.mappings, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
        ' Double-click opens Explorer on the text after the drive letter: "Z: \\filesrv01\data"
        ' gives "Explorer /n,\\filesrv01\data".
        Called("Explorer /n,\\filesrv01\data")
    End Sub

    <Fact>
    Public Sub J34_AddMappedDriveChecksLetterAndPathBeforeTheRegistry()
        Connect()
        Ui(Sub() Main.PrintersToolStripMenuItem.PerformClick())
        ' Enabled by the listing, which needs the remote-registry client.
        Ui(Sub() Main.addmappeddrive_button.Enabled = True)
        ' Each case is "letter|path|expected message part": empty letter, letter already in use,
        ' path without \\, empty share, and no share.
        For Each t As String In {"|\\filesrv01\docs|drive letter is empty", "c|\\filesrv01\docs|Drive C: is already in use.", "q|filesrv01\docs|\\servername\sharename", "q|\\filesrv01\|\\servername\sharename", "q|\\filesrv01|\\servername\sharename"}
            Dim c As String() = t.Split("|"c)
            Ui(Sub()
                   Main.addmappeddrive_letter.Text = c(0)
                   Main.addmappeddrive_path.Text = c(1)
                   Main.addmappeddrive_button.PerformClick()
               End Sub)
            Assert.Contains(c(2), Messages.Last())
        Next
        ' The letter typed as "q" is now shown as "Q", so the checks store it in upper case.
        Assert.Equal("Q", Ui(Function() Main.addmappeddrive_letter.Text))
        Ui(Sub() Main.addmappeddrive_path.Text = "\\filesrv01\docs")
        ' The remote-registry write fails here, so the drive is added through WMI.
        StopsAtRemoteRegistry(Sub() Main.addmappeddrive_button.PerformClick())
        ' The path is read back from the Q value under that user's Network key.
        Assert.Equal("\\filesrv01\docs", Ui(Function() Main.wmi.RegistryGetStringValue("localhost", Microsoft.Win32.RegistryHive.Users, "S-1-5-21-1715567821-926492609-3039255073-1108\Network\Q", "RemotePath")))
    End Sub

    <Fact>
    Public Sub J35_StartupButtonAndMenuListTheStartupCommands()
        Connect()
        Ui(Sub() Main.StartUpProgramsMenuItem.PerformClick())
        ' The menu item selects the startup tab and lists the three commands.
        Assert.Equal("startup", Ui(Function() Find(Of TabControl)("Tabholder1").SelectedTab.Name))
        Assert.Equal({"IgfxTray", "RtHDVCpl", "Ledger Reminder"}, Names(Main.startupList))
        Ui(Sub() Main.startupList.Items.Clear())
        Ui(Sub() Main.startupbutton.PerformClick())
        ' The button alone fills the emptied list again with the same three entries.
        Assert.Equal(3, Ui(Function() Main.startupList.Items.Count))
    End Sub
End Class
