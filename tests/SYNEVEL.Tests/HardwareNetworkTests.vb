' J11-J17: the hardware / network tab.
Public Class HardwareNetworkTests
    Public Sub New()
        Reset()
    End Sub

    Private Shared ReadOnly Property Data As String
        Get
            ' Edit and the File.AppendAllText calls below change this file before Connect, so each
            ' test sees its own computer data.
            Return Path.Combine(Environment.GetEnvironmentVariable("SYNEVEL_STANDINS"), "localhost.txt")
        End Get
    End Property

    ''' <summary>Changes this test's copy of the stand-in computer before it connects.</summary>
    Private Shared Sub Edit(ByVal change As Func(Of String, String))
        ' The whole file is read, passed through change and written back. A Replace that finds no
        ' match leaves the file unchanged without any error.
        File.WriteAllText(Data, change(File.ReadAllText(Data)))
    End Sub

    Private Shared Function Tcpip(ByVal name As String) As String
        ' Reads a string value from Tcpip\Parameters on localhost through the form's wmi object,
        ' so tests can check what the DNS buttons wrote.
        Return Main.wmi.RegistryGetStringValue("localhost", Microsoft.Win32.RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters", name)
    End Function

    Private Shared Function DnsOfAdapter() As String
        ' Returns the DNS order of the first adapter with Index 7, joined with commas, or Nothing
        ' when no adapter matches.
        For Each mo As Management.ManagementObject In Main.wmi.wmiQuery("SELECT DNSServerSearchOrder FROM Win32_NetworkAdapterConfiguration WHERE Index = 7")
            Return String.Join(",", CType(mo("DNSServerSearchOrder"), String()))
        Next
        Return Nothing
    End Function

    ''' <summary>Buttons click only on the tab shown.</summary>
    Private Shared Sub ShowTab()
        Dim tabs As TabControl = Find(Of TabControl)("Tabholder1")
        Ui(Sub() tabs.SelectedTab = tabs.TabPages("network"))
    End Sub

    Private Shared Sub Hardware()
        ShowTab()
        Ui(Sub() Main.HWButton.PerformClick())
        ' Returns once HWButton is enabled again, which the asserts treat as the hardware read
        ' having ended.
        WaitUntil(Function() Main.HWButton.Enabled)
    End Sub

    Private Shared Sub Network()
        ShowTab()
        Ui(Sub() Main.networkupdate.PerformClick())
        ' Both conditions must hold: the button enabled again and the wait panel hidden.
        WaitUntil(Function() Main.networkupdate.Enabled AndAlso Not Main.nw_Wait_Panel.Visible)
    End Sub

    ''' <summary>Clicks the link and gives the detail window it opened, closed again.</summary>
    Private Shared Function Detail(ByVal link As LinkLabel) As Fm_HWInfo_Display
        ' Raise calls the protected OnLinkClicked with the link's first Link, as a user click
        ' would.
        Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Ui(Function() link.Links(0))))
        Return Ui(Function()
                      ' Single throws unless exactly one detail window is open. Closing it keeps
                      ' the next Detail call at one window, while the returned form's text stays
                      ' readable.
                      Dim f As Fm_HWInfo_Display = Application.OpenForms.OfType(Of Fm_HWInfo_Display).Single()
                      f.Close()
                      Return f
                  End Function)
    End Function

    <Fact>
    Public Sub J11_HardwareButtonFillsMakeSerialChassisRamCpuAndDrives()
        Connect()
        Hardware()
        Assert.Equal("Dell OptiPlex 790", Ui(Function() Main.makemodel.Text))
        ' A serial that does not come from the BIOS gets the "{not from bios}" mark and an orange
        ' background.
        Assert.Equal("7XJ4K5J  {not from bios}", Ui(Function() Main.SNoBox.Text))
        Assert.Equal(Color.Orange, Ui(Function() Main.SNoBox.BackColor))
        Assert.Equal("Desktop", Ui(Function() Main.chassis.Text))
        Assert.Equal("8079 MB", Ui(Function() Main.RAMBox.Text))
        Assert.Equal("Intel Core i5-2400 CPU @ 3.10GHz", Ui(Function() Main.cpuBox.Text))
        ' Both fixed drives are listed, each as size and free space. The first is selected, and
        ' the combo turns PaleGoldenrod.
        Assert.Equal({"C: 465 GB total, 290.89 GB free", "D: 932 GB total, 802.11 GB free"}, Ui(Function() Main.hdCombo.Items.Cast(Of String).ToArray()))
        Assert.Equal(0, Ui(Function() Main.hdCombo.SelectedIndex))
        Assert.Equal(Color.PaleGoldenrod, Ui(Function() Main.hdCombo.BackColor))
        Assert.NotNull(Ui(Function() Main.PicBox.Image))
        Assert.True(Ui(Function() Main.cpu_info_lbl.Visible And Main.mem_inf0_lbl.Visible And Main.video_label.Visible And Main.audio_label.Visible))
        Assert.Equal("ready", Ui(Function() Main.Panel2.Text))
    End Sub

    <Fact>
    Public Sub J11_NoFixedDiskStillEndsReady()
        ' With DriveType 2 in place of 3 no drive is listed, yet the status still ends at "ready".
        Edit(Function(t) t.Replace("DriveType:uint32=3", "DriveType:uint32=2"))
        Connect()
        Hardware()
        Assert.Equal({"0", "ready"}, Ui(Function() {CStr(Main.hdCombo.Items.Count), Main.Panel2.Text}))
    End Sub

    <Fact>
    Public Sub J11_BaseboardSerialOtherMakeLastChassisCodeAndDriveUsageBar()
        ' The make becomes Hewlett-Packard, the empty baseboard serial gets "CZC1234", and an
        ' enclosure with chassis codes 9 and 10 plus a fixed drive F: are added.
        Edit(Function(t) t.Replace("Manufacturer=Dell Inc." & vbLf & "Model=OptiPlex 790", "Manufacturer=Hewlett-Packard" & vbLf & "Model=HP Compaq 8200").
                 Replace("Version=A00" & vbLf & "SerialNumber=", "Version=A00" & vbLf & "SerialNumber=CZC1234") &
                 "[Win32_SystemEnclosure]" & vbLf & "ChassisTypes:uint16[]=9,10" & vbLf &
                 "[Win32_LogicalDisk]" & vbLf & "Name=F:" & vbLf & "DriveType:uint32=3" & vbLf & "Size:uint64=107374182400" & vbLf & "FreeSpace:uint64=26843545600" & vbLf)
        Connect()
        Hardware()
        Assert.Equal("Hewlett-Packard HP Compaq 8200", Ui(Function() Main.makemodel.Text))
        Assert.Equal("CZC1234", Ui(Function() Main.SNoBox.Text))
        Assert.Equal(SystemColors.Window, Ui(Function() Main.SNoBox.BackColor))
        ' Of the codes 9 and 10 the last one decides, and it gives "Notebook".
        Assert.Equal("Notebook", Ui(Function() Main.chassis.Text))
        ' 107374182400 bytes / 1024³ = 100 GB and 26843545600 / 1024³ = 25 GB, shown as "25.00".
        ' F: is item 2, after C: and D:.
        Assert.Equal("F: 100 GB total, 25.00 GB free", Ui(Function() Main.hdCombo.Items(2)))
        Ui(Sub() Main.hdCombo.SelectedIndex = 2)
        ' Entering the picture box shows the tooltip for the drive selected in hdCombo.
        Raise(Main.PicBox, "OnMouseEnter", EventArgs.Empty)
        Assert.Equal("Logical Drive F:", Ui(Function() Main.ToolTip1.ToolTipTitle))
        ' Used space is (100 − 25) / 100 = 75.0%.
        Assert.Equal(vbCrLf & "Total Size :       100.0 GB" & vbCrLf & "Free Space :    25.0 GB" & vbCrLf & "Percent Used : 75.0%", Ui(Function() Main.ToolTip1.GetToolTip(Main.PicBox)))
        ' 75 % of the 250 px bar is filled.
        Dim bar As Bitmap = Ui(Function() CType(Main.PicBox.Image.Clone(), Bitmap))
        ' 250 px × 0.75 = 187.5 px, so x = 185 must be drawn and x = 190 left transparent (alpha
        ' 0).
        Assert.NotEqual(0, CInt(bar.GetPixel(185, 5).A))
        Assert.Equal(0, CInt(bar.GetPixel(190, 5).A))
    End Sub

    <Fact>
    Public Sub J12_DetailWindowsShowProcessorMemoryVideoAndSound()
        ' The added module DIMM4 has 1073741824 bytes = 1024 MB. The added video controller has
        ' only a name.
        File.AppendAllText(Data, "[Win32_PhysicalMemory]" & vbLf & "Name=Physical Memory" & vbLf & "DeviceLocator=DIMM4" & vbLf & "Capacity:uint64=1073741824" & vbLf &
                           "FormFactor:uint16=12" & vbLf & "MemoryType:uint16=21" & vbLf & "TypeDetail:uint16=132" & vbLf & "Status=OK" & vbLf &
                           "[Win32_VideoController]" & vbLf & "Name=Idle Adapter" & vbLf)
        Connect()
        Hardware()
        Dim cpu As Fm_HWInfo_Display = Detail(Main.cpu_info_lbl)
        Assert.Equal("LOCALHOST - Processor Information", cpu.Text)
        Assert.Equal("Total Cores: 4", cpu.Label2.Text)
        Assert.Contains("CurrentClockSpeed: 3101", cpu.Info_TextBox.Text)
        Dim mem As Fm_HWInfo_Display = Detail(Main.mem_inf0_lbl)
        Assert.Equal("LOCALHOST - Memory Information", mem.Text)
        ' The memory modules alternate between two columns: the 1st and 3rd in Label1, the 2nd and
        ' 4th in Label2. Sizes use thousands separators.
        Assert.Equal("DIMM1: 4,096 MB" & vbNewLine & "DIMM3: 2,048 MB" & vbNewLine, mem.Label1.Text)
        Assert.Equal("DIMM2: 2,048 MB" & vbNewLine & "DIMM4: 1,024 MB" & vbNewLine, mem.Label2.Text)
        Assert.Equal(39, mem.Panel1.Height)
        ' Codes: form factor 8 DIMM, 12 SODIMM; type 0 Unknown, 21 DDR-2; detail 128 Synchronous, 132 (two bits) Unknown.
        For Each s As String In {"FormFactor: DIMM", "FormFactor: SODIMM", "Memory Type: Unknown", "Memory Type: DDR-2", "Type Detail: Synchronous", "Type Detail: Unknown"}
            Assert.Contains(s, mem.Info_TextBox.Text)
        Next
        Dim video As Fm_HWInfo_Display = Detail(Main.video_label)
        Assert.Equal("LOCALHOST - Video Controller Information", video.Text)
        Assert.Contains("H Res: 1920" & vbNewLine & "V Res: 1080", video.Info_TextBox.Text)
        ' An adapter with only a name is still listed, followed by an empty "Driver: " line.
        Assert.Contains("Idle Adapter" & vbNewLine & "Driver: ", video.Info_TextBox.Text)
        Dim sound As Fm_HWInfo_Display = Detail(Main.audio_label)
        Assert.Equal("LOCALHOST - Sound Device", sound.Text)
        Assert.Contains("Name: Realtek High Definition Audio", sound.Info_TextBox.Text)
    End Sub

    <Fact>
    Public Sub J12_NoSoundDeviceGivesTheMessage()
        ' The regex removes the whole sound section, up to the next "[" header. An empty header is
        ' then appended, so the class is present but has no device.
        Edit(Function(t) Text.RegularExpressions.Regex.Replace(t, "\[Win32_SoundDevice\][^\[]*", "") & "[Win32_SoundDevice]" & vbLf)
        Connect()
        Hardware()
        Raise(Main.audio_label, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(Ui(Function() Main.audio_label.Links(0))))
        ' Exactly one message is expected, and no detail window may be left open.
        Assert.Equal({"LOCALHOST - Sound Device: No information available."}, Messages.ToArray())
        Assert.Empty(Ui(Function() Application.OpenForms.OfType(Of Fm_HWInfo_Display).ToArray()))
    End Sub

    <Fact>
    Public Sub J13_NetworkButtonShowsTheConnectedAdapterAndMacToggles()
        Connect()
        Network()
        Assert.Equal("WS-LAB01", Ui(Function() Main.hostname.Text))
        Assert.Equal("corp.example.com", Ui(Function() Main.domain.Text))
        Assert.Equal("Local Area Connection" & vbNewLine & "Intel(R) 82579LM Gigabit Network Connection", Ui(Function() Main.AdaptorID.Text))
        Assert.Equal("127.0.0.1", Ui(Function() Main.ipaddress.Text))
        Assert.Equal("255.0.0.0", Ui(Function() Main.subnet.Text))
        Assert.Equal("127.0.0.254", Ui(Function() Main.gateway.Text))
        Assert.Equal("DHCP Server : 10.20.0.5", Ui(Function() Main.lblDhcp.Text))
        Assert.True(Ui(Function() Main.staticbutton.Visible And Not Main.dhcpbutton.Visible))
        Assert.Equal("10.20.0.10,10.20.0.11", Ui(Function() Main.dnsservers.Text))
        Assert.Equal({"corp.example.com", "example.com"}, Ui(Function() Main.sfxlist.Items.Cast(Of String).ToArray()))
        Assert.Equal("corp.example.com", Ui(Function() Main.suffix.Text))
        Assert.Equal("D4:BE:D9:3A:5C:21", Ui(Function() Main.macaddress.Text))
        ' Each double-click toggles between the MAC with colons and without them.
        Raise(Main.macaddress, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
        Assert.Equal("D4BED93A5C21", Ui(Function() Main.macaddress.Text))
        Raise(Main.macaddress, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
        Assert.Equal("D4:BE:D9:3A:5C:21", Ui(Function() Main.macaddress.Text))
    End Sub

    <Fact>
    Public Sub J13_AdapterIsTheOneHoldingTheConnectedAddress()
        File.AppendAllText(Data, "[Win32_NetworkAdapterConfiguration]" & vbLf & "Index:uint32=12" & vbLf & "IPEnabled:boolean=True" & vbLf &
                           "MACAddress=00:11:22:33:44:55" & vbLf & "IPAddress:string[]=10.9.9.9" & vbLf & "IPSubnet:string[]=255.255.255.0" & vbLf &
                           "DefaultIPGateway:string[]=10.9.9.1" & vbLf & "DHCPEnabled:boolean=False" & vbLf &
                           "[Win32_NetworkAdapter]" & vbLf & "Name=Wireless" & vbLf & "MACAddress=00:11:22:33:44:55" & vbLf & "NetConnectionID=WLAN" & vbLf & "NetConnectionStatus:uint16=2" & vbLf)
        Connect()
        Network()
        Assert.Equal("D4:BE:D9:3A:5C:21", Ui(Function() Main.macaddress.Text))
        Assert.StartsWith("Local Area Connection", Ui(Function() Main.AdaptorID.Text))
        Assert.Equal("255.0.0.0", Ui(Function() Main.subnet.Text))
        Assert.Equal("127.0.0.254", Ui(Function() Main.gateway.Text))
        Assert.Equal("DHCP Server : 10.20.0.5", Ui(Function() Main.lblDhcp.Text))
    End Sub

    <Fact>
    Public Sub J13_NoAdapterWithTheAddressLeavesNoEarlierValues()
        Connect()
        Network()
        Ui(Sub() Main.wmi.wmiQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE Index = 7").Cast(Of Management.ManagementObject).First().InvokeMethod("EnableStatic", New Object() {New String() {"10.1.1.1"}, New String() {"255.0.0.0"}}))
        Network()
        ' The second read must blank the fields filled by the first one rather than keep them.
        Assert.Equal({"", "", "", ""}, Ui(Function() {Main.macaddress.Text, Main.subnet.Text, Main.gateway.Text, Main.dnsservers.Text}))
    End Sub

    <Fact>
    Public Sub J14_SetDnsServersAndBlankClears()
        ' NameServer is seeded so that clearing it later has a value to remove.
        Edit(Function(t) t.Replace("NameServer=" & vbLf, "NameServer=10.20.0.10" & vbLf))
        Connect()
        Network()
        Ui(Sub() Main.dnsservers.Text = "10.0.0.1, 10.0.0.2")
        Ui(Sub() Main.staticdnsbutton.PerformClick())
        ' The spaces after the commas are dropped when the list is written to the adapter.
        Assert.Equal("10.0.0.1,10.0.0.2", DnsOfAdapter())
        ' A single space counts as blank: NameServer is emptied with no message, and the button is
        ' enabled again.
        Ui(Sub() Main.dnsservers.Text = " ")
        Ui(Sub() Main.staticdnsbutton.PerformClick())
        Assert.Equal("", Tcpip("NameServer"))
        Assert.Empty(Messages)
        Assert.True(Ui(Function() Main.staticdnsbutton.Enabled))
    End Sub

    <Fact>
    Public Sub J14_EachDnsEntryMustBeAValidAddressAndOneBadStopsAll()
        Connect()
        Network()
        ' The bad entries are three octets, an octet of 256, five octets, letters, and an empty
        ' entry after a trailing comma. Each one must give a message.
        Dim bad As String() = {"10.0.0.1,10.0.0", "10.0.0.1,10.0.0.256", "1.2.3.4.5", "a.b.c.d", "10.0.0.1,"}
        For Each entry As String In bad
            Ui(Sub() Main.dnsservers.Text = entry)
            Ui(Sub() Main.staticdnsbutton.PerformClick())
        Next
        Assert.Equal(bad.Length, Messages.Count)
        Assert.All(Messages, Sub(m) Assert.EndsWith("Invalid IP entered", m))
        ' No bad entry may change the adapter's DNS order.
        Assert.Equal("10.20.0.10,10.20.0.11", DnsOfAdapter())
    End Sub

    <Fact>
    Public Sub J15_StaticThroughTheScriptThenBackToDhcp()
        ' A second adapter, Index 12, is added so the test can check that the static change leaves
        ' it alone.
        File.AppendAllText(Data, "[Win32_NetworkAdapterConfiguration]" & vbLf & "Index:uint32=12" & vbLf & "IPEnabled:boolean=True" & vbLf & "IPAddress:string[]=10.9.9.9" & vbLf & "IPSubnet:string[]=255.255.255.0" & vbLf)
        Connect()
        Network()
        Ui(Sub()
               Main.subnet.Text = "255.255.0.0"
               Main.gateway.Text = "127.0.0.9"
               Main.staticbutton.PerformClick()
           End Sub)
        ' The test waits for the label to switch to "Static Configuration" as well as for the
        ' refresh button.
        WaitUntil(Function() Main.networkupdate.Enabled AndAlso Main.lblDhcp.Text = "Static Configuration")
        Assert.Equal("255.255.0.0", Ui(Function() Main.subnet.Text))
        Assert.Equal("127.0.0.9", Ui(Function() Main.gateway.Text))
        Assert.True(Ui(Function() Main.dhcpbutton.Visible And Not Main.staticbutton.Visible))
        ' The static.vbs script must not be left on the c$ share of localhost.
        Assert.False(File.Exists("/localhost/c$/static.vbs"))
        ' Only the connected adapter is changed.
        Assert.Equal("255.255.255.0", Ui(Function() String.Join(",", CType(Main.wmi.wmiQuery("SELECT IPSubnet FROM Win32_NetworkAdapterConfiguration WHERE Index = 12").Cast(Of Management.ManagementObject).First()("IPSubnet"), String()))))
        Ui(Sub() Main.dhcpbutton.PerformClick())
        ' Back on DHCP, the label shows the DHCP server again, the static button returns and the
        ' connection is kept.
        WaitUntil(Function() Main.networkupdate.Enabled AndAlso Main.lblDhcp.Text = "DHCP Server : 10.20.0.5")
        Assert.True(Ui(Function() Main.staticbutton.Visible And Main.ConnectionExists))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub J16_PrimarySuffixIsSetAndDoubleClickFillsTheOperatorsDomain()
        Connect()
        Network()
        Ui(Sub() Main.suffix.Text = "lab.example.org")
        Assert.True(Ui(Function() Main.primdnssetbutton.Enabled))
        Ui(Sub() Main.primdnssetbutton.PerformClick())
        Assert.Equal("lab.example.org", Tcpip("Domain"))
        Assert.Equal("primary dns suffix set", Ui(Function() Main.Panel2.Text))
        Raise(Main.suffix, "OnDoubleClick", EventArgs.Empty)
        ' Double-clicking the suffix box fills it with the operator's DNS domain from synevelUser.
        Assert.Equal(Ui(Function() Main.synevelUser.DNSdomain), Ui(Function() Main.suffix.Text))
    End Sub

    <Fact>
    Public Sub J17_SearchListAddDeleteAndSave()
        Connect()
        Network()
        Ui(Sub() Main.sfx1.Text = "ab")
        ' A two-letter suffix leaves the add button disabled.
        Assert.False(Ui(Function() Main.sfx_add_button.Enabled))
        ' The padded text is expected in the list as "abc.test", trimmed.
        Ui(Sub() Main.sfx1.Text = " abc.test ")
        Ui(Sub() Main.sfx_add_button.PerformClick())
        ' After the add, the list is corp.example.com, example.com, abc.test, so index 1 removes
        ' example.com.
        Ui(Sub() Main.sfxlist.SelectedIndex = 1)
        Ui(Sub() Main.sfx_delete.PerformClick())
        Assert.Equal({"corp.example.com", "abc.test"}, Ui(Function() Main.sfxlist.Items.Cast(Of String).ToArray()))
        Ui(Sub() Main.dnssearchbutton.PerformClick())
        Assert.Equal("corp.example.com,abc.test", Tcpip("SearchList"))
        ' Reading the network again must show the list as it was saved.
        Network()
        Assert.Equal({"corp.example.com", "abc.test"}, Ui(Function() Main.sfxlist.Items.Cast(Of String).ToArray()))
        ' An empty list saves an empty search list.
        For i As Integer = 1 To 2
            ' Deleting index 0 twice removes both remaining entries.
            Ui(Sub() Main.sfxlist.SelectedIndex = 0)
            Ui(Sub() Main.sfx_delete.PerformClick())
        Next
        Ui(Sub() Main.dnssearchbutton.PerformClick())
        Assert.Equal("", Tcpip("SearchList"))
    End Sub
End Class
