Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Fields "
    Private swDataTable As New DataTable
    Private swGrid_Name As String
    Private swGrid_version As String
    Private swGrid_Pub As String
    Private swGrid_Date As String
    Private swGrid_Location As String
    Private swGrid_Uninst As String = ""
    Private swGrid_UninstSilent As String
    Private swGrid_URL As String
    Private TraceLog As System.IO.StreamWriter
    Private LogFilePath As String
    Private BackgroundWorker_HW As New System.ComponentModel.BackgroundWorker
    Private psexecfile As String = String.Empty
    Private FolderToOpen As String
    Private VNC_INSTALL_RUNNING As Boolean
    Private vnc_warning_count As Integer
    Private _totalFileSize As Long
    Private _totalBytesCopied As Long
    Private _copyProgressRoutine As CopyProgressRoutine = AddressOf CopyFolderProgress

    Private Declare Auto Function CopyFileEx Lib "kernel32.dll" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal lpProgressRoutine As CopyProgressRoutine, ByVal lpData As Integer, ByVal pbCancel As Integer, ByVal dwCopyFlags As Integer) As Integer
#End Region

#Region " Start and connection "
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Registry.CurrentUser.OpenSubKey("Software\Zalrorio") Is Nothing Then Registry.CurrentUser.CreateSubKey("Software\Zalrorio")
        synevelUser = New synevelUser
        wmi = New wmiConnection
        LogFilePath = My.Application.Info.DirectoryPath & "\synevel.log"
        ListView_SelectedItem_Colour = Color.SteelBlue
        version.Text = "SYNEVEL version " & My.Application.Info.Version.ToString
        If GetSetting("SYNEVEL", "defaults", "top", "0") = "1" Then
            AlwaysOnTopToolStripMenuItem.Checked = True
            TopMost = True
        End If
        LoadSettings()
        LoadHistory()
        ClearBoxes()
    End Sub

    Private Sub Ping_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Ping.Click
        Dim name As String = Trim(computername.Text)
        Label_IP.Text = ""
        Cursor = Cursors.WaitCursor
        If Answers(name) Then
            Panel2.Text = name & " answers"
        Else
            Panel2.Text = "no reply from " & name
        End If
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' TryPing lets every error but PingException through; any of them means no answer here.
    ''' </summary>
    Private Function Answers(ByVal name As String) As Boolean
        Try
            Return PingClass.TryPing(name)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub GO_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GO_Button.Click
        Dim name As String = Trim(computername.Text)
        If name = "" Then
            MsgBox("Please enter a computer name", MsgBoxStyle.Exclamation, "SYNEVEL")
            Exit Sub
        End If
        If ConnectionExists Then ClearBoxes()
        GO_Button.Enabled = False
        Cursor = Cursors.WaitCursor
        Panel2.Text = "pinging " & name & "..."
        Refresh()
        If Not Answers(name) Then
            ConnectFailed(name & " does not answer")
            Exit Sub
        End If
        PC = New pc(name)
        PC.IPAddress = Label_IP.Text
        If AltUserCheckBox.Checked Then
            ' A bare user name is an account of the computer itself.
            If InStr(altusername_TextBox.Text, "\") = 0 Then altusername_TextBox.Text = name & "\" & altusername_TextBox.Text
            sAltUsername = altusername_TextBox.Text
            sAltDomain = sAltUsername.Split("\"c)(0)
            sAltDomainUser = sAltUsername.Split("\"c)(1)
            sAltPassword = SettingAltPass.Text
        Else
            sAltUsername = Nothing
            sAltPassword = Nothing
        End If
        Panel2.Text = "connecting to " & name & "..."
        Refresh()
        If Not wmi.WMIConnect(name, sAltUsername, sAltPassword) Then
            ConnectFailed("unable to connect to " & name & " through WMI")
            Exit Sub
        End If
        ConnectionExists = True
        FormCleared = False
        bLostConnection = False
        GetOS()
        If Not ConnectionExists Then Cursor = Cursors.Default : Exit Sub
        UserProxy()
        getIE()
        IsScreenSaverRunning()
        Panel2.Text = "ready"
        refreshShares()
        If Not ConnectionExists Then Cursor = Cursors.Default : Exit Sub
        ShowOS()
        EnableButtons()
        AddToHistory(name)
        SaveHistory()
        WriteLog(name & " - connected")
        GO_Button.Enabled = True
        Cursor = Cursors.Default
        If My.Settings.hw Then RefreshHardware()
        If My.Settings.nw Then WMINetwork()
        If My.Settings.sv Then RefreshServices()
        If My.Settings.pr Then RefreshProcesses()
    End Sub

    Private Sub ConnectFailed(ByVal reason As String)
        Cursor = Cursors.Default
        GO_Button.Enabled = True
        Panel2.Text = "ready"
        WriteLog(reason)
        MsgBox(reason, MsgBoxStyle.Exclamation, "SYNEVEL")
    End Sub

    Private Sub ShowOS()
        Label_Name.Text = PC.Hostname
        Label_OS.Text = PC.OperatingSystem
        Label_SP.Text = PC.ServicePack
        Label_Ver.Text = PC.OSVersion
        Label_Boot.Text = PC.LastBootTime
        ie.Text = PC.IEVersion
        If PC.CurrentUser = "" Then
            Label_User.Text = "no one is logged on"
        Else
            Label_User.Text = PC.CurrentUserDomain & "\" & PC.CurrentUser
        End If
        If PC.ScreenSaverActive Then Label_User.BackColor = Color.LightGray
        If PC.CurrentUsers.Count > 1 Then
            For Each user As String In PC.CurrentUsers
                comboUsers.Items.Add(user)
            Next
            comboUsers.SelectedIndex = 0
            comboUsers.BackColor = Label_User.BackColor
            comboUsers.Visible = True
        End If
        oldname.Text = PC.Hostname
        domainroleLabel.Text = New String() {"Standalone Workstation", "Member Workstation", "Standalone Server", "Member Server", "Backup Domain Controller", "Primary Domain Controller"}(PC.DomainRole)
        _to.Text = PC.CurrentUser
        adbutton.Enabled = PC.CurrentUser <> ""
        LockMenu.Enabled = True
        LogOffMenu.Enabled = True
        EnableRDPToolStripMenuItem.Enabled = True
    End Sub
#End Region

#Region " Settings "
    Private Sub LoadSettings()
        defHW.Checked = My.Settings.hw
        defNW.Checked = My.Settings.nw
        defSV.Checked = My.Settings.sv
        defPR.Checked = My.Settings.pr
        RadioButton_remreg.Checked = (My.Settings.registreditor = "remoteregistryeditor")
        RadioButton_regedit.Checked = Not RadioButton_remreg.Checked
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Zalrorio")
        SettingAltUser.Text = EncryptText.Decrypt(CStr(key.GetValue("Alt1", "")))
        SettingAltPass.Text = EncryptText.Decrypt(CStr(key.GetValue("Alt2", "")))
        If altusername_TextBox.Text = "" Then altusername_TextBox.Text = SettingAltUser.Text
        psexecpath.Text = My.Settings.psexecpath
        psexecfile = My.Settings.psexecpath
    End Sub
#End Region

#Region " Remote execution "
    ''' <summary>
    ''' Starts a command on the computer through Win32_Process.Create and gives its process id, or
    ''' 0. An interactive command runs as an interactive scheduled job and gives the job id.
    ''' </summary>
    Protected Friend Function RemoteExec(ByVal computer As String, ByVal command As String, ByVal interactive As Boolean) As Integer
        If interactive Then Return ScheduleJob(computer, command, True, "now")
        Try
            Dim processClass As New ManagementClass(wmiConnection.wmiScope, New ManagementPath("Win32_Process"), Nothing)
            Dim inParams As ManagementBaseObject = processClass.GetMethodParameters("Create")
            inParams("CommandLine") = command
            Dim outParams As ManagementBaseObject = processClass.InvokeMethod("Create", inParams, Nothing)
            If CInt(outParams("ReturnValue")) <> 0 Then Return 0
            Return CInt(outParams("ProcessId"))
        Catch ex As Exception
            WriteLog(computer & " - remote execution failed: " & command & " - " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Creates a Win32_ScheduledJob and gives its id, or 0. time is "now" (the next minute of the
    ''' computer's clock) or "H:mm" in UTC.
    ''' </summary>
    Protected Friend Function ScheduleJob(ByVal computer As String, ByVal command As String, ByVal interactive As Boolean, ByVal time As String) As Integer
        Try
            Dim startTime As String
            If time = "now" Then
                startTime = ScheduleLocalTime(computer)
                If startTime Is Nothing Then Return 0
            Else
                Dim parts As String() = time.Split(":"c)
                startTime = "********" & CInt(parts(0)).ToString("00") & CInt(parts(1)).ToString("00") & "00.000000-000"
            End If
            Dim jobClass As New ManagementClass(wmiConnection.wmiScope, New ManagementPath("Win32_ScheduledJob"), Nothing)
            Dim inParams As ManagementBaseObject = jobClass.GetMethodParameters("Create")
            inParams("Command") = command
            inParams("StartTime") = startTime
            inParams("InteractWithDesktop") = interactive
            inParams("RunRepeatedly") = False
            Dim outParams As ManagementBaseObject = jobClass.InvokeMethod("Create", inParams, Nothing)
            If CInt(outParams("ReturnValue")) <> 0 Then Return 0
            WriteLog(computer & " - scheduled job " & CStr(outParams("JobId")) & ": " & command)
            Return CInt(outParams("JobId"))
        Catch ex As Exception
            WriteLog(computer & " - scheduling failed: " & command & " - " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs a command on the computer; a nonzero interactive runs it as an interactive job, and
    ''' waitSeconds waits that long at most for the process to end.
    ''' </summary>
    Private Sub Execute(ByVal command As String, ByVal computer As String, ByVal interactive As Integer, ByVal waitSeconds As Integer)
        Dim id As Integer = RemoteExec(computer, command, interactive <> 0)
        Panel2.Text = If(id = 0, "execute failed: " & command, "started " & command & " [" & id & "]")
        If interactive <> 0 Then Exit Sub
        For i As Integer = 1 To waitSeconds
            If id = 0 OrElse Not IsProcessRunning(id) Then Exit For
            System.Threading.Thread.Sleep(1000)
        Next
    End Sub

    ''' <summary>
    ''' psexec \\computer with the arguments, run from the given drive's root, under the
    ''' alternative credentials when they are in use.
    ''' </summary>
    Private Sub synevelPSEXEC(ByVal arguments As String, ByVal style As AppWinStyle, ByVal wait As Boolean, ByVal workdrive As String)
        Dim credentials As String = String.Empty
        If AltUserCheckBox.Checked Then credentials = " -u """ & sAltUsername & """ -p """ & sAltPassword & """"
        Try
            Shell("""" & psexecfile & """ \\" & PC.Name & credentials & " -w " & workdrive & ":\ " & arguments, style, wait)
        Catch ex As Exception
            WriteLog(PC.Name & " - psexec failed: " & ex.Message)
            Panel2.Text = "unable to run psexec"
        End Try
    End Sub
#End Region

#Region " Programs started for the computer "
    Private Sub Telnet()
        If ConnectionExists Then
            RunTelnet(PC.Name)
        ElseIf Trim(computername.Text) <> "" Then
            RunTelnet(Trim(computername.Text))
        End If
    End Sub

    Private Sub RunTelnet(ByVal computer As String)
        Try
            Shell("telnet " & computer, AppWinStyle.NormalFocus, False)
            WriteLog(computer & " - telnet started")
        Catch ex As Exception
            Panel2.Text = "unable to run telnet"
        End Try
    End Sub

    Private Sub WinRegEdit()
        Try
            Process.Start("regedit.exe")
            WriteLog(PC.Name & " - registry editor started")
        Catch ex As Exception
            Panel2.Text = "unable to run regedit"
        End Try
    End Sub

    Private Function LoggedOnAccount() As String
        If PC.CurrentUser = "" Then Return String.Empty
        Return PC.CurrentUserDomain & "\" & PC.CurrentUser
    End Function

    Private Sub Launch_GPMRSOP()
        Dim args As String = "/RsopMode:Logging /RsopTargetComp:" & PC.Name
        If LoggedOnAccount() <> "" Then args &= " /RsopTargetUser:""" & LoggedOnAccount() & """"
        Try
            Process.Start("rsop.msc", args)
        Catch ex As Exception
            Panel2.Text = "unable to run rsop.msc"
        End Try
    End Sub

    Private Sub Launch_GPResult()
        Dim args As String = "/k gpresult /s " & PC.Name
        If LoggedOnAccount() <> "" Then args &= " /user """ & LoggedOnAccount() & """"
        Try
            Shell("cmd " & args & " /v", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            Panel2.Text = "unable to run gpresult"
        End Try
    End Sub

    Private Sub linkGPResult_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles linkGPResult.LinkClicked
        Launch_GPResult()
    End Sub

    Private Sub RunVNC(ByVal computer As String, ByVal viewOnly As Boolean, ByVal shareSession As Boolean)
        Dim args As String = computer
        If viewOnly Then args &= " -viewonly"
        If shareSession Then args &= " -shared"
        Try
            Shell("""" & My.Application.Info.DirectoryPath & "\files\vncviewer.exe"" " & args, AppWinStyle.NormalFocus, False)
            WriteLog(computer & " - vnc viewer started")
        Catch ex As Exception
            MsgBox("unable to start the vnc viewer: " & ex.Message)
        End Try
    End Sub

    Private Sub RunVNC_install()
        InstallVNC(True)
    End Sub

    Private Sub RunVNC_install_noQuery()
        InstallVNC(False)
    End Sub

    ''' <summary>
    ''' Copies the server from the files folder to the computer's system folder, sets whether the
    ''' user is asked to accept, creates and starts the WinVNC service, then connects.
    ''' </summary>
    Private Sub InstallVNC(ByVal askUser As Boolean)
        VNC_INSTALL_RUNNING = True
        vnc_warning_count = 0
        Dim computer As String = PC.Name
        Try
            Dim target As String = PC.SystemDirectory & "\winvnc.exe"
            System.IO.File.Copy(My.Application.Info.DirectoryPath & "\files\winvnc.exe", "\\" & computer & "\" & Replace(target, ":", "$"), True)
            Dim key As String = "SOFTWARE\ORL\WinVNC3\Default"
            wmi.RegistryCreateKey(computer, RegistryHive.LocalMachine, key)
            wmi.RegistrySetDWORDValue(computer, RegistryHive.LocalMachine, key, "QueryConnect", If(askUser, 1, 0))
            If Not IsServiceRunning("WinVNC") Then
                Dim serviceClass As New ManagementClass(wmiConnection.wmiScope, New ManagementPath("Win32_Service"), Nothing)
                Dim inParams As ManagementBaseObject = serviceClass.GetMethodParameters("Create")
                inParams("Name") = "WinVNC"
                inParams("DisplayName") = "VNC Server"
                inParams("PathName") = target & " -service"
                inParams("ServiceType") = 16
                inParams("ErrorControl") = 1
                inParams("StartMode") = "Automatic"
                inParams("DesktopInteract") = True
                Dim created As Integer = CInt(serviceClass.InvokeMethod("Create", inParams, Nothing)("ReturnValue"))
                If created <> 0 Then Throw New Exception(WMI_SvcReturnCodeDefinition(created))
            End If
            Dim started As Integer = ServiceControl("WinVNC", WMIServiceParameter.StartService)
            If started <> 0 AndAlso started <> 10 Then Throw New Exception(WMI_SvcReturnCodeDefinition(started))
            WriteLog(computer & " - vnc installed")
            RunVNC(computer, False, True)
        Catch ex As Exception
            WriteLog(computer & " - vnc install failed: " & ex.Message)
            MsgBox("VNC install failed: " & ex.Message, MsgBoxStyle.Exclamation, "SYNEVEL - VNC")
        Finally
            VNC_INSTALL_RUNNING = False
        End Try
    End Sub

    Private Sub VNC_Warning()
        MsgBox("VNC is still being installed on " & PC.Name & "." & vbCrLf & "Please wait until it has finished.", MsgBoxStyle.Exclamation, "SYNEVEL - VNC")
    End Sub
#End Region

#Region " Tabs: startup, printers, ad user, gpo "
    Private Sub StartUpCommands()
        ClearStartUp()
        Dim items As ManagementObjectCollection = wmi.wmiQuery("SELECT Caption, Command, Location, User FROM Win32_StartupCommand")
        If items Is Nothing Then
            LostConnection()
            Exit Sub
        End If
        For Each item As ManagementObject In items
            startupList.Items.Add(New ListViewItem(New String() {CStr(item("Caption")), CStr(item("Command")), CStr(item("Location")), CStr(item("User"))}))
        Next
        Panel2.Text = "ready"
    End Sub

    Private Sub startupbutton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles startupbutton.Click
        StartUpCommands()
    End Sub

    Private Sub ClearStartUp()
        startupList.Items.Clear()
    End Sub

    Private Sub ClearPrinters()
        printerGrid.Rows.Clear()
        mappings.Items.Clear()
        addthisprinter.Text = ""
        addthisprinter.Enabled = False
        AddPrinterButton.Enabled = False
        addmappeddrive_letter.Text = ""
        addmappeddrive_path.Text = ""
        addmappeddrive_button.Enabled = False
        deletemappeddrive.Enabled = False
        addptr.Enabled = False
        ptrrefresh.Enabled = False
    End Sub

    Private Sub mappings_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mappings.SelectedIndexChanged
        deletemappeddrive.Enabled = mappings.SelectedItem IsNot Nothing AndAlso mappings.SelectedItem.ToString <> "no mapped drives"
    End Sub

    Private Sub ClearADUser()
        aduserName.Text = ""
        aduserinfo.Text = ""
        admanagement.Visible = False
    End Sub

    Private Sub adbutton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles adbutton.Click
        Tabholder1.SelectTab(aduser)
        If comboUsers.Visible Then
            aduserName.Text = comboUsers.Text.Split("\"c)(1)
        Else
            aduserName.Text = PC.CurrentUser
        End If
        LookupADUser(aduserName.Text)
    End Sub

    Private Sub userupdate_button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles userupdate_button.Click
        If Trim(aduserName.Text) = "" Then aduserName.Text = PC.CurrentUser
        LookupADUser(Trim(aduserName.Text))
    End Sub

    ''' <summary>
    ''' Shows the directory account whose sAMAccountName is the user, from the directory that the
    ''' adpath setting names.
    ''' </summary>
    Private Sub LookupADUser(ByVal user As String)
        aduserinfo.Text = ""
        admanagement.Visible = False
        If user = "" Then Exit Sub
        Cursor = Cursors.WaitCursor
        Try
            Dim searcher As New System.DirectoryServices.DirectorySearcher(New System.DirectoryServices.DirectoryEntry(My.Settings.adpath))
            searcher.Filter = "(&(objectClass=user)(sAMAccountName=" & LdapEscape(user) & "))"
            Dim result As System.DirectoryServices.SearchResult = searcher.FindOne()
            If result Is Nothing Then
                aduserinfo.Text = user & " was not found in the directory"
            Else
                Dim lines As New System.Text.StringBuilder
                For Each attribute As String In New String() {"displayName", "sAMAccountName", "userPrincipalName", "title", "department", "description", "physicalDeliveryOfficeName", "telephoneNumber", "mail", "memberOf"}
                    If result.Properties.Contains(attribute) Then
                        For Each value As Object In result.Properties(attribute)
                            lines.AppendLine(attribute & ": " & CStr(value))
                        Next
                    End If
                Next
                For Each attribute As String In New String() {"lastLogon", "pwdLastSet"}
                    If result.Properties.Contains(attribute) Then lines.AppendLine(attribute & ": " & DateTime.FromFileTime(CLng(result.Properties(attribute)(0))).ToString)
                Next
                If result.Properties.Contains("userAccountControl") Then
                    lines.AppendLine("account: " & If((CInt(result.Properties("userAccountControl")(0)) And 2) <> 0, "disabled", "enabled"))
                End If
                aduserinfo.Text = lines.ToString
                admanagement.Visible = True
            End If
        Catch ex As Exception
            aduserinfo.Text = "directory lookup failed: " & ex.Message
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Escapes the characters that have a meaning in an LDAP filter value (RFC 4515).
    ''' </summary>
    Private Shared Function LdapEscape(ByVal value As String) As String
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
    End Function

    Private Sub ClearGPOTab()
        debuglevelLabel.Text = ""
    End Sub

    ''' <summary>
    ''' GPUpdate is for domain members; the user parts need a logged-on user.
    ''' </summary>
    Private Sub GPO_EnableItems()
        GPUpdateToolStripMenuItem.Enabled = PC.DomainMember
        OnlyComputerToolStripMenuItem.Enabled = PC.DomainMember
        BothComputerAndUserToolStripMenuItem.Enabled = PC.DomainMember AndAlso PC.CurrentUser <> ""
        OnlyUserToolStripMenuItem.Enabled = PC.DomainMember AndAlso PC.CurrentUser <> ""
        linkGPResult.Enabled = PC.CurrentUser <> ""
    End Sub

    ''' <summary>
    ''' The group-policy logging level: UserEnvDebugLevel on version 5, GPSvcDebugLevel later. The
    ''' low word is the level (0 none, 1 normal, 2 verbose); 0x10000 adds the log file.
    ''' </summary>
    Private Sub GetCurrentDebugSetting()
        If Not ConnectionExists Then Exit Sub
        Dim key As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Diagnostics"
        Dim valueName As String = "GPSvcDebugLevel"
        If PC.OSVersionNumeric = 5 Then
            key = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon"
            valueName = "UserEnvDebugLevel"
        End If
        Dim level As Integer = wmi.RegistryGetDWORDValue(PC.Name, RegistryHive.LocalMachine, key, valueName)
        Dim text As String = New String() {"none", "normal", "verbose"}(Math.Min(level And &HFFFF, 2))
        If (level And &H10000) <> 0 Then text &= ", log file"
        debuglevelLabel.Text = valueName & " = 0x" & Hex(level) & " (" & text & ")"
    End Sub
#End Region

#Region " Message, rename, deploy "
    ''' <summary>
    ''' The message becomes a message-box script on the computer, run where the user sees it.
    ''' </summary>
    Private Sub sendmessage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles sendmessage.Click
        If Trim(NetSendTextBox.Text) = "" Then Exit Sub
        Dim script As String = My.Application.Info.DirectoryPath & "\message.vbs"
        Using writer As New System.IO.StreamWriter(script, False)
            writer.WriteLine("MsgBox " & VbsString(NetSendTextBox.Text) & ", 64, " & VbsString(msgboxTitle.Text))
            writer.WriteLine("CreateObject(""Scripting.FileSystemObject"").DeleteFile(""C:\message.vbs"")")
        End Using
        Try
            System.IO.File.Copy(script, "\\" & PC.Name & "\c$\message.vbs", True)
        Catch ex As Exception
            Panel2.Text = "msgbox failed"
            WriteLog(PC.Name & " - message - file copy failed: " & ex.Message)
            Exit Sub
        End Try
        If RemoteExec(PC.Name, "wscript.exe c:\message.vbs", True) = 0 Then
            Panel2.Text = "msgbox failed"
        Else
            Panel2.Text = "message sent to " & _to.Text
            WriteLog(PC.Name & " - message sent to " & _to.Text)
        End If
    End Sub

    ''' <summary>
    ''' A VBScript string literal: quotes doubled, line breaks joined with vbCrLf.
    ''' </summary>
    Private Shared Function VbsString(ByVal text As String) As String
        Return """" & text.Replace("""", """""").Replace(vbCrLf, """ & vbCrLf & """).Replace(vbLf, """ & vbCrLf & """) & """"
    End Function

    Private Sub renamebutton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles renamebutton.Click
        If Trim(newname.Text) = "" Then Exit Sub
        Dim systems As ManagementObjectCollection = wmi.wmiQuery("SELECT Name FROM Win32_ComputerSystem")
        If systems Is Nothing Then
            LostConnection()
            Exit Sub
        End If
        Dim result As Integer = -1
        For Each system As ManagementObject In systems
            Dim inParams As ManagementBaseObject = system.GetMethodParameters("Rename")
            inParams("Name") = Trim(newname.Text)
            If joindompass.Text <> "" Then
                inParams("Password") = joindompass.Text
                inParams("UserName") = If(AltUserCheckBox.Checked, sAltUsername, My.User.Name)
            End If
            result = CInt(system.InvokeMethod("Rename", inParams, Nothing)("ReturnValue"))
        Next
        If result = 0 Then
            WriteLog(PC.Name & " - renamed to " & Trim(newname.Text))
            MsgBox(PC.Name & " will be " & Trim(newname.Text) & " after a restart.", MsgBoxStyle.Information, "Rename")
        Else
            MsgBox("Rename failed, error " & result, MsgBoxStyle.Exclamation, "Rename")
        End If
    End Sub

    ''' <summary>
    ''' Copies a local folder into a folder of the computer through its admin share.
    ''' </summary>
    Private Sub deploybutton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles deploybutton.Click
        If Not System.IO.Directory.Exists(deployfolder.Text) Then
            MsgBox("folder not found: " & deployfolder.Text)
            Exit Sub
        End If
        Dim folder As New System.IO.DirectoryInfo(deployfolder.Text)
        Dim destination As String = "\\" & PC.Name & "\" & Replace(Trim(deploytarget.Text), ":", "$")
        _totalFileSize = 0
        _totalBytesCopied = 0
        ProgressBar1.Value = 0
        GetTotalFileSize(folder)
        Cursor = Cursors.WaitCursor
        Try
            CopyFiles(folder, folder.FullName, destination)
            ProgressBar1.Value = 100
            WriteLog(PC.Name & " - deployed " & folder.FullName & " to " & deploytarget.Text)
            Panel2.Text = "copied to " & deploytarget.Text
        Catch ex As Exception
            WriteLog(PC.Name & " - deploy failed: " & ex.Message)
            MsgBox("copy failed: " & ex.Message)
        End Try
        Cursor = Cursors.Default
    End Sub
#End Region

End Class
