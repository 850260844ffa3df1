' Handles the main form's menu commands and supplies helper routines that query and act on a
' remote Windows machine named by PC.Name. Menu handlers do one of three things: switch Tabholder1
' to a tab, run a command on the remote machine through RemoteExec (locking, group policy
' refresh), or start a companion executable from the application folder with arguments built from
' PC fields, but only when ConnectionExists is true. The helpers use wmi.wmiQuery, remote registry
' access and late-bound WMI scripting objects to check processes, services and Terminal Services
' state, and to resolve SIDs; a query that returns Nothing calls LostConnection. ProcessOwner
' stores the owner's user, domain, SID and user list in PC, and MappedDrivesMenu_Click and the AD
' launchers then read those stored values.
Imports System.Management
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.DirectoryServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "property declarations"
    ''' <summary>
    ''' Set by NetSendMenu_Click to the index of the tab that was showing just before it switches to
    ''' the message tab.
    ''' </summary>
    Private iTabIndex As Integer
#End Region

#Region "controls"
    Friend WithEvents about As System.Windows.Forms.TabPage
    Friend WithEvents aduser As System.Windows.Forms.TabPage
    Private WithEvents tools As System.Windows.Forms.TabPage
    Friend WithEvents Ping As System.Windows.Forms.Button
    Friend WithEvents software As System.Windows.Forms.TabPage
    Friend WithEvents Label_SP As System.Windows.Forms.TextBox
    Private WithEvents Tabholder1 As System.Windows.Forms.TabControl
    Friend WithEvents test As System.Windows.Forms.TabPage
    Friend WithEvents startup As System.Windows.Forms.TabPage
    Friend WithEvents printers As System.Windows.Forms.TabPage
    Friend WithEvents deploy As System.Windows.Forms.TabPage
    Friend WithEvents gpo As System.Windows.Forms.TabPage
    Friend WithEvents comboUsers As System.Windows.Forms.ComboBox
#End Region

#Region "main menu codes"
    ''' <summary>
    ''' Each shutdown handler forces a repaint first, so the form is redrawn before the remote call
    ''' blocks the UI thread.
    ''' </summary>
    Private Sub ForceRebootToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForceRebootToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.ForceReboot)
    End Sub
    Private Sub PowerDownToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PowerDownToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.PowerDown)
    End Sub

    Private Sub ForcePowerDownToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForcePowerDownToolStripMenuItem.Click
        Me.Refresh()
        RebootPC(Win32ShutdownFlag.ForcePowerDown)
    End Sub
    Private Sub LockMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LockMenu.Click
        Me.Refresh()
        LockComputer()
    End Sub
    ''' <summary>
    ''' RemoteExec's result is treated as a remote process id, and any value of zero or below means
    ''' the command did not start. Only failure updates Panel2; a successful lock leaves the status
    ''' text unchanged.
    ''' </summary>
    Private Sub LockComputer()
        Me.Refresh()
        Dim returnID As Integer
        returnID = RemoteExec(PC.Name, "rundll32.exe user32.dll,LockWorkStation", True)
        If returnID <= 0 Then
            Panel2.Text = "error locking"
        End If
    End Sub
    ''' <summary>
    ''' The list is cleared first so drives from an earlier machine or user do not pile up. The SID
    ''' passed in is whatever ProcessOwner last stored in PC.CurrentUserSID.
    ''' </summary>
    Private Sub MappedDrivesMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MappedDrivesMenu.Click
        Tabholder1.SelectTab(printers)
        Me.Refresh()
        mappings.Items.Clear()
        GetMappedDrives(PC.CurrentUserSID)
    End Sub
    Private Sub StartUpProgramsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartUpProgramsMenuItem.Click
        Tabholder1.SelectTab(startup)
        Me.Refresh()
        StartUpCommands()
    End Sub
    Private Sub TelnetMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TelnetMenu.Click
        RunTelnet(PC.Name)
    End Sub
    Private Sub NetSendMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NetSendMenu.Click
        iTabIndex = Tabholder1.SelectedIndex
        Tabholder1.SelectTab(message)
        ' Clearing AcceptButton stops Enter, pressed while typing a message, from firing the
        ' form's default button.
        Me.AcceptButton = Nothing
    End Sub
    Private Sub WindRegMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WindRegMenuItem.Click
        Me.Refresh()
        WinRegEdit()
    End Sub
    Private Sub RemRegMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemRegMenuItem.Click
        Me.Refresh()
        Dim filepath As String
        ' The folder path is lowercased because String.Replace is case-sensitive and the debug
        ' substitution below matches lowercase text. For example, "c:\apps\synevel\bin\remreg.exe"
        ' becomes "c:\apps\remoteregedit\obj\debug\remreg.exe" when a debugger is attached.
        filepath = My.Application.Info.DirectoryPath.ToLower & "\remreg.exe"
        If Debugger.IsAttached Then
            filepath = filepath.Replace("synevel\bin\remreg.exe", "remoteregedit\obj\debug\remreg.exe")
        End If
        If File.Exists(filepath) Then
            Dim oProc As New Process()
            Dim oPSI As New ProcessStartInfo()
            oPSI.FileName = filepath
            ' Without a connection the tool starts with no arguments.
            If ConnectionExists Then
                oPSI.Arguments = PC.Name
            End If
            oProc.StartInfo = oPSI
            oProc.Start()
        Else
            ' Of the executable launchers in this region, only this one reports a missing file;
            ' the others do nothing when the file is absent.
            MsgBox("File not found")
        End If
    End Sub
    Private Sub ADUserInfoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADUserInfoToolStripMenuItem.Click
        Me.Refresh()
        Dim filepath As String = My.Application.Info.DirectoryPath.ToLower & "\admgmt.exe"
        If Debugger.IsAttached Then
            filepath = filepath.Replace("synevel\bin\admgmt.exe", "admgmt\obj\Debug\admgmt.exe")
        End If
        If File.Exists(filepath) Then
            Dim oProc As New Process()
            Dim oPSI As New ProcessStartInfo()
            oPSI.FileName = filepath
            If ConnectionExists Then
                ' This produces, for example, /d:DOM /u:"user name". The quotes keep a user name
                ' that contains spaces together as one argument.
                oPSI.Arguments = "/d:" & PC.CurrentUserDomain & " /u:""" & PC.CurrentUser & """"
            End If
            oProc.StartInfo = oPSI
            oProc.Start()
        End If
    End Sub
    Private Sub PerformanceMonitorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PerformanceMonitorToolStripMenuItem.Click
        Me.Refresh()
        Dim filepath As String = My.Application.Info.DirectoryPath.ToLower & "\perfmonitor.exe"
        If Debugger.IsAttached Then
            ' The match includes the leading backslash here, unlike the other launchers, so only a
            ' "\synevel\bin" folder segment is redirected.
            filepath = filepath.Replace("\synevel\bin\perfmonitor.exe", "\perfmonitor\obj\Debug\perfmonitor.exe")
        End If
        If File.Exists(filepath) Then
            Dim oProc As New Process()
            Dim oPSI As New ProcessStartInfo()
            oPSI.FileName = filepath
            If ConnectionExists Then
                ' PhysicalMemory is in bytes, and dividing by 1048576 gives MiB. For example,
                ' 4294967296 gives "\\HOST /m:4096 /h /t:1". CInt rounds any fraction to the
                ' nearest integer, with ties going to the even number.
                oPSI.Arguments = "\\" & PC.Name & " /m:" & CInt(PC.PhysicalMemory / 1048576) & " /h /t:1"
            End If
            oProc.StartInfo = oPSI
            oProc.Start()
        End If
    End Sub
    Private Sub ViewRecordedDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewRecordedDataToolStripMenuItem.Click
        Me.Refresh()
        OpenPFF("")
    End Sub
    ''' <summary>
    ''' An empty file argument opens a file dialog. If the user cancels, FileName is empty and no
    ''' graph window is shown, although FmPFF has already been created.
    ''' </summary>
    Private Sub OpenPFF(ByVal file As String)
        Me.Refresh()
        Dim FmPFF As New PerformanceGraph.FmGraph
        If String.IsNullOrEmpty(file) Then
            Dim FileDialog As New OpenFileDialog
            FileDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            FileDialog.Filter = "PerfMonitor Files|*.pff|All Files|*.*"
            FileDialog.Title = "Select file to open"
            FileDialog.ShowDialog()
            file = FileDialog.FileName
        End If
        If Not (String.IsNullOrEmpty(file)) Then
            FmPFF.FileToOpen = file
            FmPFF.Show()
        End If
    End Sub
    Private Sub admanagement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles admanagement.Click
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor
        Dim filepath As String = My.Application.Info.DirectoryPath.ToLower & "\admgmt.exe"
        If Debugger.IsAttached Then
            filepath = filepath.Replace("synevel\bin\admgmt.exe", "admgmt\obj\Debug\admgmt.exe")
        End If
        If File.Exists(filepath) Then
            Dim profile As String = String.Empty
            Dim domain As String = String.Empty
            If comboUsers.Visible Then
                domain = comboUsers.Text.Split("\"c)(0)
                profile = comboUsers.Text.Split("\"c)(1)
            Else
                profile = PC.CurrentUser
                domain = PC.CurrentUserDomain
            End If
            Dim oProc As New Process()
            Dim oPSI As New ProcessStartInfo()
            oPSI.FileName = filepath
            If ConnectionExists Then
                oPSI.Arguments = "/d:" & domain & " /u:""" & profile & """"
            End If
            oProc.StartInfo = oPSI
            oProc.Start()
        End If
        ' After the launch, focus goes back to GO_Button and it becomes the default button again,
        ' undoing the AcceptButton = Nothing set by NetSendMenu_Click.
        Me.Cursor = Cursors.Default
        GO_Button.Select()
        GO_Button.Focus()
        Me.AcceptButton = GO_Button
    End Sub
    ''' <summary>
    ''' On a machine that is not a domain member, all three policy handlers do nothing and show no
    ''' message. When OSVersionNumeric is 5, they run SECEDIT; any other version runs GPUpdate.
    ''' </summary>
    Private Sub BothComputerAndUserToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BothComputerAndUserToolStripMenuItem.Click
        Me.Refresh()
        If PC.DomainMember = True Then
            If PC.OSVersionNumeric = 5 Then
                Dim i2, i3 As Integer
                i2 = RemoteExec(PC.Name, "SECEDIT /REFRESHPOLICY MACHINE_POLICY /ENFORCE", False)
                i3 = RemoteExec(PC.Name, "SECEDIT /REFRESHPOLICY USER_POLICY /ENFORCE", False)
                ' Both SECEDIT commands have already run at this point. Success needs both
                ' returned process ids to be positive, so one failure reports an error even if the
                ' other command started.
                If i2 > 0 And i3 > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "group policy on " & PC.Name)
                End If
            Else
                Dim iProcessID As Integer = RemoteExec(PC.Name, "GPUpdate", False)
                If iProcessID > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "group policy on " & PC.Name)
                End If
            End If
        End If
    End Sub
    Private Sub OnlyComputerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OnlyComputerToolStripMenuItem.Click
        Me.Refresh()
        If PC.DomainMember = True Then
            If PC.OSVersionNumeric = 5 Then
                Dim i1 As Integer
                i1 = RemoteExec(PC.Name, "SECEDIT /REFRESHPOLICY MACHINE_POLICY /ENFORCE", False)
                If i1 > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "machine policy on " & PC.Name)
                End If
            Else
                Dim iProcessID As Integer = RemoteExec(PC.Name, "GPUPDATE /target:Computer", False)
                If iProcessID > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "machine policy on " & PC.Name)
                End If
            End If
        End If
    End Sub
    Private Sub OnlyUserToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OnlyUserToolStripMenuItem.Click
        Me.Refresh()
        If PC.DomainMember = True Then
            If PC.OSVersionNumeric = 5 Then
                Dim i2 As Integer
                i2 = RemoteExec(PC.Name, "SECEDIT /REFRESHPOLICY USER_POLICY /ENFORCE", False)
                If i2 > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "user policy on " & PC.Name)
                End If
            Else
                Dim iProcessID As Integer = RemoteExec(PC.Name, "GPUPDATE /target:User", False)
                If iProcessID > 0 Then
                    MsgBox("gpupdate started ok")
                Else
                    MsgBox("there was an error refreshing" & vbCr & "user policy on " & PC.Name)
                End If
            End If
        End If
    End Sub
    Private Sub LocalPolicyMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LocalPolicyMenuItem.Click
        Dim oProc As New Process()
        Dim oPSI As New ProcessStartInfo()
        oPSI.FileName = "gpedit.msc"
        ' The computer name is wrapped in quotes, so the whole name is passed to gpedit.msc as the
        ' value of /gpcomputer.
        oPSI.Arguments = "/gpcomputer:""" & PC.Name & """"
        oProc.StartInfo = oPSI
        oProc.Start()
    End Sub
    Private Sub GPMCRSOPReportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GPMCRSOPReportToolStripMenuItem.Click
        Launch_GPMRSOP()
    End Sub
    Private Sub GPResultToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GPResultToolStripMenuItem.Click
        Launch_GPResult()
    End Sub
    ''' <summary>
    ''' The menu handlers from here onward only switch tabs and load no data.
    ''' </summary>
    Private Sub OperatingSystemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OperatingSystemToolStripMenuItem.Click
        Tabholder1.SelectTab(os)
    End Sub
    Private Sub NetworkToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NetworkToolStripMenuItem.Click
        Tabholder1.SelectTab(network)
    End Sub
    Private Sub ServicesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServicesToolStripMenuItem1.Click
        Tabholder1.SelectTab(services)
    End Sub
    Private Sub ProcessesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProcessesToolStripMenuItem.Click
        Tabholder1.SelectTab(processes)
    End Sub
    Private Sub SoftwareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SoftwareToolStripMenuItem.Click
        Tabholder1.SelectTab(software)
    End Sub
    Private Sub PrintersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintersToolStripMenuItem.Click
        Tabholder1.SelectTab(printers)
    End Sub
    ''' <summary>
    ''' This selects the printers tab because the mappings list lives there, just as
    ''' MappedDrivesMenu_Click selects it before filling that list.
    ''' </summary>
    Private Sub MappedDrivesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MappedDrivesToolStripMenuItem.Click
        Tabholder1.SelectTab(printers)
    End Sub
    Private Sub MessageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MessageToolStripMenuItem.Click
        Tabholder1.SelectTab(message)
    End Sub
    Private Sub StartupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartupToolStripMenuItem.Click
        Tabholder1.SelectTab(startup)
    End Sub
    Private Sub ADUserToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ADUserToolStripMenuItem.Click
        Tabholder1.SelectTab(aduser)
    End Sub
    Private Sub GroupPolicyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupPolicyToolStripMenuItem.Click
        Tabholder1.SelectTab(gpo)
    End Sub
    Private Sub ToolsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolsToolStripMenuItem1.Click
        Tabholder1.SelectTab(tools)
    End Sub
    Private Sub TestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestToolStripMenuItem.Click
        Tabholder1.SelectTab(test)
    End Sub
    Private Sub DeployToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeployToolStripMenuItem.Click
        Tabholder1.SelectTab(deploy)
    End Sub
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Tabholder1.SelectTab(about)
    End Sub
#End Region

#Region "About tab"

    ''' <summary>
    ''' Process.Start hands the mailto URI to the system's registered mail handler.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("mailto:helpdesk@support.example")
    End Sub
    Private Sub LinkLabel2_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start("http://www.homepage.example/")
    End Sub
#End Region

#Region "tools & support functions"
    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped. If the order were reversed, the backslash
    ''' added in front of a quote would be doubled as well and the quote would end the WQL string.
    ''' For example, a'b\c becomes a\'b\\c. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeWql(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function
    Private Function IsValidIPAddress(ByVal IPAddress As String) As Boolean
        Dim A As Integer
        Dim valid As Boolean = False
        Dim IPAry() As String
        ' split the diff. portions and store to a string array
        IPAry = Split(IPAddress, ".", -1, CompareMethod.Text)
        ' there would be 3 Dots
        ' so we should hav 4 portions
        If UBound(IPAry) = 3 Then
            ' loop thorugh the array to verify that the individual component are numeric
            ' also the value is less that 255
            For A = 0 To UBound(IPAry)
                If IsNumeric(IPAry(A)) Then ' number
                    If CDbl(IPAry(A)) > 255 Then ' Less than 255
                        Exit Function
                    End If
                Else
                    Exit Function
                End If
            Next
            Return True ' other wise it return true
        End If
        ' The valid variable is never set to True, so a wrong part count reaches this line and
        ' returns False.
        Return valid
    End Function
    ' simple ping function
    Private Function IsPingable(ByVal computer As String) As Boolean
        Try
            ' The ping waits at most 500 ms. Any exception, such as a name that cannot be
            ' resolved, is reported as not pingable.
            If My.Computer.Network.Ping(computer, 500) = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Under On Error Resume Next, any failing statement is skipped and execution carries on. The
    ''' loop stops at the first row, so True only means that at least one process had this exact
    ''' Caption. The Exit Function after LostConnection returns False.
    ''' </summary>
    Private Function IsProcessRunning(ByVal ProcessName As String) As Boolean
        On Error Resume Next
        Dim WMIprocess As ManagementObject
        Dim WMIprocessCollection As ManagementObjectCollection
        Dim WMIprocessesEnum As ManagementObjectCollection.ManagementObjectEnumerator
        Dim bRunning As Boolean = False
        WMIprocessCollection = wmi.wmiQuery("SELECT Caption FROM Win32_Process WHERE Caption = '" & EscapeWql(ProcessName) & "'")
        If WMIprocessCollection Is Nothing Then
            LostConnection()
            Exit Function
        End If

        WMIprocessesEnum = WMIprocessCollection.GetEnumerator
        While WMIprocessesEnum.MoveNext
            WMIprocess = DirectCast(WMIprocessesEnum.Current, ManagementObject)
            bRunning = True
            Exit While
        End While
        WMIprocessesEnum.Dispose()
        Return bRunning
    End Function
    ''' <summary>
    ''' Win32_Process.Handle is a string property, so the numeric id is placed inside quotes in the
    ''' WQL. This overload is Protected Friend, so other code in the assembly can call it.
    ''' </summary>
    Protected Friend Function IsProcessRunning(ByVal ProcessID As Integer) As Boolean
        On Error Resume Next
        Dim WMIprocess As ManagementObject
        Dim WMIprocessCollection As ManagementObjectCollection
        Dim WMIprocessesEnum As ManagementObjectCollection.ManagementObjectEnumerator
        Dim bRunning As Boolean = False
        WMIprocessCollection = wmi.wmiQuery("SELECT Caption FROM Win32_Process WHERE Handle = '" & ProcessID & "'")
        If WMIprocessCollection Is Nothing Then
            LostConnection()
            Exit Function
        End If

        WMIprocessesEnum = WMIprocessCollection.GetEnumerator
        While WMIprocessesEnum.MoveNext
            WMIprocess = DirectCast(WMIprocessesEnum.Current, ManagementObject)
            bRunning = True
            Exit While
        End While
        WMIprocessesEnum.Dispose()
        Return bRunning
    End Function
    ''' <summary>
    ''' Every matching process overwrites PC.CurrentUser, CurrentUserDomain and CurrentUserSID, so
    ''' the last process enumerated wins. If nothing matches, the return value is built from
    ''' whatever PC already held.
    ''' </summary>
    Private Function ProcessOwner(ByVal ProcessName As String) As String
        On Error Resume Next
        Dim WMIprocess As ManagementObject
        Dim WMIprocessCollection As ManagementObjectCollection
        Dim WMIprocessesEnum As ManagementObjectCollection.ManagementObjectEnumerator
        WMIprocessCollection = wmi.wmiQuery("SELECT * FROM Win32_Process WHERE Caption = '" & EscapeWql(ProcessName) & "'")
        If WMIprocessCollection Is Nothing Then
            LostConnection()
            ProcessOwner = Nothing
            Exit Function
        End If
        Dim users As New ArrayList
        WMIprocessesEnum = WMIprocessCollection.GetEnumerator
        While WMIprocessesEnum.MoveNext
            WMIprocess = DirectCast(WMIprocessesEnum.Current, ManagementObject)
            ' GetOwner fills its output parameters in order, user then domain, so ownerArgs(0) is the
            ' user and ownerArgs(1) is the domain.
            Dim ownerArgs(1) As String
            WMIprocess.InvokeMethod("GetOwner", ownerArgs)
            PC.CurrentUser = ownerArgs(0)
            PC.CurrentUserDomain = ownerArgs(1)
            Dim domainUser As String = ownerArgs(1).ToUpper & "\" & ownerArgs(0)
            If users.Contains(domainUser) = False Then
                users.Add(domainUser)
            End If
            ' GetOwnerSID has one output parameter, the owner's SID string, so a one-element array
            ' is enough.
            Dim sidArgs(0) As String
            WMIprocess.InvokeMethod("GetOwnerSID", sidArgs)
            PC.CurrentUserSID = sidArgs(0)
        End While
        WMIprocessesEnum.Dispose()
        ' The user list is replaced even when it is empty, which clears users stored by an earlier
        ' call.
        PC.CurrentUsers = users
        ProcessOwner = PC.CurrentUserDomain & "\" & PC.CurrentUser
    End Function
    ''' <summary>
    ''' This returns the SID of the HKEY_USERS subkey whose account name matches Username, ignoring
    ''' case. It returns "" when nothing matches and "error" when connecting fails.
    ''' </summary>
    Public Function GetSID(ByVal Username As String) As String
        Dim loggedonsid As Array
        Dim sAns As String = ""
        Dim sidstring As String
        Dim localWmi As Object
        Dim sidAccount As Object
        Dim remoteWmi As Object
        Try
            localWmi = GetObject("winmgmts:")
            remoteWmi = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & PC.Name & "\root\cimv2")
        Catch ex As Exception
            Return "error"
        End Try
        ' When Label_SP's text contains the character "4", HKEY_USERS is read through .NET remote
        ' registry access. Otherwise its subkeys are listed through wmi.RegistryEnumKeys.
        If InStr(Label_SP.Text, "4") Then
            Dim regUsers As RegistryKey
            Try
                regUsers = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name)
            Catch ex As Exception
                Return "error"
            End Try
            loggedonsid = regUsers.GetSubKeyNames
            regUsers.Close()
        Else
            loggedonsid = wmi.RegistryEnumKeys(PC.Name, RegistryHive.Users, "")
        End If
        ' Accessing sidAccount.accountname is late-bound on Object, which compiles only with
        ' Option Strict Off.
        For Each sidstring In loggedonsid
            ' .DEFAULT, the S-1-5-18/19/20 service accounts and the _Classes hives are skipped, so
            ' each remaining key costs one remote WMI lookup.
            If (UCase(sidstring) = ".DEFAULT" Or UCase(sidstring) = "S-1-5-18" Or UCase(sidstring) = "S-1-5-19" Or UCase(sidstring) = "S-1-5-20" Or InStr(UCase(sidstring), "_CLASSES") <> 0) Then
                ' do nothing to speed up process
            Else
                Try
                    sidAccount = remoteWmi.Get("Win32_SID.SID='" & sidstring & "'")
                    If UCase(sidAccount.accountname) = UCase(Username) Then
                        sAns = sidstring
                        Return sAns
                    End If
                Catch ex As COMException
                    ' A failed lookup does not stop the loop. A later match still returns its SID,
                    ' but if nothing matches after a failure the result stays "error".
                    sAns = "error"
                End Try
            End If
        Next
        Return sAns
    End Function
    ''' <summary>
    ''' True means only that the query returned a Win32_Service with this exact Name; State is
    ''' neither selected nor checked. Exceptions and the LostConnection path both return False.
    ''' </summary>
    Private Function IsServiceRunning(ByVal ServiceName As String) As Boolean
        Try
            Dim WMIservice As ManagementObject
            Dim WMIserviceCollection As ManagementObjectCollection
            Dim bRunning As Boolean = False
            WMIserviceCollection = wmi.wmiQuery("SELECT Name FROM Win32_Service WHERE Name = '" & EscapeWql(ServiceName) & "'")
            If WMIserviceCollection Is Nothing Then
                LostConnection()
                Exit Function
            End If

            For Each WMIservice In WMIserviceCollection
                bRunning = True
                Exit For
            Next
            Return bRunning
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Sub MMC_Snap_in(ByVal SnapIn As String)
        Try
            ' Quote characters are removed from the computer name so it cannot close the quoted
            ' /computer value early. For example, "compmgmt" runs cmd /c compmgmt.msc
            ' /computer="HOST" in a hidden window without waiting. Any failure is silently
            ' ignored.
            Shell("cmd /c " & SnapIn & ".msc /computer=""" & Replace(PC.Name, """", "") & """", AppWinStyle.Hide, False)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' strcomputer is the connection target, while both log messages name PC.Name. The arguments
    ''' are "/v HOST ", plus "/console" when console is True.
    ''' </summary>
    Private Sub LaunchRDP(ByVal strcomputer As String, ByVal console As Boolean)
        Try
            WriteLog(PC.Name & " - rdp connection initiated")
            Dim rdpC As New Process()
            rdpC.StartInfo.FileName = "mstsc.exe"
            Dim cmdArgs As String = "/v " & strcomputer & " "
            If console Then
                cmdArgs = cmdArgs & "/console"
            End If
            rdpC.StartInfo.Arguments = cmdArgs
            rdpC.Start()
            CMCeventLog("Remote Desktop Connection made to " & PC.Name)
        Catch ex As Exception
            WriteLog(PC.Name & " - rdp connection failed: " & ex.Message)
            Panel2.Text = "unable to run command"
        End Try
    End Sub
    ''' <summary>
    ''' TSE starts at -1 and only 0 returns False. On version 5 a TSEnabled value other than 1
    ''' (or one that cannot be read) counts as disabled; on later versions a setting that cannot be
    ''' read counts as enabled. With no connection, or when the query returns Nothing, Exit Function
    ''' returns False.
    ''' </summary>
    Private Function TSEnabled(ByVal strcomputer As String) As Boolean
        If Not (ConnectionExists) Then
            Exit Function
        End If
        Dim TSE As Integer = -1
        ' An OSVersionNumeric below 5 matches neither branch, so TSE stays -1 and the function
        ' returns True.
        If PC.OSVersionNumeric = 5 Then
            If wmi.RegistryGetDWORDValue(strcomputer, RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Control\Terminal Server", "TSEnabled") = 1 Then
                TSE = 1
            Else
                TSE = 0
            End If

        ElseIf PC.OSVersionNumeric > 5 Then
            Try
                Dim objItem As ManagementObject
                Dim colItems As ManagementObjectCollection
                colItems = wmi.wmiQuery("Select AllowTSConnections from Win32_TerminalServiceSetting")
                If colItems Is Nothing Then
                    LostConnection()
                    Exit Function
                End If
                ' If there are several instances, the last value read wins. With no instances, TSE
                ' stays -1, which counts as enabled.
                For Each objItem In colItems
                    TSE = CInt(objItem("AllowTSConnections"))
                Next
            Catch ex As Exception
                ' This fallback only ever sets 1, so a registry value other than 1 leaves TSE at
                ' -1.
                If wmi.RegistryGetDWORDValue(strcomputer, RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Control\Terminal Server", "TSEnabled") = 1 Then
                    TSE = 1
                End If
            End Try
        End If
        If TSE = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' The Boolean becomes 1 or 0. Version 5 writes the TSEnabled registry value, later versions
    ''' call SetAllowTSConnections, and versions below 5 change nothing. The registry write is not
    ''' checked for success.
    ''' </summary>
    Private Sub EnableTS(ByVal enable As Boolean)
        Dim i As Integer = 1
        If Not (enable) Then
            i = 0
        End If
        Dim objItem As ManagementObject
        Dim objInParam As ManagementBaseObject
        Dim objOutParam As ManagementBaseObject
        Dim colItems As ManagementObjectCollection
        If PC.OSVersionNumeric = 5 Then
            wmi.RegistrySetDWORDValue(PC.Name, RegistryHive.LocalMachine, "SYSTEM\CurrentControlSet\Control\Terminal Server", "TSEnabled", i)

        ElseIf PC.OSVersionNumeric > 5 Then
            colItems = wmi.wmiQuery("Select * from Win32_TerminalServiceSetting")
            If colItems Is Nothing Then
                LostConnection()
                Exit Sub
            End If
            For Each objItem In colItems
                objInParam = objItem.GetMethodParameters("SetAllowTSConnections")
                objInParam("AllowTSConnections") = i
                objOutParam = objItem.InvokeMethod("SetAllowTSConnections", objInParam, Nothing)
                ' A message box appears once for each instance whose call returns a nonzero
                ' ReturnValue, so several failing instances show several messages.
                If objOutParam.Properties("ReturnValue").Value <> 0 Then
                    MsgBox("Error setting TS Connection property")
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' This overwrites conn.rdp in the application folder; False means the file is not appended to.
    ''' Each line has the form name:type:value, where i marks an integer and s a string. The
    ''' address, user name and domain come from PC.Name, synevelUser.username and PC.DomainName.
    ''' </summary>
    Private Sub CreateRDPFile()
        Dim pathFile As String
        pathFile = My.Application.Info.DirectoryPath & "\conn.rdp"
        Dim objWrite As New System.IO.StreamWriter(pathFile, False)
        objWrite.WriteLine("screen mode id:i:2")
        objWrite.WriteLine("redirectprinters:i:0")
        objWrite.WriteLine("authentication level:i:2")
        objWrite.WriteLine("prompt for credentials:i:0")
        objWrite.WriteLine("negotiate security layer:i:1")
        objWrite.WriteLine("disable wallpaper:i:1")
        objWrite.WriteLine("disable themes:i:1")
        objWrite.WriteLine("bitmapcachepersistenable:i:1")
        objWrite.WriteLine("audiomode:i:2")
        objWrite.WriteLine("full address:s:" & PC.Name)
        objWrite.WriteLine("username:s:" & synevelUser.username)
        objWrite.WriteLine("domain:s:" & PC.DomainName)
        objWrite.WriteLine("connect to console:i:1")
        objWrite.Close()
    End Sub
    ''' <summary>
    ''' cmd.exe opens the hcp: URL with "start" and no visible window. Redirecting standard input
    ''' and output requires UseShellExecute to be False. The started process is not waited on, and
    ''' the reference to it is simply dropped.
    ''' </summary>
    Private Sub StartRemoteAssistance(ByVal strcomputer As String)
        Dim objProcess As System.Diagnostics.Process
        Dim objProcStartInfo As System.Diagnostics.ProcessStartInfo

        objProcess = New System.Diagnostics.Process()
        objProcStartInfo = objProcess.StartInfo
        objProcStartInfo.CreateNoWindow = True
        objProcStartInfo.FileName = "cmd.exe"
        objProcStartInfo.Arguments = "/c start hcp://CN=Microsoft%20Corporation,L=Redmond,S=Washington,C=US/Remote%20Assistance/Escalation/unsolicited/unsolicitedrcui.htm"
        objProcStartInfo.UseShellExecute = False
        objProcStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objProcStartInfo.RedirectStandardOutput = True
        objProcStartInfo.RedirectStandardInput = True
        objProcess.Start()

        objProcess = Nothing
    End Sub
#End Region

End Class
