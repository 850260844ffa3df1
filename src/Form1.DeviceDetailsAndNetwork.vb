' Fills the hardware and network sections of this form from WMI queries against the computer held
' in pc/PC (the same variable, since Visual Basic ignores case). The memory, video and sound links
' each run one query, build text, and open an Fm_HWInfo_Display window offset from this form.
' Network data is gathered on BackgroundWorker_NW: DoWork writes results only into PC, and
' RunWorkerCompleted copies PC into the controls on the UI thread. WMINetwork is the entry point
' that clears the fields, shows the wait panel and starts the worker. Every query treats a Nothing
' result from wmi.wmiQuery as a lost connection and stops.
Imports System.ComponentModel
Imports System.Management
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Control fields are declared WithEvents so the Handles clauses on the event handlers below
    ''' can bind to them.
    ''' </summary>
    Friend WithEvents staticdnsbutton As System.Windows.Forms.Button
    Friend WithEvents dnsservers As System.Windows.Forms.TextBox
    Friend WithEvents suffix As System.Windows.Forms.TextBox
    Friend WithEvents networkupdate As System.Windows.Forms.Button
    Friend WithEvents staticbutton As System.Windows.Forms.Button
    Friend WithEvents dhcpbutton As System.Windows.Forms.Button
    Friend WithEvents gateway As System.Windows.Forms.TextBox
    Friend WithEvents subnet As System.Windows.Forms.TextBox
    Friend WithEvents ipaddress As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents domain As System.Windows.Forms.TextBox
    Friend WithEvents macaddress As System.Windows.Forms.TextBox
    Friend WithEvents hostname As System.Windows.Forms.TextBox
    Friend WithEvents cpuBox As System.Windows.Forms.TextBox
    Friend WithEvents RAMBox As System.Windows.Forms.TextBox
    Friend WithEvents makemodel As System.Windows.Forms.TextBox
    Friend WithEvents SNoBox As System.Windows.Forms.TextBox
    Friend WithEvents chassis As System.Windows.Forms.TextBox
    Friend WithEvents information As System.Windows.Forms.RadioButton
    Friend WithEvents sfxlist As System.Windows.Forms.ListBox
    Friend WithEvents AdaptorID As TextBox
    Friend WithEvents cpu_info_lbl As LinkLabel
    Friend WithEvents video_label As LinkLabel
    Friend WithEvents audio_label As LinkLabel
    Friend WithEvents lblDhcp As Label
    Friend WithEvents BackgroundWorker_NW As BackgroundWorker
    Friend WithEvents nw_Wait_Panel As Panel
    Friend WithEvents hdCombo As ComboBox
    Friend WithEvents mem_inf0_lbl As LinkLabel
    Friend WithEvents usedspacelabel As Label
    Friend WithEvents Panel1 As StatusBarPanel

    ''' <summary>
    ''' Lists every installed memory module in full and builds a short location/capacity summary
    ''' split across two columns. Modules alternate between the columns: the first, third and so on
    ''' go to Label1, and the second, fourth and so on go to Label2. The Finally block restores the
    ''' cursor even on the early Return after LostConnection.
    ''' </summary>
    Private Sub mem_inf0_lbl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles mem_inf0_lbl.LinkClicked
        Me.Cursor = Cursors.WaitCursor

        Try
            Dim strInfo As String = String.Empty
            Dim objItems As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_PhysicalMemory")
            If objItems Is Nothing Then
                LostConnection()
                Return
            End If

            Dim objItem As ManagementObject
            Dim counter As Integer = 0
            Dim strSlot1 As String = String.Empty
            Dim strSlot2 As String = String.Empty

            For Each objItem In objItems

                ' Capacity is in bytes, and 1048576 is 2^20, so 8589934592 bytes becomes 8192 MB;
                ' FormatNumber with 0 decimals adds the group separator, giving "8,192 MB".
                Dim strCapacity As String = FormatNumber(objItem("Capacity") / 1048576, 0) & " MB"
                Dim strLocation As String = objItem("DeviceLocator")

                strInfo = strInfo & "Name: " & objItem("Name") & vbNewLine &
                            "Capacity: " & strCapacity & vbNewLine &
                            "Location: " & strLocation & vbNewLine &
                            "FormFactor: " & MemFormFactor(objItem("FormFactor")) & vbNewLine &
                            "Memory Type: " & MemType(objItem("MemoryType")) & vbNewLine &
                            "Type Detail: " & TypeDetail(objItem("TypeDetail")) & vbNewLine &
                            "Speed: " & objItem("Speed") & vbNewLine &
                            "Tag: " & objItem("Tag") & vbNewLine &
                            "TotalWidth: " & objItem("TotalWidth") & vbNewLine &
                            "Status: " & objItem("Status") & vbNewLine & vbNewLine
                counter += 1

                ' The counter is incremented before this test, so the first module (counter 1)
                ' lands in strSlot1 and the second (counter 2) in strSlot2.
                If counter Mod 2 = 0 Then
                    strSlot2 += strLocation & ": " & strCapacity & vbNewLine
                Else
                    strSlot1 += strLocation & ": " & strCapacity & vbNewLine
                End If
            Next

            Dim fmInfo As New Fm_HWInfo_Display()
            fmInfo.Text = pc.Name.ToUpper & " - Memory Information"
            fmInfo.Label1.Text = strSlot1
            fmInfo.Label2.Text = strSlot2
            ' The panel gets a 15-pixel base plus 12 pixels per line in the longer column. For 3
            ' modules: 15 + (3 \ 2) * 12 = 27, and the odd count adds 12 more for 39, which fits
            ' the two lines in Label1.
            fmInfo.Panel1.Height = 15 + (counter \ 2) * 12
            If counter Mod 2 <> 0 Then
                fmInfo.Panel1.Height += 12
            End If

            fmInfo.Info_TextBox.Text = strInfo
            ' Setting the selection to zero length at 0 leaves the caret at the top and no text
            ' highlighted.
            fmInfo.Info_TextBox.SelectionStart = 0
            fmInfo.Info_TextBox.SelectionLength = 0
            fmInfo.Show()
            ' The window is placed 20 pixels right of and 10 pixels above this form. Setting
            ' Location after Show keeps the window's start position from overriding it.
            fmInfo.Location = New Point(Location.X + 20, Location.Y - 10)
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Turns a Win32_PhysicalMemory FormFactor code into its package name. Codes 1 to 23 are named;
    ''' 0 or any value above 23 returns "Unknown".
    ''' </summary>
    Private Function MemFormFactor(iFormFactor As Integer) As String
        Dim strType As String
        Select Case iFormFactor
            Case 1
                strType = "Other"
            Case 2
                strType = "SIP"
            Case 3
                strType = "DIP"
            Case 4
                strType = "ZIP"
            Case 5
                strType = "SOJ"
            Case 6
                strType = "Proprietary"
            Case 7
                strType = "SIMM"
            Case 8
                strType = "DIMM"
            Case 9
                strType = "TSOP"
            Case 10
                strType = "PGA"
            Case 11
                strType = "RIMM"
            Case 12
                strType = "SODIMM"
            Case 13
                strType = "SRIMM"
            Case 14
                strType = "SMD"
            Case 15
                strType = "SSMP"
            Case 16
                strType = "QFP"
            Case 17
                strType = "TQFP"
            Case 18
                strType = "SOIC"
            Case 19
                strType = "LCC"
            Case 20
                strType = "PLCC"
            Case 21
                strType = "BGA"
            Case 22
                strType = "FPBGA"
            Case 23
                strType = "LGA"
            Case Else
                strType = "Unknown"
        End Select
        Return strType
    End Function

    ''' <summary>
    ''' Turns a MemoryType code into a name for codes 1 to 21; 0 and every higher code return
    ''' "Unknown".
    ''' </summary>
    Private Function MemType(iMemType As Integer) As String
        Dim strType As String
        Select Case iMemType
            Case 1
                strType = "Other"
            Case 2
                strType = "DRAM"
            Case 3
                strType = "Synchronous DRAM"
            Case 4
                strType = "Cache DRAM"
            Case 5
                strType = "EDO"
            Case 6
                strType = "EDRAM"
            Case 7
                strType = "VRAM"
            Case 8
                strType = "SRAM"
            Case 9
                strType = "RAM"
            Case 10
                strType = "ROM"
            Case 11
                strType = "Flash"
            Case 12
                strType = "EEPROM"
            Case 13
                strType = "FEPROM"
            Case 14
                strType = "EPROM"
            Case 15
                strType = "CDRAM"
            Case 16
                strType = "3DRAM"
            Case 17
                strType = "SDRAM"
            Case 18
                strType = "SGRAM"
            Case 19
                strType = "RDRAM"
            Case 20
                strType = "DDR"
            Case 21
                strType = "DDR-2"
            Case Else
                strType = "Unknown"
        End Select
        Return strType
    End Function

    ''' <summary>
    ''' The TypeDetail codes are single bit values, and each case matches exactly one bit. A
    ''' combined value such as 128 + 8 = 136 matches no case and falls to "Unknown", the same text
    ''' that code 4 returns.
    ''' </summary>
    Private Function TypeDetail(iTypeValue As Integer) As String
        Dim strType As String
        Select Case iTypeValue
            Case 1
                strType = "Reserved"
            Case 2
                strType = "Other"
            Case 4
                strType = "Unknown"
            Case 8
                strType = "Fast-paged"
            Case 16
                strType = "Static column"
            Case 32
                strType = "Pseudo-static"
            Case 64
                strType = "RAMBUS"
            Case 128
                strType = "Synchronous"
            Case 256
                strType = "CMOS"
            Case 512
                strType = "EDO"
            Case 1024
                strType = "Window DRAM"
            Case 2048
                strType = "Cache DRAM"
            Case 4096
                strType = "Nonvolatile"
            Case Else
                strType = "Unknown"
        End Select
        Return strType
    End Function

    ''' <summary>
    ''' Does nothing while FormCleared is True. video_info catches its own exceptions, so the cursor
    ''' reset after it always runs.
    ''' </summary>
    Private Sub video_label_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles video_label.LinkClicked
        If FormCleared Then
            Return
        End If

        Me.Cursor = Cursors.WaitCursor

        video_info()

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds one text block per video controller, each starting with a blank line and the
    ''' controller name, and shows them in an info window.
    ''' </summary>
    Private Sub video_info()
        Try
            Dim strOutput As String = String.Empty
            Dim objItems As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_VideoController")
            If objItems Is Nothing Then
                LostConnection()
                Return
            End If

            Dim objItem As ManagementObject
            Dim strDisplay As String = String.Empty
            Dim strDriver As String = String.Empty
            Dim strDriverVersion As String = String.Empty
            Dim strStatus As String = String.Empty
            Dim strHResolution As String = String.Empty
            Dim strVResolution As String = String.Empty
            Dim strBits As String = String.Empty
            Dim strRefreshRate As String = String.Empty

            For Each objItem In objItems
                Dim strName As String = objItem("Name")
                strDisplay = strName & vbNewLine
                ' These are reset on each pass so that a controller without a reported value does
                ' not show the previous controller's value.
                strHResolution = "" : strVResolution = "" : strBits = "" : strRefreshRate = ""
                ' The late-bound comparison treats Nothing as zero. A property that is absent, or
                ' reported as 0, therefore gets no line.
                If objItem("CurrentHorizontalResolution") <> Nothing Then
                    strHResolution = "H Res: " & objItem("CurrentHorizontalResolution").ToString & vbNewLine
                End If
                If objItem("CurrentVerticalResolution") <> Nothing Then
                    strVResolution = "V Res: " & objItem("CurrentVerticalResolution").ToString & vbNewLine
                End If
                If objItem("CurrentBitsPerPixel") <> Nothing Then
                    strBits = "Bits: " & objItem("CurrentBitsPerPixel").ToString & vbNewLine
                End If
                If objItem("CurrentRefreshRate") <> Nothing Then
                    strRefreshRate = "Refresh Rate: " & objItem("CurrentRefreshRate").ToString & vbNewLine
                End If
                strDriver = "Driver: " & objItem("InstalledDisplayDrivers") & vbNewLine
                strDriverVersion = "Driver Version: " & objItem("DriverVersion") & vbNewLine
                strStatus = "Status: " & objItem("Status") & vbNewLine
                strOutput = strOutput & vbNewLine & strDisplay & strHResolution & strVResolution & strBits & strRefreshRate & strDriver & strDriverVersion & strStatus
            Next

            Dim fmInfo As New Fm_HWInfo_Display()
            fmInfo.Text = pc.Name.ToUpper & " - Video Controller Information"
            fmInfo.Label1.Text = "Video Controller Information"
            fmInfo.Label2.Text = String.Empty
            fmInfo.Info_TextBox.Text = strOutput
            fmInfo.Info_TextBox.SelectionStart = 0
            fmInfo.Info_TextBox.SelectionLength = 0
            fmInfo.Show()
            fmInfo.Location = New Point(Location.X + 20, Location.Y - 10)
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
    End Sub

    Private Sub audio_label_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles audio_label.LinkClicked
        Me.Cursor = Cursors.WaitCursor
        sound_device()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' On Error Resume Next makes any failing statement continue with the next one instead of
    ''' leaving the method, so a bad property gives a partial entry rather than an error box.
    ''' </summary>
    Private Sub sound_device()
        On Error Resume Next

        Dim objItems As ManagementObjectCollection = wmi.wmiQuery("Select Name, Manufacturer from win32_SoundDevice")
        If objItems Is Nothing Then
            LostConnection()
            Return
        End If

        Dim objItem As ManagementObject
        Dim strOutput As String = ""
        Dim strName As String = ""
        Dim strManufacturer As String = ""

        ' Each device adds its name and manufacturer to the output.
        For Each objItem In objItems
            ' Each value already ends in vbNewLine, and the next line appends another, so every
            ' field in the output is followed by a blank line.
            strName = objItem("Name") & vbNewLine
            strManufacturer = objItem("Manufacturer") & vbNewLine
            strOutput &= "Name: " & strName & vbNewLine & "Manufacturer: " & strManufacturer & vbNewLine
        Next

        ' These variables hold only the last device's values. With no devices the loop never runs,
        ' both stay empty, and a message box is shown instead of the info window.
        If String.IsNullOrEmpty(strName) AndAlso String.IsNullOrEmpty(strManufacturer) Then
            MsgBox("No information available.", , pc.Name.ToUpper & " - Sound Device")
            Exit Sub
        End If

        Dim fmInfo As New Fm_HWInfo_Display()
        fmInfo.Text = pc.Name.ToUpper & " - Sound Device"
        fmInfo.Label1.Text = "Sound Device Information"
        fmInfo.Label2.Text = String.Empty
        fmInfo.Info_TextBox.Text = strOutput
        fmInfo.Info_TextBox.SelectionStart = 0
        fmInfo.Info_TextBox.SelectionLength = 0
        fmInfo.Show()
        fmInfo.Location = New Point(Location.X + 20, Location.Y - 10)
    End Sub

    Private Sub HWFault()

        Dim counter As Integer = 0

        ' ConfigManagerErrorCode 0 means the device is working, so the filter keeps only Plug and
        ' Play devices that report a problem.
        Dim objItems As ManagementObjectCollection = wmi.wmiQuery("select * from win32_pnpentity where ConfigManagerErrorCode <> 0")

        If objItems Is Nothing Then
            LostConnection()
            Return
        End If

        Dim objItem As ManagementObject
        For Each objItem In objItems
        Next
    End Sub

    ''' <summary>
    ''' Resets the hardware fields and hides the four detail links, so the links cannot open windows
    ''' until hardware data is loaded again. The selection is cleared before the items are removed.
    ''' </summary>
    Private Sub clearHW()
        makemodel.Text = ""
        chassis.Text = ""
        SNoBox.Text = ""
        SNoBox.BackColor = SystemColors.Window
        RAMBox.Text = ""
        cpuBox.Text = ""
        UpdateDiskGraph(0)
        hdCombo.SelectedIndex = -1
        hdCombo.Items.Clear()
        hdCombo.BackColor = SystemColors.Window
        cpu_info_lbl.Visible = False
        mem_inf0_lbl.Visible = False
        audio_label.Visible = False
        video_label.Visible = False
        usedspacelabel.Text = ""
    End Sub

#Region "#################################### Network Info ####################################"
    ''' <summary>
    ''' The IsBusy guard stops a second run while one is active, because RunWorkerAsync throws on a
    ''' busy worker. The update button stays disabled until RunWorkerCompleted enables it again.
    ''' Refresh paints the wait panel at once rather than waiting for the message loop.
    ''' </summary>
    Public Sub WMINetwork()
        If Not BackgroundWorker_NW.IsBusy Then
            networkupdate.Enabled = False
            ClearNetwork()
            nw_Wait_Panel.Visible = True
            nw_Wait_Panel.Refresh()
            BackgroundWorker_NW.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. It first finds the IP-enabled adapter that carries PC.IPAddress,
    ''' then uses that adapter's MAC address to read its connection name and its IP, DHCP and DNS
    ''' settings. Results go into PC only. An exception not caught here reaches RunWorkerCompleted
    ''' as e.Error.
    ''' </summary>
    Private Sub BackgroundWorker_NW_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BackgroundWorker_NW.DoWork
        Dim objItems As ManagementObjectCollection = wmi.wmiQuery("Select IPAddress,MACAddress From Win32_NetworkAdapterConfiguration Where IPEnabled = True")
        If objItems Is Nothing Then
            LostConnection()
            Return
        End If

        Dim objItem As ManagementObject
        Dim strMacAddress As String = ""
        Dim arrIPList As Array

        'search through ip enabled network cards to find mac address associated with computer's saved ip
        For Each objItem In objItems
            ' IPAddress is an array of every address bound to the adapter. A match on any entry
            ' selects that adapter's MAC address, and if several adapters match, the last one
            ' wins.
            arrIPList = objItem("IPAddress")

            For Each ip As String In arrIPList
                If ip = PC.IPAddress Then
                    strMacAddress = objItem("MacAddress")
                End If
            Next

        Next

        'mac address not found so clear any network properties. occurs at timer when pc is off. 
        If String.IsNullOrEmpty(strMacAddress) Then
            ' Every network property is reset so that the completion handler shows blanks instead
            ' of values from an earlier run. The lists get new empty instances rather than
            ' Nothing.
            PC.MacAddress = "" : PC.NetworkAdaptorID = "" : PC.SubnetMask = "" : PC.DefaultGateway = ""
            PC.IsDHCP = False : PC.DHCPServer = "" : PC.DNSServers = New ArrayList
            PC.DNSDomainSuffixSearchOrder = New ArrayList : PC.PrimaryDNSSuffix = ""
            Exit Sub
        End If

        PC.MacAddress = strMacAddress

        'retrieve network card adaptor
        Try
            ' A NetConnectionStatus of 2 means connected, so only a connected adapter with this
            ' MAC address is read.
            objItems = wmi.wmiQuery("Select Name,MACAddress,NetConnectionID,NetConnectionStatus From Win32_NetworkAdapter " &
                                    "Where MACAddress = '" & PC.MacAddress & "' AND NetConnectionStatus = '2'")
            If objItems Is Nothing Then
                LostConnection()
                Return
            End If


            For Each objItem In objItems
                ' When a connection ID exists, the adaptor text is two lines: the connection name,
                ' then the device name.
                If Not objItem("NetConnectionID") Is Nothing Then
                    PC.NetworkAdaptorID = objItem("NetConnectionID") & vbNewLine & objItem("Name")
                Else
                    PC.NetworkAdaptorID = objItem("Name")
                End If
            Next
        Catch ex As ManagementException
            ' Only the adaptor text is cleared here. The MAC address is kept, and the
            ' configuration query below still runs.
            PC.NetworkAdaptorID = ""
        End Try

        'get rest of network info
        objItems = wmi.wmiQuery("SELECT IPSubnet,DefaultIPGateway,DHCPEnabled,DHCPServer,DNSServerSearchOrder,DNSDomainSuffixSearchOrder FROM Win32_NetworkAdapterConfiguration Where MACAddress = '" & PC.MacAddress & "' AND IPEnabled = True")
        If objItems Is Nothing Then
            LostConnection()
            Return
        End If

        For Each objItem In objItems

            'the WMI object will return all subnets assigned to the network card.
            Try
                ' The loop keeps the last subnet entry that IsValidIPAddress accepts. If the
                ' property is Nothing, the empty Catch leaves SubnetMask unchanged.
                For Each subnet As String In objItem("IPSubnet")
                    If IsValidIPAddress(subnet) Then
                        PC.SubnetMask = subnet
                    End If
                Next
            Catch : End Try

            'object may not be present on all systems
            Try
                ' When several gateways are configured, the last one in the array is kept.
                For Each gateway As String In objItem("DefaultIPGateway")
                    PC.DefaultGateway = gateway
                Next
            Catch : End Try

            'if dhcp enabled on network card this will return true
            Try
                ' Both assignments are in one Try, so a failure reading DHCPEnabled also skips
                ' DHCPServer.
                PC.IsDHCP = objItem("DHCPEnabled")
                PC.DHCPServer = objItem("DHCPServer")
            Catch : End Try

            'wmi object should return array of dns servers
            Dim dnslist As New ArrayList
            Try
                For Each DNSEndPoint As String In objItem("DNSServerSearchOrder")
                    dnslist.Add(DNSEndPoint)
                Next
            Catch : End Try
            ' The list is assigned even when it is empty, so PC.DNSServers is never Nothing after
            ' this point.
            PC.DNSServers = dnslist

            'retreive dns suffix
            Dim suffixList As New ArrayList
            ' Only NullReferenceException, which comes from looping over a missing property, is
            ' swallowed here. Any other exception leaves DoWork and shows up as e.Error.
            Try
                For Each suffix As String In objItem("DNSDomainSuffixSearchOrder")
                    suffixList.Add(suffix)
                Next
            Catch ex As NullReferenceException
            End Try
            PC.DNSDomainSuffixSearchOrder = suffixList

            ' The primary DNS suffix comes from the remote registry rather than from WMI. It is
            ' read from the same key on every pass, so the last pass sets it.
            PC.PrimaryDNSSuffix = wmi.RegistryGetStringValue(pc.Name, RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters", "Domain")

        Next

    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork has finished, copying PC into the controls and then
    ''' restoring the update button and wait panel.
    ''' </summary>
    Private Sub BackgroundWorker_NW_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BackgroundWorker_NW.RunWorkerCompleted
        hostname.Text = PC.Hostname
        domain.Text = PC.DomainName
        ipaddress.Text = PC.IPAddress
        macaddress.Text = PC.MacAddress
        AdaptorID.Text = PC.NetworkAdaptorID
        subnet.Text = PC.SubnetMask
        gateway.Text = PC.DefaultGateway

        ' The DHCP and static buttons swap visibility, so only the switch to the other mode is
        ' offered.
        If PC.IsDHCP Then
            lblDhcp.Text = "DHCP Server : " & PC.DHCPServer
            dhcpbutton.Visible = False
            staticbutton.Visible = True
        Else
            lblDhcp.Text = "Static Configuration"
            dhcpbutton.Visible = True
            staticbutton.Visible = False
        End If

        Dim strValue As String
        For Each strValue In PC.DNSServers
            ' Each server is appended to whatever the box already holds, followed by a comma. The
            ' final comma is cut below, so servers a and b give "a,b".
            dnsservers.Text = dnsservers.Text & strValue & ","
        Next

        ' The length check avoids calling Substring(0, -1) when no servers were added.
        If dnsservers.Text.Length <> 0 Then
            dnsservers.Text = dnsservers.Text.Substring(0, dnsservers.Text.Length - 1)
        End If

        Dim sfx As String
        If PC.DNSDomainSuffixSearchOrder IsNot Nothing Then
            For Each sfx In PC.DNSDomainSuffixSearchOrder
                ' Suffixes are added to the existing list items rather than replacing them.
                sfxlist.Items.Add(sfx)
            Next
        End If

        suffix.Text = PC.PrimaryDNSSuffix

        staticdnsbutton.Enabled = True

        networkupdate.Enabled = True
        nw_Wait_Panel.Visible = False
        Panel2.Text = "ready"
        ' The error, if any, is reported only after the panel is hidden and the button is enabled
        ' again, so the form stays usable after a failed run.
        If e.Error IsNot Nothing Then MsgBox("An error occurred: " & e.Error.Message)
    End Sub

    Private Sub networkupdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles networkupdate.Click
        WMINetwork()
    End Sub

    ''' <summary>
    ''' An empty box writes an empty NameServer value to the remote registry. Otherwise spaces are
    ''' removed and the text is split on commas, so "a, b" becomes "a,b" with two entries. Every
    ''' entry must pass IsValidIPAddress before SetDNS receives the cleaned list.
    ''' </summary>
    Private Sub staticdnsbutton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles staticdnsbutton.Click
        Me.Cursor = Cursors.WaitCursor

        staticdnsbutton.Enabled = False

        Try
            Dim key As String
            Dim arr_srch_addr As Array
            Dim counter As Integer
            Dim dnsServerList As String

            If Trim(dnsservers.Text) = "" Then
                key = "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters"
                wmi.RegistrySetStringValue(pc.Name, RegistryHive.LocalMachine, key, "NameServer", "")
                staticdnsbutton.Enabled = True
                Me.Cursor = Cursors.Default
                ' Exit Try jumps past the Catch to the lines after End Try, which restore the
                ' cursor and button again.
                Exit Try
            Else
                dnsServerList = Replace(dnsservers.Text, " ", "")
                arr_srch_addr = Split(dnsServerList, ",")
                For counter = 0 To (arr_srch_addr.Length - 1)
                    If IsValidIPAddress(arr_srch_addr(counter)) = False Then
                        MsgBox("Invalid IP entered")
                        Me.Cursor = Cursors.Default
                        staticdnsbutton.Enabled = True
                        ' Exit Sub skips the lines after End Try, so the cursor and button are
                        ' restored just before it.
                        Exit Sub
                    End If
                Next
                SetDNS(dnsServerList)
            End If

        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try

        Me.Cursor = Cursors.Default

        staticdnsbutton.Enabled = True
    End Sub

#End Region

End Class
