' Gathers the main form's toolbar, menu, options-tab and file-output handlers: most launch a
' remote-admin tool against the current computer (pc.Name or the text in computername), and the
' rest save preferences or write the collected details to a text file. Per-computer state lives in
' the shared pc object, with ConnectionExists choosing whether a target argument is passed.
' Preferences flow from the options-tab controls into My.Settings and the registry, then back
' through LoadSettings. A recursive copy pair shares _totalFileSize and _totalBytesCopied, so
' GetTotalFileSize must run before CopyFiles for the progress bar to mean anything.
Imports Microsoft.Win32

Imports System.Threading
Imports System.Management
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies a folder tree depth-first: the destination folder is created first, then each file is
    ''' copied through CopyFileEx with CopyFolderProgress as the callback, and then each subfolder
    ''' is handled by a recursive call whose destination is the current destination plus the
    ''' subfolder name. rootfolder is passed down unchanged at every level.
    ''' </summary>
    Private Sub CopyFiles(ByVal folder As System.IO.DirectoryInfo, ByVal rootfolder As String, ByVal destinationFolder As String)
        If Not System.IO.Directory.Exists(destinationFolder) Then
            System.IO.Directory.CreateDirectory(destinationFolder)
        End If
        For Each file As System.IO.FileInfo In folder.GetFiles()
            CopyFileEx(file.FullName, destinationFolder & "\" & file.Name, _copyProgressRoutine, 0, 0, 0)
            ' Added only after a file finishes, so during the next copy _totalBytesCopied holds
            ' the bytes of every completed file and the callback adds the in-flight part on top.
            _totalBytesCopied += file.Length
        Next
        For Each subfolder As System.IO.DirectoryInfo In folder.GetDirectories()
            CopyFiles(subfolder, rootfolder, destinationFolder & "\" & subfolder.Name)
        Next
    End Sub
    ''' <summary>
    ''' CopyFileEx progress callback; the overall percentage is bytes already finished plus bytes of
    ''' the current file, divided by the tree total. Example: total 1000, finished 400, current file
    ''' at 100 gives (500/1000)*100 = 50. The function returns the default Integer 0, which
    ''' CopyFileEx reads as a request to continue the copy.
    ''' </summary>
    Private Function CopyFolderProgress(ByVal totalFileSize As Long, ByVal totalBytesTransferred As Long, ByVal streamSize As Long, ByVal streamBytesTransferred As Long, ByVal dwStreamNumber As Integer, ByVal dwCallbackReason As Integer, ByVal hSourceFile As Integer, ByVal hDestinationFile As Integer, ByVal lpData As Integer) As Integer
        ProgressBar1.Value = Convert.ToInt32(((_totalBytesCopied + totalBytesTransferred) / _totalFileSize) * 100)
        ' The copy runs on the UI thread, so pumping messages here is what lets the progress bar
        ' repaint during the copy.
        System.Windows.Forms.Application.DoEvents()
    End Function
    ''' <summary>
    ''' Adds up the length of every file in the tree into _totalFileSize. It adds to the field
    ''' rather than resetting it, so the caller must zero the field before a fresh total.
    ''' </summary>
    Private Sub GetTotalFileSize(ByVal folder As System.IO.DirectoryInfo)
        For Each file As System.IO.FileInfo In folder.GetFiles()
            _totalFileSize += file.Length
        Next
        For Each subfolder As System.IO.DirectoryInfo In folder.GetDirectories()
            GetTotalFileSize(subfolder)
        Next
    End Sub
    ''' <summary>
    ''' Writes the options tab back to My.Settings: four default-view checkboxes, the registry
    ''' editor choice, the alternate credentials and the psexec path. It then saves, reloads and
    ''' calls LoadSettings so the form reflects exactly what was stored.
    ''' </summary>
    Private Sub Save_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Save_Button.Click
        If defHW.Checked = True Then
            My.Settings.hw = True
        Else
            My.Settings.hw = False
        End If
        If defNW.Checked = True Then
            My.Settings.nw = True
        Else
            My.Settings.nw = False
        End If
        If defSV.Checked = True Then
            My.Settings.sv = True
        Else
            My.Settings.sv = False
        End If
        If defPR.Checked = True Then
            My.Settings.pr = True
        Else
            My.Settings.pr = False
        End If
        If (RadioButton_remreg.Checked) Then
            My.Settings.registreditor = "remoteregistryeditor"
        Else
            My.Settings.registreditor = "regedit"
        End If
        ' OpenSubKey does not create the key, so Software\Zalrorio must already exist under HKCU.
        ' Both alternate credentials are stored encrypted as strings.
        Registry.CurrentUser.OpenSubKey("Software\Zalrorio", True).SetValue("Alt1", EncryptText.Encrypt(SettingAltUser.Text), RegistryValueKind.String)
        Registry.CurrentUser.OpenSubKey("Software\Zalrorio", True).SetValue("Alt2", EncryptText.Encrypt(SettingAltPass.Text), RegistryValueKind.String)

        ' InStr returns a position, and any non-zero position converts to True. For example
        ' "C:\Tools\PsExec.exe" lowercases to a match at a position above 0, so it passes as long
        ' as the file exists. Otherwise both the setting and the textbox are blanked.
        If System.IO.File.Exists(psexecpath.Text) And InStr(LCase(psexecpath.Text), "psexec.exe") Then
            My.Settings.psexecpath = psexecpath.Text
        Else
            My.Settings.psexecpath = ""
            psexecpath.Text = ""
        End If


        My.Settings.Save()
        My.Settings.Reload()
        LoadSettings()
    End Sub
    Private Sub downloadpsexec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles downloadpsexec.Click
        Dim psURL As String = "https://live.sysinternals.com/tools/psexec.exe"
        ' The Or adds TLS 1.2 to whatever protocols are already allowed instead of replacing them,
        ' which the HTTPS download needs.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        ' The target is the files subfolder of the install directory, the same folder the browse
        ' dialog opens in and the one downloaderror tells the user to use.
        Dim psFILE As String = My.Application.Info.DirectoryPath & "\files\psexec.exe"
        Try
            ' Empty user and password, progress UI shown, 100 ms connection timeout, and an
            ' existing file is overwritten.
            My.Computer.Network.DownloadFile(psURL, psFILE, "", "", True, 100, True)
        Catch ex As System.Net.WebException
            ' On a web failure the same address is opened with the default handler so the user can
            ' fetch the file by hand. Exceptions other than WebException are not caught here.
            Process.Start(psURL)
        End Try
    End Sub
    ''' <summary>
    ''' The filter accepts any .exe, so the name check below is what rejects other programs. A match
    ''' is stored in My.Settings straight away but is only written to disk when Save is pressed.
    ''' </summary>
    Private Sub psexecbrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles psexecbrowse.Click
        Dim ofile As New OpenFileDialog
        ofile.InitialDirectory = My.Application.Info.DirectoryPath & "\files"
        ofile.Filter = "psexec.exe|*.exe"
        ofile.Title = "SYNEVEL - psexec location"
        If ofile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            If InStr(LCase(ofile.FileName), "psexec.exe") Then
                psexecpath.Text = ofile.FileName
                My.Settings.psexecpath = psexecpath.Text
            Else
                MsgBox("psexec not found")
                psexecpath.Text = ""
            End If
        End If
    End Sub
    Private Sub downloaderror()
        MsgBox("Unable to download/install the file. You should download PSexec.exe manually and place" & vbCrLf & "in the folder: '" & My.Application.Info.DirectoryPath & "\files'")
    End Sub
    ''' <summary>
    ''' Discards unsaved option edits by reloading settings, then returns to the tab that
    ''' Prefs_Menu_Click recorded in iTabIndex before opening the options tab.
    ''' </summary>
    Private Sub PrefCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrefCancel.Click
        LoadSettings()
        Tabholder1.SelectTab(iTabIndex)
    End Sub
    Private Sub aboutOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aboutOK.Click
        Tabholder1.SelectTab(os)
    End Sub
    ''' <summary>
    ''' Starts the performance monitor helper beside the main window. Under a debugger the path is
    ''' rewritten to the helper project's Debug build output.
    ''' </summary>
    Private Sub PerfMonToolStripButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButton1.Click
        Dim CMCUTIL As String = My.Application.Info.DirectoryPath.ToLower & "\perfmonitor.exe"
        If System.Diagnostics.Debugger.IsAttached Then CMCUTIL = CMCUTIL.Replace("\synevel\bin\perfmonitor.exe", "\perfmonitor\obj\Debug\perfmonitor.exe")

        ' Places the helper at the form's right edge. If its 170-pixel width would overflow the
        ' screen, it goes 173 pixels to the left of the form instead. Example: form at X 1500,
        ' width 400, on a 1920-wide area gives 1900+170 = 2070 > 1920, so xPos becomes 1327.
        Dim xPos As Integer = Me.Location.X + (Me.Width)
        If xPos + 170 > My.Computer.Screen.WorkingArea.Width Then
            xPos = Me.Location.X - 173
        End If

        If System.IO.File.Exists(CMCUTIL) Then
            Dim p1 As New Process
            Dim p1start As New ProcessStartInfo
            p1start.FileName = CMCUTIL
            ' Only a connected computer gets a target; otherwise the helper starts with no
            ' arguments. VB is case-insensitive, so pc and PC are the same member.
            If ConnectionExists Then
                ' /m: is PhysicalMemory divided by 1024^2 (1,048,576) and rounded by CInt, so
                ' 8,589,934,592 becomes 8192.
                p1start.Arguments = "\\" & pc.Name & _
                " /m:" & CInt(PC.PhysicalMemory / 1024 ^ 2) & " /h /t:1 /x:" & xPos & " /y:" & Me.Location.Y
            End If
            p1.StartInfo = p1start
            p1.Start()
        End If


    End Sub
    Private Sub mmcToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mmcToolStripButton.Click
        Me.Refresh()
        MMC_Snap_in("compmgmt")
    End Sub
    ''' <summary>
    ''' Unlike the Event Viewer menu item, this passes computername.Text even when it is empty.
    ''' </summary>
    Private Sub evntToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles evntToolStripButton.Click
        Me.Refresh()
        Dim Proc As New Process()
        Proc.StartInfo.FileName = "eventvwr.exe"
        Proc.StartInfo.Arguments = computername.Text
        Proc.Start()
    End Sub
    Private Sub usrsToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles usrsToolStripButton.Click
        Me.Refresh()
        MMC_Snap_in("lusrmgr")
    End Sub
    ''' <summary>
    ''' Opens either the bundled remote registry helper or the regular editor, depending on the
    ''' options-tab radio button saved with Save_Button.
    ''' </summary>
    Private Sub regToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles regToolStripButton.Click
        Me.Refresh()
        Panel2.Text = "opening remote registry..."
        ' Dropping TopMost keeps this form from covering the editor window that is about to open.
        Me.TopMost = False
        If (RadioButton_remreg.Checked) Then
            Dim DAREG As String = My.Application.Info.DirectoryPath.ToLower & "\remreg.exe"
            ' Under a debugger the path is redirected to the helper project's debug output, as
            ' with the performance monitor.
            If System.Diagnostics.Debugger.IsAttached Then DAREG = DAREG.Replace("synevel\bin\remreg.exe", "remoteregedit\obj\debug\remreg.exe")
            If System.IO.File.Exists(DAREG) Then
                Dim p1 As New Process
                Dim p1start As New ProcessStartInfo
                p1start.FileName = DAREG
                If ConnectionExists Then p1start.Arguments = pc.Name
                p1.StartInfo = p1start
                p1.Start()
            Else
                MsgBox("File not found")
            End If
        Else
            WinRegEdit()
        End If
        ' Process.Start does not wait, so the status returns to ready as soon as the editor is
        ' launched.
        Panel2.Text = "ready"

    End Sub
    ''' <summary>
    ''' A configured psexec path gives a remote command prompt. Telnet is the fallback only when
    ''' psexecfile is empty.
    ''' </summary>
    Private Sub cmdToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdToolStripButton.Click
        Me.Refresh()
        If Not psexecfile = "" Then
            synevelPSEXEC("cmd", AppWinStyle.NormalFocus, False, "C")
            Exit Sub
        End If
        Telnet()
    End Sub
    ''' <summary>
    ''' When connected, the cached TSEnabled flag decides whether to offer enabling Remote Desktop
    ''' first. When not connected, it tries pc.Name and falls back to the trimmed computer box only
    ''' if that attempt throws.
    ''' </summary>
    Private Sub rdpToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdpToolStripButton.Click
        Me.Refresh()
        If ConnectionExists Then
            If PC.TSEnabled Then
                LaunchRDP(pc.Name, False)
            Else
                If MsgBox("Remote Desktop is not enabled on " & pc.Name & vbCrLf & vbCrLf & "would you like to enable it?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Enable Remote Desktop?") = MsgBoxResult.Yes Then
                    EnableTS(True)
                    ' Waits 1.5 seconds after the enable request so the TSEnabled re-query sees
                    ' the change.
                    System.Threading.Thread.Sleep(1500)
                    If TSEnabled(pc.Name) Then
                        If MsgBox("RDP has been enabled on " & pc.Name & "." & vbCr & "It will not be accessible until" & vbCr & pc.Name & " has restarted." & vbCr & vbCr & "Would you like to try anyway?", MsgBoxStyle.YesNo, "TS Enabled") = MsgBoxResult.Yes Then
                            LaunchRDP(pc.Name, False)
                        End If
                    Else
                        MsgBox("Could not enable Remote Desktop")
                        Exit Sub
                    End If
                End If
            End If
        Else
            Try
                LaunchRDP(pc.Name, False)
            Catch ex As Exception
                If Not Trim(computername.Text) = "" Then LaunchRDP(Trim(computername.Text), False)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The VNC service check runs on a BackgroundWorker so the query does not freeze the form.
    ''' Because the worker is started from the UI thread, the completed handler runs back on it and
    ''' can show the dialog.
    ''' </summary>
    Private Sub vncToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles vncToolStripButton.Click
        Me.Refresh()
        Dim bGetVNC As New System.ComponentModel.BackgroundWorker
        AddHandler bGetVNC.DoWork, AddressOf CheckForVNC
        AddHandler bGetVNC.RunWorkerCompleted, AddressOf VNCWorkerCompleted
        bGetVNC.RunWorkerAsync()
    End Sub
    Private Sub CheckForVNC(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        PC.ExistingVNC = IsServiceRunning("WinVNC")
    End Sub
    Private Sub VNCWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim myVNCDialog As New VNCDialog
        ' Index 2 is the third combo entry. It is removed when no running VNC service was found,
        ' which shifts any later entries up by one.
        If Not PC.ExistingVNC Then myVNCDialog.vncCombo.Items.RemoveAt(2)
        If ConnectionExists Then
            myVNCDialog.IsWMIConnected = True
        Else
            myVNCDialog.IsWMIConnected = False
        End If
        ' A blank user or the administrator account is treated as nobody logged on.
        If String.IsNullOrEmpty(PC.CurrentUser) OrElse PC.CurrentUser.ToLower = "administrator" Then
            myVNCDialog.IsLoggedOn = False
        Else
            myVNCDialog.IsLoggedOn = True
        End If
        myVNCDialog.ShowDialog()
        If myVNCDialog.DialogResult = System.Windows.Forms.DialogResult.OK Then
            ' Choices are matched by their exact combo text, so renaming an item in VNCDialog
            ' stops its branch from running.
            If myVNCDialog.vncCombo.Text = "Connect to existing VNC server" Then
                RunVNC(pc.Name, False, True)
            ElseIf myVNCDialog.vncCombo.Text = "Install VNC and connect" Then
                Try
                    ' The install runs on its own thread so the form stays responsive.
                    ' VNC_INSTALL_RUNNING is what the clear and exit handlers check for.
                    Dim vncInstaller As New Thread(AddressOf RunVNC_install)
                    vncInstaller.Start()
                Catch ex As Exception
                End Try
            ElseIf myVNCDialog.vncCombo.Text = "Install VNC and connect (No user prompt)" Then
                Try
                    Dim vncInstaller As New Thread(AddressOf RunVNC_install_noQuery)
                    vncInstaller.Start()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    Private Sub button_clock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_clock.Click
        Dim TimeDialog As New time()
        With TimeDialog
            .txt_computername.Text = pc.Name
            .lbl_localtime.Text = DateTime.Now
            ' Remote time is estimated as local now plus the stored offset. An offset of -90 shows
            ' a clock 1.5 minutes behind.
            .txt_RemoteTime.Text = (DateTime.Now.AddSeconds(pc.TimeOffsetSecs))
            .ShowDialog()
        End With

    End Sub
    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        ' While a VNC install runs, the user is warned each time, but only the first click is
        ' blocked: count 0 becomes 1 and the handler exits, then 2 lets it through. The counter is
        ' shared with ButtonExit and is not reset here.
        If VNC_INSTALL_RUNNING Then
            VNC_Warning()
            vnc_warning_count += 1
            If vnc_warning_count < 2 Then Exit Sub
        End If
        ClearBoxes()
        ' Not binds looser than =, so this tests that the alternate user name contains a
        ' backslash. A prefix that equals the computer being cleared is stripped, so "PC01\admin"
        ' with pc.Name "pc01" becomes "admin".
        If AltUserCheckBox.Checked And Not InStr(altusername_TextBox.Text, "\") = False Then
            Dim AltUserName As String = Mid(altusername_TextBox.Text, 1, InStr(altusername_TextBox.Text, "\") - 1)
            If Trim(UCase(AltUserName)) = UCase(pc.Name) Then
                altusername_TextBox.Text = Mid(altusername_TextBox.Text, InStr(altusername_TextBox.Text, "\") + 1)
            End If
        End If

        computername.Text = ""
    End Sub
    ''' <summary>
    ''' Exit follows the same warn-then-allow rule as Clear before calling SYNEVEL_CLOSE.
    ''' </summary>
    Private Sub ButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExit.Click
        If VNC_INSTALL_RUNNING Then
            VNC_Warning()
            vnc_warning_count += 1
            If vnc_warning_count < 2 Then Exit Sub
        End If
        SYNEVEL_CLOSE()
    End Sub
    ''' <summary>
    ''' The form's own close also calls SYNEVEL_CLOSE, so closing by the window button skips the VNC
    ''' warning.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        SYNEVEL_CLOSE()
    End Sub
    Private Sub ExitToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        SYNEVEL_CLOSE()
    End Sub
    Private Sub ButtonExit_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonExit.MouseEnter
        ButtonExit.BackColor = SystemColors.ActiveCaption
    End Sub
    Private Sub ButtonExit_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonExit.MouseLeave
        ButtonExit.BackColor = SystemColors.InactiveCaption
    End Sub
    Private Sub ButtonClear_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonClear.MouseEnter
        ButtonClear.BackColor = SystemColors.ActiveCaption
    End Sub
    Private Sub ButtonClear_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonClear.MouseLeave
        ButtonClear.BackColor = SystemColors.InactiveCaption
    End Sub
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Tabholder1.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Starts a separate copy of the program from the install directory. This instance keeps
    ''' running.
    ''' </summary>
    Private Sub NewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NewToolStripMenuItem.Click
        Me.Refresh()
        System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\synevel.exe")
    End Sub
    ''' <summary>
    ''' Unlike the Clear button, this blocks every time an install is running and does not count
    ''' warnings. Otherwise it repeats the Clear button's steps.
    ''' </summary>
    Private Sub ClearToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearToolStripMenuItem.Click
        If VNC_INSTALL_RUNNING Then
            VNC_Warning()
            Exit Sub
        End If
        ClearBoxes()

        If AltUserCheckBox.Checked And Not InStr(altusername_TextBox.Text, "\") = False Then
            Dim AltUserName As String = Mid(altusername_TextBox.Text, 1, InStr(altusername_TextBox.Text, "\") - 1)
            If Trim(UCase(AltUserName)) = UCase(pc.Name) Then
                altusername_TextBox.Text = Mid(altusername_TextBox.Text, InStr(altusername_TextBox.Text, "\") + 1)
            End If
        End If


        computername.Text = ""

    End Sub
    ''' <summary>
    ''' Suggests the computer name as the file name and writes a fresh file.
    ''' </summary>
    Private Sub SaveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveToolStripMenuItem.Click
        Me.Refresh()
        SaveFileDialog1.FileName = pc.Name.ToString()
        ' Append turns the overwrite warning off on this shared dialog; Save needs it back.
        SaveFileDialog1.OverwritePrompt = True
        If SaveFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If (SaveFileDialog1.FileName = "") Then Exit Sub
        OutputToFile(SaveFileDialog1.FileName, False)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Reuses the shared dialog without setting FileName, so the last chosen name is offered again.
    ''' The report is appended to the end of that file.
    ''' </summary>
    Private Sub AppendToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AppendToolStripMenuItem.Click
        Me.Refresh()
        SaveFileDialog1.OverwritePrompt = False
        If SaveFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If SaveFileDialog1.FileName = "" Then Exit Sub
        OutputToFile(SaveFileDialog1.FileName, True)
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Writes a tab-separated text report of what the form currently shows. Each section is written
    ''' only when its two key fields are non-empty, so a partly loaded computer gives a partial
    ''' report.
    ''' </summary>
    Private Sub OutputToFile(ByVal filename As String, ByVal bAppend As Boolean)
        Me.Refresh()
        Dim oSW As New System.IO.StreamWriter(filename, bAppend)
        oSW.WriteLine("==========================================================")
        oSW.WriteLine("Computer:" & vbTab & computername.Text)
        oSW.WriteLine(Now)
        oSW.WriteLine("==========================================================")

        If Not (Label_Name.Text = "") And Not (Label_OS.Text = "") Then
            oSW.WriteLine()
            oSW.WriteLine("---------   Operating System   ------------")
            oSW.WriteLine()
            oSW.WriteLine("Resolved name" & vbTab & Label_Name.Text)
            oSW.WriteLine("Resolved IP Address" & vbTab & Label_IP.Text)
            oSW.WriteLine("Operating System" & vbTab & Label_OS.Text)
            oSW.WriteLine("Service Pack" & vbTab & Label_SP.Text)
            oSW.WriteLine("Version" & vbTab & Label_Ver.Text)
            oSW.WriteLine("IE Version" & vbTab & ie.Text)
            oSW.WriteLine("Last Boot Time" & vbTab & Label_Boot.Text)
            oSW.WriteLine("Logged on user" & vbTab & Label_User.Text)
        End If

        If Not (makemodel.Text = "") And Not (chassis.Text = "") Then
            oSW.WriteLine()
            oSW.WriteLine("--------------   Hardware   ---------------")
            oSW.WriteLine()
            oSW.WriteLine("Make/Model" & vbTab & makemodel.Text)
            oSW.WriteLine("Form Factor" & vbTab & chassis.Text)
            oSW.WriteLine("Serial Number" & vbTab & SNoBox.Text)
            oSW.WriteLine("RAM" & vbTab & RAMBox.Text)
            oSW.WriteLine("CPU" & vbTab & cpuBox.Text)
            oSW.WriteLine("Fixed Disks:")
            Dim FDCount As Integer
            ' Each disk line is the combo item's own text, one per line, in combo order.
            For FDCount = 0 To hdCombo.Items.Count - 1
                oSW.WriteLine(hdCombo.Items(FDCount))
            Next
        End If

        If Not (hostname.Text = "") And Not (ipaddress.Text = "") Then
            oSW.WriteLine()
            oSW.WriteLine("--------------    Network   ----------------")
            oSW.WriteLine()
            oSW.WriteLine("DNS Hostname" & vbTab & hostname.Text)
            oSW.WriteLine(domainlabel.Text & vbTab & domain.Text)
            oSW.WriteLine("MAC Address" & vbTab & macaddress.Text)
            oSW.WriteLine("IP Address" & vbTab & ipaddress.Text)
            oSW.WriteLine("Subnet Mask" & vbTab & subnet.Text)
            oSW.WriteLine("Default Gateway" & vbTab & gateway.Text)
            oSW.WriteLine("DNS Servers" & vbTab & dnsservers.Text)
            oSW.WriteLine("Primary DNS Suffix" & vbTab & suffix.Text)

            oSW.WriteLine("DNS suffix search order:")
            Dim SFXCount As Integer
            For SFXCount = 0 To sfxlist.Items.Count - 1
                oSW.WriteLine(vbTab & sfxlist.Items(SFXCount))
            Next
        End If
        Dim lvItem As ListViewItem
        If swListView.Items.Count > 0 Then
            oSW.WriteLine()
            oSW.WriteLine("-------------- Software ----------------")
            oSW.WriteLine("Software " & vbTab & "Version" & vbTab & "Publisher")
            oSW.WriteLine()
            For Each lvItem In swListView.Items
                ' Expects at least three subitems (name, version, publisher) on every software
                ' row.
                oSW.WriteLine(lvItem.SubItems(0).Text & vbTab & lvItem.SubItems(1).Text & vbTab & lvItem.SubItems(2).Text)
            Next
        End If
        oSW.WriteLine("")
        oSW.Close()
    End Sub
    ''' <summary>
    ''' Records the current tab in iTabIndex so PrefCancel_Click can return to it.
    ''' </summary>
    Private Sub Prefs_Menu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Prefs_Menu.Click
        iTabIndex = Tabholder1.SelectedIndex
        Tabholder1.SelectTab(options)

    End Sub
    ''' <summary>
    ''' Reads the item's Checked state after the click toggled it and applies it to TopMost and to
    ''' the stored flag.
    ''' </summary>
    Private Sub AlwaysOnTopToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AlwaysOnTopToolStripMenuItem.Click
        If AlwaysOnTopToolStripMenuItem.Checked Then
            Me.TopMost = True
            ' SaveSetting writes under HKCU\Software\VB and VBA Program Settings\SYNEVEL\defaults as
            ' "1" or "0".
            SaveSetting("SYNEVEL", "defaults", "top", "1")
        Else
            Me.TopMost = False
            SaveSetting("SYNEVEL", "defaults", "top", "0")
        End If

    End Sub
    Private Sub ToolbarEnabled_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolbarEnabled.Click
        If ToolbarEnabled.Checked = True Then
            ToolStrip1.Enabled = True
        Else
            ToolStrip1.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Clears both the dropdown list and the autocomplete source, so typed names stop being
    ''' suggested too.
    ''' </summary>
    Private Sub ClearHistoryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearHistoryToolStripMenuItem.Click
        Me.Refresh()
        computername.Items.Clear()
        computername.AutoCompleteCustomSource.Clear()
    End Sub
    Private Sub RemoteAssistanceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoteAssistanceToolStripMenuItem.Click
        Me.Refresh()
        StartRemoteAssistance(pc.Name)
    End Sub
    ''' <summary>
    ''' The two RDP menu items use the raw computer box text rather than pc.Name. The True flag
    ''' selects the console session.
    ''' </summary>
    Private Sub RemoteDesktopConnectionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RemoteDesktopConnectionToolStripMenuItem.Click
        Me.Refresh()
        LaunchRDP(computername.Text, False)
    End Sub

    Private Sub RDPConsoleToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RDPConsoleToolStripMenuItem.Click
        Me.Refresh()
        LaunchRDP(computername.Text, True)

    End Sub
    ''' <summary>
    ''' Checks first so an already-enabled computer is left alone. After EnableTS it re-queries, and
    ''' a log entry is written only if the change is confirmed. Unlike the toolbar path, it does not
    ''' wait before the re-check.
    ''' </summary>
    Private Sub EnableRDPToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EnableRDPToolStripMenuItem.Click
        Me.Refresh()
        If TSEnabled(pc.Name) Then
            MsgBox("RDP is already enabled.")
            Exit Sub
        End If
        EnableTS(True)
        If TSEnabled(pc.Name) Then
            WriteLog(pc.Name & " - RDP Enabled")
        Else
            MsgBox("Could not enable Remote Desktop")
        End If
    End Sub
    ''' <summary>
    ''' Mirror of enabling: it exits if RDP is already off, and logs only when the re-check shows it
    ''' disabled.
    ''' </summary>
    Private Sub DisableRDPToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DisableRDPToolStripMenuItem.Click
        Me.Refresh()
        If Not TSEnabled(pc.Name) Then
            MsgBox("RDP is already disabled.")
            Exit Sub
        End If
        EnableTS(False)
        If Not TSEnabled(pc.Name) Then
            WriteLog(pc.Name & " - RDP Disabled")
        Else
            MsgBox("Could not Disable Remote Desktop")
        End If
    End Sub
    Private Sub ConnectOnlyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConnectOnlyToolStripMenuItem.Click
        Me.Refresh()
        RunVNC(pc.Name, False, True)
    End Sub
    Private Sub InstallAndConnectToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles InstallAndConnectToolStripMenuItem.Click
        Me.Refresh()
        Try
            Dim vncInstaller As New Thread(AddressOf RunVNC_install)
            vncInstaller.Start()
        Catch ex As Exception
        End Try

    End Sub
    Private Sub InstallAndConnectNoUserPromptToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles InstallAndConnectNoUserPromptToolStripMenuItem.Click
        Me.Refresh()
        Try
            Dim vncInstaller As New Thread(AddressOf RunVNC_install_noQuery)
            vncInstaller.Start()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ComputerManagementToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ComputerManagementToolStripMenuItem.Click
        Me.Refresh()
        MMC_Snap_in("compmgmt")
    End Sub
    Private Sub EventViewerToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EventViewerToolStripMenuItem.Click
        Me.Refresh()
        Dim Proc As New Process()
        Proc.StartInfo.FileName = "eventvwr.exe"
        If Not String.IsNullOrEmpty(computername.Text) Then Proc.StartInfo.Arguments = computername.Text
        Proc.Start()
    End Sub
    Private Sub LocalUsersAndGroupsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LocalUsersAndGroupsToolStripMenuItem.Click
        Me.Refresh()
        MMC_Snap_in("lusrmgr")
    End Sub
    Private Sub ServicesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ServicesToolStripMenuItem.Click
        Me.Refresh()
        MMC_Snap_in("services")
    End Sub
    Private Sub SharedFoldersToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SharedFoldersToolStripMenuItem.Click
        Me.Refresh()
        MMC_Snap_in("fsmgmt")
    End Sub
    Private Sub RSOPReportToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RSOPReportToolStripMenuItem.Click
        Me.Refresh()
        Launch_GPMRSOP()
    End Sub
    Private Sub MSinfoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MSinfoToolStripMenuItem.Click
        Me.Refresh()
        ' Reads the System Information path from the local machine's registry. The "" default
        ' makes File.Exists fail, so a missing value silently launches nothing.
        Dim MSinfoPath As String = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Shared Tools\MSINFO").GetValue("Path", "")
        If System.IO.File.Exists(MSinfoPath) Then
            Dim p As New Process
            p.StartInfo.FileName = MSinfoPath
            p.StartInfo.Arguments = "/computer " & pc.Name
            p.Start()
        End If
    End Sub
    ''' <summary>
    ''' These four items differ only in the Win32ShutdownFlag passed to RebootPC, from a plain
    ''' shutdown to a forced log-off.
    ''' </summary>
    Private Sub TurnOffToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TurnOffToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.Shutdown)
    End Sub
    Private Sub RestartToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RestartToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.Reboot)
    End Sub
    Private Sub LogOffMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LogOffMenu.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.Logoff)
    End Sub
    Private Sub ForceLogoffToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ForceLogoffToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.ForceLogOff)
    End Sub

End Class
