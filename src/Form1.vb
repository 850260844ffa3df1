' Collects details about a remote Windows computer through WMI queries and the remote registry,
' and stores them on the shared PC object. Event handlers later read that object to swap label
' text, edit the logged-on user's proxy setting and list, open, add or delete shares. GetUser has
' to run before GetProxy, because the proxy key is found from the SID of PC.CurrentUser. GetUser
' and getIE branch on PC.OSVersionNumeric, so that value should be set before they run. Any WMI
' query that returns Nothing is passed to LostConnection and stops the method. When
' AltUserCheckBox is checked, registry proxy access runs inside an Impersonation of the stored
' alternate account.
Imports Microsoft.Win32
Imports System.Management

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region " Form Objects "

    Friend WithEvents version As System.Windows.Forms.Label
    Private WithEvents os As System.Windows.Forms.TabPage
    Friend WithEvents ie As System.Windows.Forms.TextBox
    Friend WithEvents ielabel As System.Windows.Forms.Label
    Friend WithEvents Button_openshare As System.Windows.Forms.Button
    Friend WithEvents Label_User As System.Windows.Forms.TextBox
    Friend WithEvents Label_Boot As System.Windows.Forms.TextBox
    Friend WithEvents Label_OS As System.Windows.Forms.TextBox
    Friend WithEvents LabelBoot As System.Windows.Forms.Label
    Friend WithEvents LabelOS As System.Windows.Forms.Label
    Friend WithEvents delete_Share As System.Windows.Forms.Button
    Friend WithEvents proxyset As System.Windows.Forms.Button
    Friend WithEvents ListView_shares As System.Windows.Forms.ListView
    Friend WithEvents shareMenu_delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents GO_Button As System.Windows.Forms.Button
    Friend WithEvents AltUserCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Panel2 As System.Windows.Forms.StatusBarPanel

#End Region

#Region " Private Variables "

    ''' <summary>
    ''' Holds everything gathered about the target computer; the label handlers read it instead of
    ''' querying the computer again.
    ''' </summary>
    Protected Friend PC As pc
    ''' <summary>
    ''' Query and registry helper for the remote computer; wmiQuery returns Nothing when the query
    ''' cannot run.
    ''' </summary>
    Protected Friend wmi As wmiConnection
    ''' <summary>
    ''' Checked by Label_Boot_MouseDoubleClick so the clock view only toggles while a connection is
    ''' up.
    ''' </summary>
    Protected Friend ConnectionExists As Boolean
    ''' <summary>
    ''' Label_User_DoubleClick does nothing while this is True.
    ''' </summary>
    Private FormCleared As Boolean
    ''' <summary>
    ''' Background colour painted on the chosen share row, since the selection itself is cleared in
    ''' ListView_shares_SelectedIndexChanged.
    ''' </summary>
    Private ListView_SelectedItem_Colour As System.Drawing.Color

    'alternative credentials
    Protected Friend sAltPassword As String
    ''' <summary>
    ''' Used together with sAltDomainUser and sAltPassword by Impersonation.impersonateValidUser
    ''' before proxy registry access.
    ''' </summary>
    Protected Friend sAltDomain As String
    Protected Friend sAltDomainUser As String

    'share
    Private Share_Name As String
    ''' <summary>
    ''' Share_Name and share_Path hold the last share row picked in the list, and the share buttons
    ''' and menu items act on them.
    ''' </summary>
    Private share_Path As String
    ''' <summary>
    ''' Rebuilt by GetShares on each refresh; refreshShares copies its Name and Path columns into
    ''' the list view.
    ''' </summary>
    Private ShareDataTable As DataTable
    'user
    Private currentUser As String
    ''' <summary>
    ''' When True, IsScreenSaverRunning leaves PC.ScreenSaverActive as it was.
    ''' </summary>
    Private bLostConnection As Boolean
#End Region

    ''' <summary>
    ''' GetUser runs first so that PC.CurrentUser is known; with no one logged on, the proxy lookup
    ''' is skipped and PC.IEProxy keeps its previous value.
    ''' </summary>
    Private Sub UserProxy()
        Call GetUser()
        If PC.CurrentUser <> "" Then
            If AltUserCheckBox.Checked = True Then
                ' Proxy settings live under the user's hive on the remote computer, so the read
                ' can run as the alternate account; if impersonation fails, no proxy is read.
                Dim objUser As New Impersonation
                If objUser.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) Then
                    Call GetProxy()
                    objUser.undoImpersonation()
                End If
            Else
                Call GetProxy()
            End If
        End If
    End Sub

    Private Sub GetOS()
        ' A failing property read or conversion only skips that one statement, so the matching PC
        ' field keeps its previous value instead of aborting the whole refresh.
        On Error Resume Next
        Dim OSCollection As ManagementObjectCollection
        Dim os As ManagementObject
        OSCollection = wmi.wmiQuery("SELECT Caption, Lastbootuptime, version, csdversion, csname, SystemDirectory, LocalDateTime FROM Win32_OperatingSystem")
        If OSCollection Is Nothing Then
            Call LostConnection()
            Exit Sub
        End If
        ' For each returned instance, PC.TimeOffsetSecs is the remote LocalDateTime minus this
        ' machine's local time in seconds; a remote clock at 10:00:30 against a local 10:00:00
        ' gives 30. Label_Boot later adds this offset to show the remote clock.
        For Each os In OSCollection
            PC.Hostname = UCase(os("csname"))
            PC.LastBootTime = os("LastBootUpTime")
            PC.OSVersion = os("Version")
            PC.ServicePack = os("CSDVersion")
            ' The "(R)" marks are removed from the caption so the OS name reads cleanly in the
            ' label.
            PC.OperatingSystem = os("Caption").ToString.Replace("(R)", "")
            PC.SystemDirectory = LCase(os("SystemDirectory"))
            'calculate timeoffset for pc

            PC.TimeOffsetSecs = DateDiff(DateInterval.Second, My.Computer.Clock.LocalTime, ManagementDateTimeConverter.ToDateTime(os("LocalDateTime")))
        Next
        PC.TSEnabled = TSEnabled(PC.Name)
        'win32_computersystem
        OSCollection = wmi.wmiQuery("SELECT Domain,DomainRole,TotalPhysicalMemory, SystemType FROM Win32_ComputerSystem")
        If OSCollection Is Nothing Then
            Call LostConnection()
            Exit Sub
        End If
        Dim domainrole As Integer
        ' Domain role, domain name, memory and system type are copied from each
        ' Win32_ComputerSystem row; on error the earlier values remain.
        For Each os In OSCollection
            domainrole = os("DomainRole")
            PC.DomainRole = domainrole
            PC.DomainName = os("Domain")
            PC.PhysicalMemory = os("TotalPhysicalMemory")
            PC.SystemType = os("SystemType")
        Next
    End Sub

    ''' <summary>
    ''' A running explorer.exe is taken to mean someone is logged on. If so, the current user comes
    ''' from that process's owner, or from Winlogon's default names. If not, the current user is
    ''' cleared and PC.LastLogon is built from the Winlogon defaults.
    ''' </summary>
    Private Sub GetUser()
        Dim regloc As String = "Software\Microsoft\Windows NT\CurrentVersion\Winlogon"
        If IsProcessRunning("explorer.exe") Then
            If PC.OSVersionNumeric > 5 Then
                Dim ProcessUser As String = ProcessOwner("explorer.exe")
                If ProcessUser.Contains("\") And ProcessUser.Length > 3 Then
                    Dim CurrentUserArray As String() = ProcessUser.Split("\"c)
                    PC.CurrentUser = CurrentUserArray(1)
                    PC.CurrentUserDomain = CurrentUserArray(0)
                Else
                    PC.CurrentUser = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultUserName")
                    PC.CurrentUserDomain = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultDomainName")
                End If
            Else
                PC.CurrentUser = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultUserName")
                PC.CurrentUserDomain = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultDomainName")
            End If
            ' LastLogon is emptied while a user is logged on, so Label_User_MouseEnter shows no
            ' "Last User" text.
            PC.LastLogon = String.Empty
        Else
            PC.CurrentUser = String.Empty
            PC.CurrentUserDomain = String.Empty

            'lastlogon information
            Dim DefaultDomainName As String = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultDomainName")
            Dim DefaultUserName As String = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regloc, "DefaultUserName")
            ' If DefaultUserName has no backslash and DefaultDomainName is empty, none of these
            ' branches runs and PC.LastLogon keeps its previous value.
            If DefaultUserName Is Nothing Then
                DefaultUserName = ""
                PC.LastLogon = ""
            ElseIf DefaultUserName.Contains("\") Then
                PC.LastLogon = DefaultUserName
            ElseIf Not String.IsNullOrEmpty(DefaultDomainName) AndAlso Not String.IsNullOrEmpty(DefaultUserName) Then
                PC.LastLogon = DefaultDomainName + "\" + DefaultUserName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists every process name on the remote computer and marks the screen saver active if any
    ''' name ends in ".scr", for example "logon.scr".
    ''' </summary>
    Private Sub IsScreenSaverRunning()
        Dim ssRunning As Boolean = False
        Try
            Dim ProcessCollection As ManagementObjectCollection
            Dim process As ManagementObject
            ProcessCollection = wmi.wmiQuery("SELECT Name FROM Win32_Process")
            If ProcessCollection Is Nothing Then
                Call LostConnection()
                Exit Sub
            End If
            For Each process In ProcessCollection
                Dim ProcessName As String = process.Item("Name").ToString.ToLower
                ' A name shorter than four characters makes Substring throw, which the Catch below
                ' absorbs, ending the scan with the result found so far.
                If ProcessName.Substring(ProcessName.Length - 4) = ".scr" Then
                    ssRunning = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            'do nothing
        End Try
        If bLostConnection = False Then
            PC.ScreenSaverActive = ssRunning
        End If
    End Sub
    Private Function GetLastLogon() As String
        Dim regloc As String = "Software\Microsoft\Windows NT\CurrentVersion\Winlogon"
        Try
            Dim Domain As String
            Dim User As String = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, PC.Name).OpenSubKey(regloc).GetValue("DefaultUserName")
            Domain = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, PC.Name).OpenSubKey(regloc).GetValue("DefaultDomainName")
            If String.IsNullOrEmpty(User) AndAlso Not String.IsNullOrEmpty(Domain) Then
                User = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, PC.Name).OpenSubKey(regloc).GetValue("AltDefaultUserName")
            End If
            GetLastLogon = Domain + "\" + User

        Catch ex As Exception
            GetLastLogon = String.Empty
        End Try

    End Function

    Private Sub getIE()
        Try
            ' Versions strictly between 4 and 6 (for example 5.1) read the IE summary class
            ' through wmi.ieQuery; other versions (for example 6.1) read the Version value from
            ' the Internet Explorer registry key.
            If PC.OSVersionNumeric > 4 AndAlso PC.OSVersionNumeric < 6 Then
                Dim IECollection As ManagementObjectCollection
                Dim ie As ManagementObject
                IECollection = wmi.ieQuery("SELECT version FROM MicrosoftIE_Summary")
                If IECollection Is Nothing Then
                    Call LostConnection()
                    Exit Sub
                End If
                For Each ie In IECollection
                    PC.IEVersion = ie("Version")
                Next
            Else
                Try
                    PC.IEVersion = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, "Software\Microsoft\Internet Explorer", "Version")
                Catch ex As Exception
                    'nothing
                End Try
            End If
        Catch ex As Exception
            PC.IEVersion = ""
        End Try
    End Sub

    ''' <summary>
    ''' Switches the ie text box between showing the IE version and the proxy, and shows the
    ''' proxyset button only in proxy mode so that only a proxy value can be written back.
    ''' </summary>
    Private Sub ielabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ielabel.Click
        If String.IsNullOrEmpty(PC.Name) Then
            Exit Sub
        End If
        On Error Resume Next
        ' The first test is case-sensitive and the second is not, so the label text must stay
        ' exactly "ie version" for the switch to proxy mode to work.
        If ielabel.Text = "ie version" Then
            ielabel.Text = "proxy"
            ie.Text = PC.IEProxy
            proxyset.Visible = True
        ElseIf ielabel.Text.ToLower = "proxy" Then
            ielabel.Text = "ie version"
            ie.Text = PC.IEVersion
            proxyset.Visible = False
        End If
    End Sub

    Private Sub ie_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ie.MouseEnter
        ' Comparing a String to Nothing in VB treats Nothing as "", so an empty name also skips
        ' this. While in version mode, hovering shows the proxy, and ie_MouseLeave puts the
        ' version back. Nothing changes when there is no proxy.
        If PC.Name <> Nothing Then
            If PC.IEProxy = "" Then
            ElseIf ielabel.Text.ToLower = "ie version" Then
                ie.Text = PC.IEProxy
            End If
        End If
    End Sub

    Private Sub ie_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ie.MouseLeave
        If PC.Name <> Nothing Then
            If PC.IEProxy = "" Then
            ElseIf ielabel.Text = "ie version" Then
                ie.Text = PC.IEVersion
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking swaps the text between the OS caption and the version number, but only when
    ''' both are known; LabelOS_Click does the same and also renames the caption label.
    ''' </summary>
    Private Sub Label_OS_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Label_OS.MouseDoubleClick
        If PC.Name Is Nothing Then Exit Sub
        If Not String.IsNullOrEmpty(PC.OperatingSystem) AndAlso Not String.IsNullOrEmpty(PC.OSVersion) Then
            If Label_OS.Text = PC.OSVersion Then
                Label_OS.Text = PC.OperatingSystem
            Else
                Label_OS.Text = PC.OSVersion
            End If
        End If
    End Sub

    Private Sub LabelOS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelOS.Click
        If PC.Name Is Nothing Then Exit Sub
        If Not String.IsNullOrEmpty(PC.OperatingSystem) AndAlso Not String.IsNullOrEmpty(PC.OSVersion) Then
            If Label_OS.Text = PC.OSVersion Then
                Label_OS.Text = PC.OperatingSystem
                LabelOS.Text = "operating system"
            Else
                Label_OS.Text = PC.OSVersion
                LabelOS.Text = "os version"
            End If
        End If
    End Sub
    'PROXY--------------------------------------------------------------------------------------------------------------------------
    Private Sub GetProxy()
        ''HKEY_USERS\ {SID Current_Active_User} \Software\Microsoft\Windows\CurrentVersion\Internet Settings
        If PC.CurrentUserSID = "" Then
            ' The SID is looked up once and cached on PC; if it can't be resolved, PC.IEProxy is
            ' left untouched. SetProxy depends on this cached value.
            PC.CurrentUserSID = GetSID(PC.CurrentUser)
            If PC.CurrentUserSID = "" Then
                Exit Sub
            End If
        End If
        ' The path is relative to HKEY_USERS on the remote computer, for example
        ' "<SID>\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings".
        Dim regloc As String = PC.CurrentUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings"
        Try
            ' The proxy server is reported only when ProxyEnable is 1. A missing key or value, or
            ' a failed connection, throws and is caught, leaving an empty proxy.
            If Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(regloc).GetValue("ProxyEnable") = 1 Then
                PC.IEProxy = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(regloc).GetValue("ProxyServer")
            Else
                PC.IEProxy = ""
            End If
        Catch ex As Exception
            PC.IEProxy = ""
        End Try

    End Sub

    ''' <summary>
    ''' Writes ProxyEnable, and ProxyServer when needed, into the remote user's hive. A blank or
    ''' whitespace-only string writes ProxyEnable 0 and leaves the old ProxyServer value in place.
    ''' Registry errors are not caught here and go up to proxyset_Click.
    ''' </summary>
    Private Sub SetProxy(ByVal proxyserver As String)
        ' Depends on GetProxy having cached the SID; without it, nothing is written.
        If PC.CurrentUserSID = "" Then
            Exit Sub
        End If
        Dim ProxyEnableValue As Integer
        If Trim(proxyserver) = "" Then
            ProxyEnableValue = 0
        Else
            ProxyEnableValue = 1
        End If
        Dim regloc As String = PC.CurrentUserSID & "\SOFTWARE\Microsoft\Windows\CurrentVersion\Internet Settings"
        Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(regloc, True).SetValue("ProxyEnable", ProxyEnableValue, RegistryValueKind.DWord)
        If ProxyEnableValue = 1 Then
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(regloc, True).SetValue("ProxyServer", proxyserver, RegistryValueKind.String)
        End If
        PC.IEProxy = ie.Text
    End Sub

    ''' <summary>
    ''' Text such as "proxy1:8080" passes the check and "proxy1" is rejected. An empty box passes
    ''' too and turns the proxy off. With alternate credentials, the impersonation is undone in
    ''' Finally even if the write fails.
    ''' </summary>
    Private Sub proxyset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles proxyset.Click
        If ie.Text.Length <> 0 AndAlso InStr(ie.Text, ":") = 0 Then
            MsgBox("proxy server should be in the form:" & vbCrLf & "<server>:<port>")
        Else
            Try
                If AltUserCheckBox.Checked = True Then
                    Dim objUser As New Impersonation
                    If objUser.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) Then
                        Try
                            Call SetProxy(ie.Text)
                        Finally
                            objUser.undoImpersonation()
                        End Try
                    End If
                Else
                    Call SetProxy(ie.Text)
                End If
            Catch ex As Exception
                MsgBox("unable to set proxy" & vbNewLine & ex.Message)
            End Try
        End If
    End Sub
    'os and time---------------------------------------------------------------------------------------------------------------------

#Region " Shares "

    ''' <summary>
    ''' Opens the remembered share as a UNC path, for example "\\pc01\data".
    ''' </summary>
    Private Sub ListView_shares_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView_shares.MouseDoubleClick
        If Share_Name IsNot Nothing Then
            Call openfolder("\\" & PC.Name & "\" & Share_Name)
        End If
    End Sub

    Private Sub ListView_shares_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_shares.MouseHover
        ToolTip2.Show("double click to open selected share", ListView_shares)
    End Sub

    ''' <summary>
    ''' Every row is repainted white and the selected rows get the custom colour, then each is
    ''' deselected. The share variables end up holding the last selected row.
    ''' </summary>
    Private Sub ListView_shares_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_shares.SelectedIndexChanged
        For Each item As ListViewItem In ListView_shares.Items
            item.BackColor = Color.White
            item.ForeColor = Color.Black
        Next
        If Not ListView_shares.SelectedItems Is Nothing Then
            For Each item As ListViewItem In ListView_shares.SelectedItems
                Share_Name = item.SubItems(0).Text
                share_Path = item.SubItems(1).Text
                item.Selected = False
                item.BackColor = ListView_SelectedItem_Colour
                item.ForeColor = Color.White
            Next
            ' Names of two characters, such as "c$", and "admin$" get no delete option; this
            ' matches the administrative disk shares that GetShares lets through.
            If Share_Name.Length = 2 Or Share_Name.ToLower = "admin$" Then
                Me.delete_Share.Enabled = False
                Me.shareMenu_delete.Enabled = False
            Else
                Me.delete_Share.Enabled = True
                Me.shareMenu_delete.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the current share and writes the access to the log.
    ''' </summary>
    Private Sub Button_openshare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_openshare.Click
        Call openfolder("\\" & PC.Name & "\" & Share_Name)
        WriteLog(PC.Name & " - " & Share_Name & " accessed")
    End Sub

    Private Sub addshare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addshare.Click
        ' Shell waits because its last argument is True, so the list refreshes only after the
        ' share wizard started against the remote computer has closed.
        Shell("SHRPUBW.EXE /s " & PC.Name, AppWinStyle.NormalFocus, True)
        Call refreshShares()
    End Sub

    ''' <summary>
    ''' Creates a share through the Win32_Share Create method on the shared wmiConnection scope.
    ''' Type 0 is a disk share and MaximumAllowed is passed as Nothing. Failures are shown in a
    ''' message box.
    ''' </summary>
    Private Sub ShareDir(ByVal Server As String, ByVal path As String, ByVal sharename As String, ByVal description As String)
        Try
            Dim newShare As ManagementClass = New ManagementClass(wmiConnection.wmiScope, New ManagementPath("Win32_Share"), Nothing)
            Dim valueParams As ManagementBaseObject = newShare.GetMethodParameters("Create")
            valueParams("Path") = path
            valueParams("Name") = sharename
            valueParams("Type") = 0
            'max connections
            valueParams("MaximumAllowed") = Nothing
            valueParams("Description") = description
            Dim outParams As ManagementBaseObject = newShare.InvokeMethod("Create", valueParams, Nothing)
        Catch err As Exception
            MsgBox(err.Message)
        End Try
    End Sub

    Private Sub delete_Share_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles delete_Share.Click
        ' Deletes only after the user confirms, then reloads the list so the removed share
        ' disappears.
        If MsgBox("Are you sure you want to delete" & vbCrLf & "the selected share?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "DELETE " & UCase(Share_Name) & " ?") = MsgBoxResult.Yes Then
            DeleteShare(Share_Name)
            refreshShares()
        End If
    End Sub

    ''' <summary>
    ''' The wait cursor stays up while the Explorer window for the share is opened.
    ''' </summary>
    Private Sub shareMenu_open_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles shareMenu_open.Click
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor
        If Share_Name IsNot Nothing Then
            Call openfolder("\\" & PC.Name & "\" & Share_Name)
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Copies the remembered computer, share name and path into a ShareInfo dialog and shows it
    ''' modally.
    ''' </summary>
    Private Sub shareMenu_path_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles shareMenu_path.Click

        Me.Refresh()
        Dim share_form As New ShareInfo
        share_form.txt_PCName.Text = PC.Name
        share_form.txtShareName.Text = Share_Name
        share_form.txtSharePath.Text = share_Path
        share_form.ShowDialog()
    End Sub

    Private Sub shareMenu_add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles shareMenu_add.Click
        Me.Refresh()
        Shell("SHRPUBW.EXE /s " & PC.Name, AppWinStyle.NormalFocus, True)
        refreshShares()
    End Sub

    ''' <summary>
    ''' Does the same as delete_Share_Click, for the list's context menu.
    ''' </summary>
    Private Sub shareMenu_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles shareMenu_delete.Click
        Me.Refresh()
        If MsgBox("Are you sure you want to delete" & vbCrLf & "the selected share?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "DELETE " & UCase(Share_Name) & " ?") = MsgBoxResult.Yes Then
            DeleteShare(Share_Name)
            refreshShares()
        End If
    End Sub

    Private Sub DeleteShare(ByVal sShare As String)

        Dim wmiSharesCollection As ManagementObjectCollection
        Dim wmiShare As ManagementObject
        Try
            ' Backslashes and single quotes are escaped for the WQL string literal, so "my'share"
            ' becomes 'my\'share'. Every matching share is deleted and a log entry is written.
            ' Only ManagementException is caught; it is logged instead of shown.
            wmiSharesCollection = wmi.wmiQuery("SELECT name FROM Win32_Share where name='" & Replace(Replace(sShare, "\", "\\"), "'", "\'") & "'")
            If wmiSharesCollection Is Nothing Then
                Call LostConnection()
                Exit Sub
            End If
            For Each wmiShare In wmiSharesCollection
                wmiShare.Delete()
            Next
            WriteLog(PC.Name & " - Share deleted: " & sShare)
        Catch err As ManagementException
            WriteLog(PC.Name & " - An error occurred deleting share: " & sShare & " - " & err.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list and rebuilds it from ShareDataTable after GetShares has run. Each row shows
    ''' name and path with image index 0.
    ''' </summary>
    Private Sub refreshShares()
        Me.ListView_shares.Items.Clear()
        GetShares()
        If Not ShareDataTable Is Nothing Then
            Dim ShareDataRow As DataRow
            For Each ShareDataRow In ShareDataTable.Rows
                Dim shareitem As ListViewItem
                shareitem = New ListViewItem(New String() {ShareDataRow(0), ShareDataRow(1)}, 0)
                Me.ListView_shares.Items.Add(shareitem)
            Next
            Me.Button_openshare.Enabled = True
        Else
            Me.Button_openshare.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a new two-column table first, so the table exists even when the query fails.
    ''' Exceptions are swallowed and leave whatever rows were added before the error.
    ''' </summary>
    Private Sub GetShares()
        ShareDataTable = New DataTable
        ShareDataTable.Columns.Add(New DataColumn("Name", GetType(String)))
        ShareDataTable.Columns.Add(New DataColumn("Path", GetType(String)))
        Try
            Dim wmiShare As ManagementObject
            Dim wmiSharesCollection As ManagementObjectCollection
            Dim iShareCount As Integer
            iShareCount = 0
            ' Win32_Share type 1 is a print queue, and the two large values are 2147483648 plus 1
            ' and plus 3, the administrative print queue and IPC share. Disk shares, including
            ' administrative ones such as "c$", still pass.
            wmiSharesCollection = wmi.wmiQuery("SELECT name,path FROM Win32_Share WHERE Type <> 1 AND Type <> 2147483651 AND Type <> 2147483649")
            If wmiSharesCollection Is Nothing Then
                Call LostConnection()
                Exit Sub
            End If
            For Each wmiShare In wmiSharesCollection
                iShareCount = iShareCount + 1
                ' The counter is checked before the row is added, so the 50th share stops the loop
                ' and at most 49 rows are kept; the status panel reports the limit.
                If iShareCount >= 50 Then
                    Me.Panel2.Text = "share limit reached"
                    Exit Sub
                End If
                Dim row As DataRow
                row = ShareDataTable.NewRow
                With row
                    ' Names and paths are stored in lower case, and the lower-case name is what
                    ' later gets opened or deleted.
                    .Item("Name") = CStr(wmiShare("Name")).ToLower
                    .Item("Path") = CStr(wmiShare("Path")).ToLower
                End With
                ShareDataTable.Rows.Add(row)
            Next
        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region " Prevent Autoscroll "

    ''' <summary>
    ''' Moving focus onto the list while the pointer is over it, and onto GO_Button when it leaves,
    ''' sends mouse-wheel scrolling to the list only while the pointer is on it.
    ''' </summary>
    Private Sub ListView_Shares_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_shares.MouseEnter
        Me.ListView_shares.Focus()
    End Sub

    Private Sub ListView_Shares_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_shares.MouseLeave
        Me.GO_Button.Focus()
    End Sub
#End Region

    ''' <summary>
    ''' Saves the shown text in currentUser and temporarily shows the last logon. With no last logon
    ''' and a LightGray background, it shows a screen-saver notice. Label_User_MouseLeave restores
    ''' the saved text and clears it.
    ''' </summary>
    Private Sub Label_User_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label_User.MouseEnter
        If Label_User.Text = "" Then Exit Sub
        currentUser = Label_User.Text
        On Error Resume Next
        If PC.LastLogon <> "" Then
            Label_User.Text = "Last User: " & PC.LastLogon
        ElseIf Label_User.BackColor = Color.LightGray Then
            Label_User.Text = "screen saver running"
        End If
    End Sub

    Private Sub Label_User_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label_User.MouseLeave
        If String.IsNullOrEmpty(currentUser) Then Exit Sub
        Label_User.Text = currentUser
        currentUser = String.Empty
    End Sub

    Private Sub Label_User_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label_User.DoubleClick
        If FormCleared = True Then Exit Sub
        If Label_User.Text = "no one is logged on" Then Exit Sub
        If PC.CurrentUserSID = "" Then Exit Sub
        If InStr(Label_User.Text, "\") <> 0 Then
            Label_User.Text = PC.CurrentUserSID
        Else
            Label_User.Text = PC.CurrentUserDomain & "\" & PC.CurrentUser
        End If
    End Sub
    Friend WithEvents RemoteSystemTimer As System.Windows.Forms.Timer

   
    ''' <summary>
    ''' Switches the boot label to the remote computer's current time, which is this machine's clock
    ''' plus PC.TimeOffsetSecs; with an offset of 30, local 10:00:00 shows as 10:00:30. A new
    ''' one-second timer is created and started each time. The second double-click stops it and
    ''' restores the last boot time.
    ''' </summary>
    Private Sub Label_Boot_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Label_Boot.MouseDoubleClick
        If ConnectionExists Then
            If Label_Boot.Text = PC.LastBootTime Then
                Label_Boot.Text = DateTime.Now.AddSeconds(PC.TimeOffsetSecs)
                LabelBoot.Text = "time"
                'set up timer
                RemoteSystemTimer = New Timer
                RemoteSystemTimer.Enabled = True
                RemoteSystemTimer.Interval = 1000
                RemoteSystemTimer.Start()
            Else
                RemoteSystemTimer.Stop()
                RemoteSystemTimer.Enabled = False
                Label_Boot.Text = PC.LastBootTime
                LabelBoot.Text = "last boot"
            End If
        End If
    End Sub
   
End Class
