' Manages a remote computer's network settings and its service list from the form. Adapter changes
' go through WMI queries on Win32_NetworkAdapterConfiguration, filtered to the IP-enabled adapter
' whose MACAddress equals pc.MacAddress. Suffix changes are registry writes under
' Tcpip\Parameters, and a static address is set by a generated VBScript that is copied to the
' target and run there. After a change, the handlers reconnect and reload the fields by calling
' ClearNetwork and then WMINetwork. The service list is read from Win32_Service on a
' BackgroundWorker into SvcDataTable and copied into ListView_Services when that work completes;
' later single-service queries patch both the table and the list in place. Throughout, a query
' that returns Nothing is treated as a lost connection.
Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Net
Imports Microsoft.Win32
Imports System.Security
Imports System.Management

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Its DNSdomain value is what a double-click puts into the suffix box.
    ''' </summary>
    Protected Friend synevelUser As synevelUser
    ''' <summary>
    ''' Passed with sAltPassword to wmi.WMIConnect when the DHCP and static handlers reconnect after
    ''' changing the adapter.
    ''' </summary>
    Protected Friend sAltUsername As String
    ''' <summary>
    ''' Last state read for a service by UpdateSelectedService; sGridStartMode holds the matching
    ''' start mode.
    ''' </summary>
    Dim sGridState As String
    Dim sGridStartMode As String

    ' controls

    Friend WithEvents startmode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents message As System.Windows.Forms.TabPage
    Private WithEvents services As System.Windows.Forms.TabPage
    Friend WithEvents dnssearchbutton As System.Windows.Forms.Button
    Friend WithEvents primdnssetbutton As System.Windows.Forms.Button
    Friend WithEvents sfx1 As System.Windows.Forms.TextBox
    Friend WithEvents Label_IP As System.Windows.Forms.TextBox
    Friend WithEvents sfx_add_button As System.Windows.Forms.Button
    Friend WithEvents sfx_delete As System.Windows.Forms.Button
    Friend WithEvents copy As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Item columns follow SvcDataTable's column order: display name, state, startup, name,
    ''' description, accept pause, accept stop, path and account.
    ''' </summary>
    Friend WithEvents ListView_Services As System.Windows.Forms.ListView
    ''' <summary>
    ''' Shown while the background service load runs and hidden once the list has been filled.
    ''' </summary>
    Friend WithEvents svc_wait_panel As System.Windows.Forms.Panel

#End Region
    Private Sub SetDNS(ByVal Servers As String)
        Try
            Dim strIpAddresses = Split(servers, ",")
            Dim dns As Management.ManagementBaseObject
            Dim Out As Management.ManagementBaseObject
            ' Matches only IP-enabled adapters whose MACAddress equals pc.MacAddress; each adapter
            ' that matches receives the same servers.
            Dim MOC As ManagementObjectCollection = wmi.wmiQuery("Select * from Win32_NetworkAdapterConfiguration Where MACAddress = '" & pc.MacAddress & "' AND IPEnabled = True")
            ' A Nothing result is the sign of a dropped connection across this file;
            ' LostConnection handles it and no setting is changed.
            If moc Is Nothing Then
                LostConnection()
                Exit Sub
            End If
            For Each MO As ManagementObject In MOC
                dns = MO.GetMethodParameters("SetDNSServerSearchOrder")
                dns("DNSServerSearchOrder") = strIpAddresses
                out = MO.InvokeMethod("SetDNSServerSearchOrder", dns, Nothing)
                ' WMI returns 0 for success and 1 for success with a reboot required; any other
                ' code shows one message per adapter that failed.
                If out.Properties("ReturnValue").Value > 1 Then
                    MsgBox("Error setting DNS Servers")
                End If
            Next
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The UI thread is blocked here for about six seconds. SetDHCP runs on its own thread and gets
    ''' up to five seconds before it is aborted, then after one more second the form reconnects and
    ''' reloads the adapter fields.
    ''' </summary>
    Private Sub dhcpbutton_Click(sender As System.Object, e As System.EventArgs) Handles dhcpbutton.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Running the call on a separate thread lets the click handler bound how long it
            ' waits.
            Dim dhcpThread As New Threading.Thread(AddressOf SetDHCP)
            dhcpThread.Start()
            Thread.Sleep(5000)
            If dhcpThread.IsAlive Then
                dhcpThread.Abort()
            End If
            Thread.Sleep(1000)
            ' Reconnects with the alternate credentials; on failure the boxes are cleared instead
            ' of showing the old settings.
            If wmi.WMIConnect(pc.Name, sAltUsername, sAltPassword) Then
                ClearNetwork()
                WMINetwork()
            Else
                MsgBox("Unable to reconnect")
                ClearBoxes()
            End If
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Invokes EnableDHCP without parameters on each matching adapter; a return value above 1 shows
    ''' one error message per adapter.
    ''' </summary>
    Private Sub SetDHCP()
        Dim dhcp As Management.ManagementBaseObject
        Dim Out As Management.ManagementBaseObject
        Try
            Dim MOC As ManagementObjectCollection = wmi.wmiQuery("Select * from Win32_NetworkAdapterConfiguration Where MACAddress = '" & pc.MacAddress & "' AND IPEnabled = True")
            If moc Is Nothing Then
                LostConnection()
                Exit Sub
            End If
            For Each MO As ManagementObject In MOC
                dhcp = MO.GetMethodParameters("EnableDHCP")
                out = MO.InvokeMethod("EnableDHCP", Nothing, Nothing)
                If out.Properties("ReturnValue").Value > 1 Then
                    MsgBox("Error setting DHCP configuration")
                End If
            Next
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the primary DNS suffix as the Domain value under Tcpip\Parameters in the target's
    ''' local machine hive. The outcome goes to Panel2 rather than to a message box.
    ''' </summary>
    Private Sub primdnssetbutton_Click(sender As System.Object, e As System.EventArgs) Handles primdnssetbutton.Click
        Me.Cursor = Cursors.WaitCursor
        primdnssetbutton.Enabled = False
        Try
            wmi.RegistrySetStringValue(pc.Name, RegistryHive.LocalMachine, "System\CurrentControlSet\services\Tcpip\Parameters", "Domain", suffix.Text)
            Panel2.Text = "primary dns suffix set"
        Catch
            Panel2.Text = "unable to set primary dns suffix"
        End Try
        primdnssetbutton.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Any edit to the suffix box makes the set button available again.
    ''' </summary>
    Private Sub suffix_TextChanged(sender As System.Object, e As System.EventArgs) Handles suffix.TextChanged
        primdnssetbutton.Enabled = True
    End Sub

    Private Sub suffix_DoubleClick(sender As Object, e As System.EventArgs) Handles suffix.DoubleClick
        suffix.Text = synevelUser.DNSdomain
    End Sub
    ''' <summary>
    ''' Static addressing goes through the generated script, followed by a fixed three-second wait
    ''' before reconnecting and reloading. The result of the reconnect is not checked here.
    ''' </summary>
    Private Sub staticbutton_Click(sender As System.Object, e As System.EventArgs) Handles staticbutton.Click
        Cursor = Cursors.WaitCursor
        CreateStaticScript()
        Thread.Sleep(3000)
        wmi.WMIConnect(pc.Name, sAltUsername, sAltPassword)
        ClearNetwork()
        WMINetwork()
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Applies only to adapters that currently hold the address shown in Label_IP, and sets one
    ''' address and one mask; no gateway is set on this path.
    ''' </summary>
    Private Sub MakeStaticIP()
        Dim sta As Management.ManagementBaseObject
        Dim Out As Management.ManagementBaseObject

        Dim MOC As ManagementObjectCollection = wmi.wmiQuery("Select * from Win32_NetworkAdapterConfiguration Where MACAddress = '" & pc.MacAddress & "' AND IPEnabled = True")
        If moc Is Nothing Then
            LostConnection()
            Exit Sub
        End If
        Try
            For Each MO As ManagementObject In MOC
                ' IPAddress is an array for each adapter, so an adapter with several addresses
                ' matches if any one of them equals Label_IP.Text.
                For Each sIP As String In MO("IPAddress")
                    If sIP = Label_IP.Text Then

                        sta = MO.GetMethodParameters("EnableStatic")
                        sta("IPAddress") = New String() {ipaddress.Text}
                        sta("SubnetMask") = New String() {subnet.Text}
                        Out = MO.InvokeMethod("EnableStatic", sta, Nothing)

                        If Out.Properties("ReturnValue").Value > 1 Then
                            MsgBox("Error setting DHCP configuration")
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The script uses "." as the computer, so it runs against the machine it sits on. It applies
    ''' the address, mask and gateway to the IP-enabled adapter whose MAC address is loaded.
    ''' </summary>
    Private Sub CreateStaticScript()
        ' creates an IP script and places c:\static.vbs on the workstation
        Dim SCRIPT As System.IO.StreamWriter
        ' The script is written locally next to the application and then copied to the target's C$
        ' share, so the local file is overwritten on every call.
        Dim scriptPath As String = My.Application.Info.DirectoryPath & "\static.vbs"
        SCRIPT = New System.IO.StreamWriter(scriptPath, False)
        SCRIPT.WriteLine("on error resume next")
        SCRIPT.WriteLine("strComputer = " & Chr(34) & "." & Chr(34))
        SCRIPT.WriteLine("Set objWMIService = GetObject(" & Chr(34) & "winmgmts:\\" & Chr(34) & " & strcomputer & " & Chr(34) & "\root\cimv2" & Chr(34) & ")")
        SCRIPT.WriteLine("Set colNetAdapters = objWMIService.ExecQuery(" & Chr(34) & "Select * from Win32_NetworkAdapterConfiguration where IPEnabled=TRUE AND MACAddress='" & pc.MacAddress & "'" & Chr(34) & ")")
        SCRIPT.WriteLine("strIPAddress = Array(" & Chr(34) & Replace(ipaddress.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ")")
        SCRIPT.WriteLine("strSubnetMask = Array(" & Chr(34) & Replace(subnet.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ")")
        SCRIPT.WriteLine("strGateway = Array(" & Chr(34) & Replace(gateway.Text, Chr(34), Chr(34) & Chr(34)) & Chr(34) & ")")
        ' One gateway with metric 1, matching the one-element gateway array.
        SCRIPT.WriteLine("strGatewayMetric = Array(1)")
        SCRIPT.WriteLine("For Each objNetAdapter In colNetAdapters")
        SCRIPT.WriteLine("errEnable = objNetAdapter.EnableStatic(strIPAddress, strSubnetMask)")
        SCRIPT.WriteLine("errGateways = objNetAdapter.SetGateways(strGateway, strGatewaymetric)")
        SCRIPT.WriteLine("Next")
        SCRIPT.WriteLine("Set objFSO = CreateObject(" & Chr(34) & "Scripting.FileSystemObject" & Chr(34) & ")")
        ' The script deletes itself from C:\ after it runs, so every call has to copy it again.
        SCRIPT.WriteLine("objFSO.DeleteFile(" & Chr(34) & "C:\static.vbs" & Chr(34) & ")")
        SCRIPT.Close()

        Try
            ' True overwrites any copy left on the share by an earlier run.
            System.IO.File.Copy(scriptPath, "\\" & pc.Name & "\c$\static.vbs", True)
        Catch ex As Exception
            Panel2.Text = "msgbox failed"
            WriteLog(pc.Name & " - message - file copy failed: " & ex.Message)
            Exit Sub
        End Try
        ' A RemoteExec result of 0 is reported as an error. The script itself ignores errors
        ' through on error resume next, so failures inside it are not seen here.
        If RemoteExec(pc.Name, "wscript.exe c:\static.vbs", False) = 0 Then
            MsgBox("An error occurred setting IP address",,)
        End If
    End Sub

    ''' <summary>
    ''' Joins the list into one comma-separated string for the SearchList registry value. For
    ''' example, items "a.com" and "b.com" build ",a.com,b.com", and Mid from position 2 leaves
    ''' "a.com,b.com". An empty list writes an empty string. The button stays disabled afterwards
    ''' until an add or a delete enables it again.
    ''' </summary>
    Private Sub dnssearchbutton_Click(sender As System.Object, e As System.EventArgs) Handles dnssearchbutton.Click
        Me.Cursor = Cursors.WaitCursor
        dnssearchbutton.Enabled = False

        Dim suffixstring As String = ""
        Dim i As Integer
        If sfxlist.Items.Count = 0 Then
            suffixstring = ""
        Else
            For i = 0 To sfxlist.Items.Count - 1
                suffixstring = suffixstring & "," & (sfxlist.Items(i))
            Next
            suffixstring = Mid(suffixstring, 2, suffixstring.Length - 1)
        End If

        Try
            wmi.RegistrySetStringValue(pc.Name, RegistryHive.LocalMachine, "System\CurrentControlSet\services\Tcpip\Parameters", "SearchList", suffixstring)
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The text is trimmed before it is added, and duplicates are not checked.
    ''' </summary>
    Private Sub sfx_add_button_Click(sender As System.Object, e As System.EventArgs) Handles sfx_add_button.Click
        sfxlist.Items.Add(Trim(sfx1.Text))
        sfx1.Text = ""
        dnssearchbutton.Enabled = True
    End Sub

    ''' <summary>
    ''' Any removal enables the search-list button so the shorter list can be written.
    ''' </summary>
    Private Sub sfx_delete_Click(sender As System.Object, e As System.EventArgs) Handles sfx_delete.Click
        sfxlist.Items.Remove(sfxlist.SelectedItem)
        dnssearchbutton.Enabled = True
    End Sub

    Private Sub sfxlist_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles sfxlist.SelectedIndexChanged
        ' Trim of Nothing yields an empty string in Visual Basic, so losing the selection also
        ' disables Delete.
        If Trim(sfxlist.SelectedItem) = "" Then
            sfx_delete.Enabled = False
        Else
            sfx_delete.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Add is enabled only for more than two characters, counted before trimming.
    ''' </summary>
    Private Sub sfx1_TextChanged(sender As Object, e As System.EventArgs) Handles sfx1.TextChanged
        If sfx1.Text.Length > 2 Then
            sfx_add_button.Enabled = True
        Else
            sfx_add_button.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Toggles the display between the stored MAC address and the same address without colons;
    ''' nothing happens without a connection.
    ''' </summary>
    Private Sub macaddress_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles macaddress.MouseDoubleClick
        If ConnectionExists Then
            ' InStr returns the colon's position, so any nonzero result counts as True.
            If InStr(macaddress.Text, ":") Then
                macaddress.Text = Replace(pc.MacAddress, ":", "")
            Else
                macaddress.Text = pc.MacAddress
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets every network field and the suffix list, hides the DHCP and static buttons, and
    ''' disables the setting buttons. Callers run it before WMINetwork reloads the values.
    ''' </summary>
    Private Sub ClearNetwork()
        AdaptorID.Text = ""
        hostname.Text = ""
        ipaddress.Text = ""
        subnet.Text = ""
        gateway.Text = ""
        domain.Text = ""
        lblDhcp.Text = ""
        macaddress.Text = ""
        suffix.Text = ""
        dnsservers.Text = ""
        sfx1.Text = ""
        sfxlist.Items.Clear()
        sfx_add_button.Enabled = False
        sfx_delete.Enabled = False
        dhcpbutton.Visible = False
        staticbutton.Visible = False
        staticdnsbutton.Enabled = False
        primdnssetbutton.Enabled = False
        dnssearchbutton.Enabled = False
        dnssearchbutton.Enabled = False
    End Sub
#Region "SERVICES"
    ' Declarations
    Dim SvcDataTable As DataTable
    ''' <summary>
    ''' Reset to the first column on each refresh.
    ''' </summary>
    Private m_Svc_SortingColumn As ColumnHeader
    Private Sub refreshsvc_Click(sender As System.Object, e As System.EventArgs) Handles refreshsvc.Click
        RefreshServices()
        'disable textbox from enter key
        AcceptButton = Nothing
    End Sub
    ''' <summary>
    ''' Clears the list and the table and restores the column titles. It then loads the services on
    ''' a new BackgroundWorker so the WMI query does not block the form; the completed handler fills
    ''' the list and hides the wait panel.
    ''' </summary>
    Private Sub RefreshServices()
        svc_wait_panel.Visible = True
        SvcDataTable = Nothing
        ListView_Services.Items.Clear()
        ListView_Services.Columns.Item(0).Text = ".Name"
        ListView_Services.Columns.Item(1).Text = "State"
        ListView_Services.Columns.Item(2).Text = "Startup"
        m_Svc_SortingColumn = ListView_Services.Columns(0)
        Dim Svc_bg As New ComponentModel.BackgroundWorker()
        With Svc_bg
            ' DoWork runs on a worker thread, while RunWorkerCompleted is raised on the thread
            ' that started the worker, so the ListView is only touched in the completed handler.
            AddHandler .DoWork, AddressOf LoadServicesIntoDataTable
            AddHandler .RunWorkerCompleted, AddressOf BackgroundWorker_Svc_Completed
            .RunWorkerAsync()
        End With

    End Sub
    ''' <summary>
    ''' Runs after LoadServicesIntoDataTable ends, whether it filled the table, stopped early on a
    ''' lost connection, or caught an error. In the last two cases the list shows no rows or only
    ''' the rows read before the error.
    ''' </summary>
    Private Sub BackgroundWorker_Svc_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        FillSvcListViewFromDataTable()
        svc_wait_panel.Visible = False
        ListView_Services.Focus()
    End Sub
    ''' <summary>
    ''' Builds a fresh table of nine string columns. The column order fixes the index each later
    ''' step reads: display name at 0, state at 1, startup at 2 and name at 3.
    ''' </summary>
    Private Sub LoadServicesIntoDataTable(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim col As DataColumnCollection
        Dim wmicolServices As ManagementObjectCollection
        Dim wmisvc As ManagementObject
        Dim svcrow As DataRow
        SvcDataTable = New DataTable
        col = SvcDataTable.Columns
        col.Add(New DataColumn("s_DisplayName", GetType(String)))
        col.Add(New DataColumn("s_State", GetType(String)))
        col.Add(New DataColumn("s_Startup", GetType(String)))
        col.Add(New DataColumn("s_Name", GetType(String)))
        col.Add(New DataColumn("s_Description", GetType(String)))
        col.Add(New DataColumn("s_AcceptPause", GetType(String)))
        col.Add(New DataColumn("s_AcceptStop", GetType(String)))
        col.Add(New DataColumn("s_Path", GetType(String)))
        col.Add(New DataColumn("s_Account", GetType(String)))
        col = Nothing
        Try
            wmicolServices = wmi.wmiQuery("SELECT Caption, Name, State, StartMode, Description, AcceptPause, AcceptStop, PathName, StartName FROM Win32_Service")
            If wmicolServices Is Nothing Then
                LostConnection()
                Exit Sub
            End If
            For Each wmisvc In wmicolServices
                ' Services without a caption are skipped, so they never reach the list.
                If Not String.IsNullOrEmpty(Convert.ToString(wmisvc("Caption"))) Then
                    svcrow = SvcDataTable.NewRow
                    With svcrow
                        ' Convert.ToString turns a missing property into an empty string, so every
                        ' cell holds a string.
                        .Item("s_DisplayName") = Convert.ToString(wmisvc("Caption"))
                        .Item("s_State") = Convert.ToString(wmisvc("state"))
                        .Item("s_Startup") = Convert.ToString(wmisvc("startmode"))
                        .Item("s_Name") = Convert.ToString(wmisvc("name"))
                        .Item("s_Description") = Convert.ToString(wmisvc("Description"))
                        .Item("s_AcceptPause") = Convert.ToString(wmisvc("AcceptPause"))
                        .Item("s_AcceptStop") = Convert.ToString(wmisvc("AcceptStop"))
                        .Item("s_Path") = Convert.ToString(wmisvc("PathName"))
                        .Item("s_Account") = Convert.ToString(wmisvc("StartName"))
                    End With
                    SvcDataTable.Rows.Add(svcrow)
                End If
            Next

        Catch ex As Exception
            MsgBox("An error occurred loading service information: " & vbCr & ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical, "Service Information Failure")
        End Try

    End Sub
    ''' <summary>
    ''' Reads SvcDataTable in row order and adds one ListView item per row, carrying the same nine
    ''' values.
    ''' </summary>
    Private Sub FillSvcListViewFromDataTable()

        For Each svcrow As DataRow In SvcDataTable.Rows

            ' DBNull cells are replaced by empty strings so that the string array and ToLower
            ' below never receive DBNull.
            If svcrow(0) Is Convert.DBNull Then
                svcrow(0) = String.Empty
            End If
            If svcrow(1) Is Convert.DBNull Then
                svcrow(1) = String.Empty
            End If
            If svcrow(2) Is Convert.DBNull Then
                svcrow(2) = String.Empty
            End If
            If svcrow(3) Is Convert.DBNull Then
                svcrow(3) = String.Empty
            End If
            If svcrow(4) Is Convert.DBNull Then
                svcrow(4) = String.Empty
            End If
            If svcrow(5) Is Convert.DBNull Then
                svcrow(5) = String.Empty
            End If
            If svcrow(6) Is Convert.DBNull Then
                svcrow(6) = String.Empty
            End If
            If svcrow(7) Is Convert.DBNull Then
                svcrow(7) = String.Empty
            End If
            If svcrow(8) Is Convert.DBNull Then
                svcrow(8) = String.Empty
            End If
            Dim sc As Color = Color.DarkGreen
            Dim sci As Integer = 0
            ' The state is compared case-insensitively. "Stopped" gives image index 1 and dark red
            ' text; any other state gives image 0 and dark green.
            If svcrow(1).ToLower = "stopped" Then
                sci = 1
                sc = System.Drawing.Color.DarkRed
            End If
            Dim itm As ListViewItem
            itm = New ListViewItem(New String() {svcrow(0), svcrow(1), svcrow(2), svcrow(3), svcrow(4), svcrow(5), svcrow(6), svcrow(7), svcrow(8)}, sci, sc, Color.WhiteSmoke, New Font("Microsoft Sans Serif", 7.5!))
            ListView_Services.Items.Add(itm)
        Next
    End Sub
    ''' <summary>
    ''' ServiceColumn values index both the DataRow and the item's SubItems, so each value must
    ''' equal that column's position in the table. The name match is case-insensitive, and only the
    ''' first matching row and the first matching item are changed.
    ''' </summary>
    Private Sub UpdateServiceDetail(ByVal ServiceName As String, ByVal Column As ServiceColumn, ByVal NewValue As String)
        For Each svcrow As DataRow In SvcDataTable.Rows
            If svcrow(ServiceColumn.Name).ToString.ToLower = ServiceName.ToLower Then
                svcrow(Column) = NewValue
                Exit For
            End If
        Next
        For Each itm As ListViewItem In ListView_Services.Items
            If itm.SubItems(ServiceColumn.Name).Text.ToLower = ServiceName.ToLower Then
                itm.SubItems(Column).Text = NewValue
                ' Image and colours are set only through the ListViewItem constructor here. A
                ' state change therefore rebuilds the item with the new colour and inserts it back
                ' at the same index to keep the list order.
                If Column = ServiceColumn.State Then
                    Dim sc As Color = Color.DarkGreen
                    Dim sci As Integer = 0
                    If itm.SubItems(ServiceColumn.State).Text.ToLower = "stopped" Then
                        sci = 1
                        sc = System.Drawing.Color.DarkRed
                    End If
                    Dim itm2 As ListViewItem = New ListViewItem(New String() {itm.SubItems(0).Text, itm.SubItems(1).Text, itm.SubItems(2).Text, itm.SubItems(3).Text, itm.SubItems(4).Text, itm.SubItems(5).Text, itm.SubItems(6).Text, itm.SubItems(7).Text, itm.SubItems(8).Text}, sci, sc, Color.WhiteSmoke, New Font("Microsoft Sans Serif", 7.5!))
                    Dim i As Integer = itm.Index
                    ListView_Services.Items.RemoveAt(i)
                    ListView_Services.Items.Insert(i, itm2)
                End If
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Re-reads one service's state and start mode, writes both into the table and the list, and
    ''' keeps them in sGridState and sGridStartMode.
    ''' </summary>
    Protected Friend Sub UpdateSelectedService(ByVal servicename As String)
        Try
            Dim wmicolServices As ManagementObjectCollection
            Dim wmisvc As ManagementObject
            Dim newstartmode As String
            Dim newstate As String
            ' Backslashes are doubled and single quotes escaped so the name fits the quoted WQL
            ' literal; a name my'svc becomes 'my\'svc'.
            wmicolServices = wmi.wmiQuery("SELECT State, Startmode FROM Win32_Service WHERE Name ='" & Replace(Replace(servicename, "\", "\\"), "'", "\'") & "'")
            If wmicolServices Is Nothing Then
                LostConnection()
                Exit Sub
            End If
            For Each wmisvc In wmicolServices
                newstate = wmisvc("state").ToString
                newstartmode = wmisvc("StartMode").ToString
                UpdateServiceDetail(servicename, ServiceColumn.State, newstate)
                UpdateServiceDetail(servicename, ServiceColumn.Startup, newstartmode)
                sGridState = newstate
                sGridStartMode = newstartmode

            Next

        Catch ex As Exception
            MsgBox("error getting service info:" & vbCr & ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Critical, "Service Error")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the State of the last matching service. It returns an empty string when no service
    ''' matches or the query throws, and Nothing when the connection is lost.
    ''' </summary>
    Public Function Get_ServiceState(ByVal ServiceName As String) As String
        'more user friendly version
        Dim svc As ManagementObject
        Dim colsvc As ManagementObjectCollection
        Dim sState As String = String.Empty
        Try
            colsvc = wmi.wmiQuery("SELECT State FROM Win32_Service WHERE Name ='" & Replace(Replace(ServiceName, "\", "\\"), "'", "\'") & "'")
            If colsvc Is Nothing Then
                LostConnection()
                Return Nothing
            End If
            For Each svc In colsvc
                sState = svc("State").ToString
            Next
        Catch ex As Exception
        End Try
        Return sState

    End Function
    ''' <summary>
    ''' Maps the request to a Win32_Service method, runs it on each service with that name, and
    ''' returns the ReturnValue of the last call. A result of -1 means a lost connection, an
    ''' exception or no matching service. Any other parameter value leaves the method name empty.
    ''' </summary>
    Protected Friend Function ServiceControl(ByVal servicename As String, ByVal iParam As WMIServiceParameter) As Integer
        Dim sMethod As String = String.Empty
        Select Case iParam
            Case WMIServiceParameter.StartService
                sMethod = "StartService"
            Case WMIServiceParameter.StopService
                sMethod = "StopService"
            Case WMIServiceParameter.DeleteService
                sMethod = "Delete"
        End Select

        Dim outP As Integer = -1
        Try
            Dim svc As ManagementObject
            Dim colsvc As ManagementObjectCollection
            Dim outParams As ManagementBaseObject
            colsvc = wmi.wmiQuery("SELECT name FROM Win32_Service Where Name ='" & Replace(Replace(servicename, "\", "\\"), "'", "\'") & "'")
            If colsvc Is Nothing Then
                LostConnection()
                Return -1
            End If
            For Each svc In colsvc
                outParams = svc.InvokeMethod(sMethod, Nothing, Nothing)
                ' Pauses half a second after each call before its result is read.
                Thread.Sleep(500)
                outp = outParams.Properties("ReturnValue").Value
            Next
        Catch ex As Exception
            outP = -1
        End Try
        Return outp
    End Function

#End Region
End Class
