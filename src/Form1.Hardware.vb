Imports System.Management
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.ServiceProcess
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub LabelBoot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelBoot.Click
        'Last Boot Time Label has been clicked. 
        If Me.ConnectionExists Then
            ' The mode is read from the label text. Showing LastBootTime means boot mode; any
            ' other text means clock mode. Nothing happens while there is no connection.
            If Label_Boot.Text = PC.LastBootTime Then 'it currently displays the LAST-BOOT time so we change it to the clock then start a timer
                ' The remote clock is local time shifted by PC.TimeOffsetSecs rather than queried
                ' each tick. With an offset of -90, it shows 1.5 minutes behind the local clock.
                Label_Boot.Text = (DateTime.Now.AddSeconds(PC.TimeOffsetSecs))
                LabelBoot.Text = "time"
                ' RemoteSystemTimer is declared WithEvents (the Handles clause needs it), so
                ' assigning a new timer attaches DisplayRemoteTime to its Tick by itself.
                RemoteSystemTimer = New System.Windows.Forms.Timer
                RemoteSystemTimer.Enabled = True
                RemoteSystemTimer.Interval = 1000
                RemoteSystemTimer.Start()
            Else 'it currently displays the CLOCK so we re-set it to LAST-BOOT time
                RemoteSystemTimer.Stop()
                RemoteSystemTimer.Enabled = False
                Label_Boot.Text = PC.LastBootTime
                LabelBoot.Text = "last boot"
            End If
        End If
    End Sub

    Private Sub DisplayRemoteTime(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoteSystemTimer.Tick
        Label_Boot.Text = (DateTime.Now.AddSeconds(PC.TimeOffsetSecs))
    End Sub
#Region "OS Data"
    Private Sub ClearOS()
        Label_Name.Text = ""
        Label_User.Text = ""
        Label_Name.BackColor = SystemColors.Window
        Label_User.BackColor = SystemColors.Window
        comboUsers.Items.Clear()
        comboUsers.BackColor = SystemColors.Window
        comboUsers.Visible = False
        Label_OS.Text = ""
        Label_SP.Text = ""
        Label_Ver.Text = ""
        Label_Boot.Text = ""
        LabelBoot.Text = "last boot"
        ToolTip2.SetToolTip(Label_Boot, "Time of the last system startup.")
        Label_Boot.BackColor = SystemColors.Window
        ' The clock timer is disposed, which stops it, and assigning Nothing to the WithEvents
        ' field detaches the Tick handler, so the clock label no longer updates.
        If RemoteSystemTimer IsNot Nothing Then RemoteSystemTimer.Dispose()
        RemoteSystemTimer = Nothing
        button_clock.Enabled = False
        ie.Text = String.Empty
        ielabel.ForeColor = Color.DarkOliveGreen
        proxyset.Visible = False
        ListView_shares.Items.Clear()
        addshare.Enabled = False
        Label_IP.Text = ""
        delete_Share.Enabled = False
        ShareDataTable = Nothing
        Share_Name = String.Empty
        share_Path = String.Empty
        linkGPResult.Enabled = False
    End Sub

#End Region
#Region "Hardware"

    Private Sub HWButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HWButton.Click
        ' The button is re-enabled only at the end of UpdateHWInfo.
        HWButton.Enabled = False ' disabled the nutton until retrieval is complete
        Call RefreshHardware()
    End Sub
    Private Sub RefreshHardware()
        Panel2.Text = "getting hardware information..."
        clearHW()
        BackgroundWorker_HW = New BackgroundWorker
        ' Handlers are attached to a fresh worker on each refresh, so they are never stacked on
        ' one worker.
        AddHandler BackgroundWorker_HW.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf GetHardware)
        AddHandler BackgroundWorker_HW.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf UpdateHWInfo)
        BackgroundWorker_HW.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Each query has its own Try, so one failing class doesn't stop the
    ''' rest. A Nothing collection is treated as a lost connection and ends all remaining queries.
    ''' The status text is set through Invoke, on the thread that owns the form.
    ''' </summary>
    Private Sub GetHardware(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim moc As ManagementObjectCollection = wmi.wmiQuery("SELECT Manufacturer,Model FROM Win32_ComputerSystem")
        If moc Is Nothing Then Me.LostConnection() : Exit Sub
        Invoke(Sub() Panel2.Text = "getting make and model...")
        Try
            For Each mo As ManagementObject In moc
                PC.Manufacturer = Trim(CType(mo.Item("Manufacturer"), String))
                PC.Model = Trim(CType(mo.Item("Model"), String))
            Next
        Catch ex As Exception
        End Try
        Try
            Invoke(Sub() Panel2.Text = "getting cpu information...")
            moc = wmi.wmiQuery("SELECT Name FROM Win32_Processor")
            If moc Is Nothing Then Me.LostConnection() : Exit Sub
            For Each mo As ManagementObject In moc
                ' Strips four-space runs and the "(R)" and "(TM)" markers, so "Intel(R) Core(TM)
                ' i5" becomes "Intel Core i5".
                PC.CPU = Replace(Replace(Replace(Trim(mo.Item("Name").ToString), "    ", ""), "(R)", ""), "(TM)", "")
            Next
        Catch
        End Try

        Invoke(Sub() Panel2.Text = "getting drive information...")
        Dim logicaldriveTable As New DataTable
        logicaldriveTable.Columns.Add(New DataColumn("Name", GetType(String)))
        logicaldriveTable.Columns.Add(New DataColumn("Size", GetType(Double)))
        logicaldriveTable.Columns.Add(New DataColumn("FreeSpace", GetType(Double)))
        Try
            ' DriveType 3 limits the results to local fixed disks.
            moc = wmi.wmiQuery("SELECT name,size,freespace FROM Win32_LogicalDisk where DriveType = 3")
            If moc Is Nothing Then Me.LostConnection() : Exit Sub
            For Each mo As ManagementObject In moc
                Dim logicaldriveName As String = mo.Item("Name").ToString
                ' Bytes to MB (1048576 = 1024*1024). 500107862016 bytes gives 476940 MB. Size is
                ' rounded to whole MB, while free space keeps its fraction.
                Dim logicaldriveSize As Integer = CInt(mo.Item("Size") / 1048576)
                Dim logicaldriveFreespace As Double = mo.Item("FreeSpace") / 1048576
                logicaldriveTable.Rows.Add(New Object() {logicaldriveName, logicaldriveSize, logicaldriveFreespace})
            Next
            ' The table is assigned only after every row is added, so a failure mid-loop leaves
            ' PC.LogicalDrives as it was.
            PC.LogicalDrives = logicaldriveTable
        Catch
        End Try

        Try
            Invoke(Sub() Panel2.Text = "getting make, model and serial...")
            moc = wmi.wmiQuery("SELECT SerialNumber FROM Win32_BaseBoard")
            If moc Is Nothing Then Me.LostConnection() : Exit Sub
            For Each mo As ManagementObject In moc
                PC.SerialNumber = mo.Item("SerialNumber").ToString
            Next
        Catch
        End Try

        Try
            Invoke(Sub() Panel2.Text = "getting enclosure type...")
            moc = wmi.wmiQuery("SELECT SerialNumber,ChassisTypes FROM Win32_SystemEnclosure")
            If moc Is Nothing Then Me.LostConnection() : Exit Sub
            For Each mo As ManagementObject In moc
                ' The enclosure serial is only a fallback when the baseboard serial is empty, so
                ' the baseboard query must run first. The "###" prefix marks the fallback for
                ' UpdateHWInfo.
                If PC.SerialNumber = "" Then
                    Dim badSerial As String = mo.Item("SerialNumber").ToString
                    If Not String.IsNullOrEmpty(badSerial) Then PC.SerialNumber = "###" & badSerial
                End If
                ' When several chassis types are reported, the last one wins. Values outside 1-24
                ' show "-invalid value-".
                For Each item In mo.Item("ChassisTypes")
                    Dim ct As String = CStr(item)
                    Select Case ct
                        Case "1" : PC.ChassisType = "Other"
                        Case "2" : PC.ChassisType = "Not Specified"
                        Case "3" : PC.ChassisType = "Desktop"
                        Case "4" : PC.ChassisType = "Low Profile Desktop"
                        Case "5" : PC.ChassisType = "Pizza Box"
                        Case "6" : PC.ChassisType = "Mini Tower"
                        Case "7" : PC.ChassisType = "Tower"
                        Case "8" : PC.ChassisType = "Portable"
                        Case "9" : PC.ChassisType = "Laptop"
                        Case "10" : PC.ChassisType = "Notebook"
                        Case "11" : PC.ChassisType = "Handheld"
                        Case "12" : PC.ChassisType = "Docking Station"
                        Case "13" : PC.ChassisType = "All-in-One"
                        Case "14" : PC.ChassisType = "Sub-Notebook"
                        Case "15" : PC.ChassisType = "Space Saving"
                        Case "16" : PC.ChassisType = "Lunch Box"
                        Case "17" : PC.ChassisType = "Main System Chassis"
                        Case "18" : PC.ChassisType = "Expansion Chassis"
                        Case "19" : PC.ChassisType = "Sub-Chassis"
                        Case "20" : PC.ChassisType = "Bus Expansion Chassis"
                        Case "21" : PC.ChassisType = "Peripheral Chassis"
                        Case "22" : PC.ChassisType = "Storage Chassis"
                        Case "23" : PC.ChassisType = "Rack Mount Chassis"
                        Case "24" : PC.ChassisType = "Sealed-Case PC"
                        Case Else : PC.ChassisType = "-invalid value-"
                    End Select
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateHWInfo(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then Throw e.Error
            ' InStr returns a position, and any nonzero value counts as True. Any manufacturer
            ' containing "dell" in any case is shown as "Dell".
            If InStr(PC.Manufacturer.ToLower, "dell") Then
                makemodel.Text = "Dell " & PC.Model
            Else
                makemodel.Text = PC.Manufacturer & " " & PC.Model
            End If
            If PC.SerialNumber.StartsWith("###") Then
                SNoBox.BackColor = Color.Orange
                ' Start 1 and count 1 remove only the leading "###" marker, not later occurrences
                ' in the serial.
                SNoBox.Text = Replace(PC.SerialNumber, "###", "", 1, 1) & "  {not from bios}"
            Else
                SNoBox.Text = PC.SerialNumber
            End If
            ' Bytes to MB: 8589934592 bytes gives 8192 MB.
            RAMBox.Text = CInt(PC.PhysicalMemory / 1048576) & " MB"
            cpuBox.Text = PC.CPU
            Dim s As String
            Dim size As Integer
            Dim freespace As Double
            For Each row As DataRow In PC.LogicalDrives.Rows
                ' MB to GB into an Integer, so 476940 MB shows as 466 GB. Free space stays a
                ' Double and is shown to two decimals.
                size = row(1) / 1024
                freespace = row(2) / 1024
                s = row(0) & " " & size & " GB total, " & FormatNumber(freespace, 2) & " GB free"
                hdCombo.Items.Add(s)
            Next
            ' Setting the index raises SelectedIndexChanged, which draws the bar for the first
            ' drive. Combo items and LogicalDrives rows must share the same order, because both
            ' handlers look rows up by SelectedIndex.
            If hdCombo.Items.Count > 0 Then hdCombo.SelectedIndex = 0
            ' The highlight hints that more than one drive can be chosen.
            If hdCombo.Items.Count > 1 Then hdCombo.BackColor = Color.PaleGoldenrod
            chassis.Text = PC.ChassisType
            audio_label.Visible = True
            video_label.Visible = True
            cpu_info_lbl.Visible = True
            mem_inf0_lbl.Visible = True
            Panel2.Text = "ready"
            HWButton.Enabled = True

        Catch ex As Exception
            Panel2.Text = "error getting hardware information: " & ex.Message
            HWButton.Enabled = ConnectionExists
        End Try
    End Sub

    Private Sub DiskUseVisualise(ByVal totalGB As Double, ByVal freeGB As Double)
        ' Example: total 100 GB with 25 GB free gives 75 percent used.
        Dim percentUsed As Double = ((100 * (totalGB - freeGB)) / totalGB)
        Call UpdateDiskGraph(CInt(percentUsed))
    End Sub

    Private Sub hdCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hdCombo.SelectedIndexChanged
        Try
            Dim totalGB As Double = PC.LogicalDrives.Rows(hdCombo.SelectedIndex).Item(1) / 1024
            Dim freeGB As Double = PC.LogicalDrives.Rows(hdCombo.SelectedIndex).Item(2) / 1024
            Call DiskUseVisualise(totalGB, freeGB)
            System.Windows.Forms.SendKeys.Send("{HOME}")
        Catch ex As IndexOutOfRangeException
            'nothing should go here
        End Try
    End Sub

    Private Sub UpdateDiskGraph(ByVal FillPercent As Integer)
        Dim barStartColor As Color = Color.Khaki
        Dim background As New Bitmap(PicBox.Width, PicBox.Height)
        Dim gfxA As Graphics
        gfxA = Graphics.FromImage(background)
        Dim gPath As New System.Drawing.Drawing2D.GraphicsPath
        ' The gradient runs from khaki to a colour whose red rises and green falls with usage. At
        ' 75%, that colour is R 191, G 64.
        Dim grad As New System.Drawing.Drawing2D.LinearGradientBrush(New PointF(0, 0), New PointF(PicBox.Width, 0), barStartColor, Color.FromArgb(255 / 100 * FillPercent, 255 / 100 * (100 - FillPercent), 0))
        ' Only the used share of the width is filled: 75% of a 200 px box gives 150 px. Because
        ' the gradient spans the full width, a fuller bar shows more of the end colour.
        gPath.AddRectangle(New Rectangle(0, 0, PicBox.Width / 100 * FillPercent, PicBox.Height))
        gfxA.FillPath(grad, gPath)
        If PicBox.Image IsNot Nothing Then PicBox.Image.Dispose()
        PicBox.Image = background
        gfxA.Dispose()
        grad.Dispose()
        gPath.Dispose()
    End Sub

    Private Sub PicBox_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicBox.MouseEnter
        ' -1 means no drive is selected, and there would be no row to read.
        If hdCombo.SelectedIndex = -1 Then Exit Sub
        Dim totalGB As Double = PC.LogicalDrives.Rows(hdCombo.SelectedIndex).Item(1) / 1024
        Dim freeGB As Double = PC.LogicalDrives.Rows(hdCombo.SelectedIndex).Item(2) / 1024
        Dim percentUsed As Double = ((100 * (totalGB - freeGB)) / totalGB)
        ToolTip1.ToolTipTitle = "Logical Drive " & PC.LogicalDrives.Rows(hdCombo.SelectedIndex).Item(0)
        ToolTip1.SetToolTip(PicBox, vbCrLf & "Total Size :       " & FormatNumber(totalGB, 1) & " GB" & vbCrLf & "Free Space :    " & FormatNumber(freeGB, 1) & " GB" & vbCrLf & "Percent Used : " & FormatNumber(percentUsed, 1) & "%")
    End Sub

    Private Sub PicBox_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PicBox.MouseLeave
        ToolTip1.ToolTipTitle = String.Empty
        ToolTip1.RemoveAll()
    End Sub

#Region "Display meminfo/audioinfo/videodeviceinfo/cpuinfo"

    Private Sub cpu_info_lbl_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles cpu_info_lbl.LinkClicked
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim strCPUInfo As String = String.Empty
            Dim MocHWInfo As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_Processor")
            If MocHWInfo Is Nothing Then Me.LostConnection() : Exit Sub
            Dim cores As Integer = 0
            Dim CPUname As String = String.Empty
            For Each ms As ManagementObject In MocHWInfo
                ' cores = 0 doubles as "first processor not yet read". The name is taken from that
                ' processor only.
                If cores = 0 Then
                    CPUname = Trim(CType(ms.Item("Name"), String))
                    ' This loop repeats until no double spaces remain. A single Replace pass would
                    ' leave gaps behind from longer runs.
                    While CPUname.Contains("  ")
                        CPUname = CPUname.Replace("  ", " ")
                    End While
                End If
                strCPUInfo = strCPUInfo & "Name: " & CPUname & vbCrLf & _
                    "Manufacturer: " & ms.Item("Manufacturer") & vbCrLf & _
                    "Description: " & ms.Item("Description") & vbCrLf & _
                    "CurrentClockSpeed: " & ms.Item("CurrentClockSpeed") & vbCrLf & _
                    "CurrentVoltage: " & ms.Item("CurrentVoltage") & vbCrLf & _
                    "DeviceID: " & ms.Item("DeviceID") & vbCrLf & _
                    "Family: " & ms.Item("Family") & vbCrLf & _
                    "L2CacheSize: " & ms.Item("L2CacheSize") & vbCrLf & _
                    "MaxClockSpeed: " & ms.Item("MaxClockSpeed") & vbCrLf & _
                    "Revision: " & ms.Item("Revision") & vbCrLf & _
                    "SocketDesignation: " & ms.Item("SocketDesignation") & vbCrLf & _
                    "Version: " & ms.Item("Version") & vbCrLf & vbCrLf
                'but we just want one of them, all the same for mulitple-processor computers
                If cores = 0 Then
                    Try
                        ' If NumberOfCores can't be read, the remote machine's registry is opened
                        ' and the subkeys under this path are counted instead.
                        If ms.Item("NumberOfCores") > 0 Then cores = ms.Item("NumberOfCores")
                    Catch ex As Exception
                        Dim regPath As String = "HARDWARE\DESCRIPTION\System\CentralProcessor"
                        cores = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, PC.Name).OpenSubKey(regPath).GetSubKeyNames.Length
                    End Try
                End If
            Next
            Dim sForm As New Fm_HWInfo_Display
            sForm.Text = PC.Name.ToUpper & " - Processor Information"
            sForm.Panel1.Height = 36
            sForm.Label1.Text = CPUname
            sForm.Label2.Location = New Point(3, 18)
            sForm.Label2.Text = "Total Cores: " & cores
            sForm.Info_TextBox.Text = strCPUInfo
            sForm.Info_TextBox.SelectionStart = 0
            sForm.Info_TextBox.SelectionLength = 0
            sForm.Show()
            ' Set after Show so it replaces the default placement: 20 px right of and 10 px above
            ' the main form.
            sForm.Location = New Point(Me.Location.X + 20, Me.Location.Y - 10)
        Catch ex As Exception
            MsgBox("An error occurred: " & ex.Message)
        Finally
            ' Finally restores the cursor on the early Exit Sub too.
            Me.Cursor = Cursors.Default
        End Try
    End Sub


#End Region
#End Region
End Class
