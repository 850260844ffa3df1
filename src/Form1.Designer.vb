<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

#Region " Controls the other files do not declare "
    Friend WithEvents ADUserInfoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AddPrinterButton As Button
    Friend WithEvents AlwaysOnTopToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AppendToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BackgroundWorker_SW As System.ComponentModel.BackgroundWorker
    Friend WithEvents BothComputerAndUserToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents ButtonClear As Button
    Friend WithEvents ButtonExit As Button
    Friend WithEvents ClearLogToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ComputerManagementToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConnectOnlyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteServiceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeployToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DisableRDPToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EnableRDPToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EventViewerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ForAllUsersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ForThisUserToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ForceLogoffToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ForcePowerDownToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ForceRebootToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GPMCRSOPReportToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GPResultToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GoogleLookupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GroupPolicyToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InstallAndConnectNoUserPromptToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents InstallAndConnectToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LocalPolicyMenuItem As ToolStripMenuItem
    Friend WithEvents LocalUsersAndGroupsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LockMenu As ToolStripMenuItem
    Friend WithEvents LogOffMenu As ToolStripMenuItem
    Friend WithEvents MSinfoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlyComputerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OnlyUserToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PerformanceMonitorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PicBox As PictureBox
    Friend WithEvents PowerDownToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Prefs_Menu As ToolStripMenuItem
    Friend WithEvents PropertiesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RDPConsoleToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemRegMenuItem As ToolStripMenuItem
    Friend WithEvents RemoteAssistanceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoteDesktopConnectionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ServicesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SetPrinterAsDefaultToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SharedFoldersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolbarEnabled As ToolStripMenuItem
    Friend WithEvents ViewLogToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ViewRecordedDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents WindRegMenuItem As ToolStripMenuItem
    Friend WithEvents admanagement As Button
    Friend WithEvents btn_AddGroup As Button
    Friend WithEvents btn_GetSiteOrg As Button
    Friend WithEvents btn_Monitor As Button
    Friend WithEvents btn_closeSvcHost As Button
    Friend WithEvents cmdToolStripButton As ToolStripButton
    Friend WithEvents downloadpsexec As Button
    Friend WithEvents evntToolStripButton As ToolStripButton
    Friend WithEvents exec As Button
    Friend WithEvents mmcToolStripButton As ToolStripButton
    Friend WithEvents mnuSvcProperties As ToolStripMenuItem
    Friend WithEvents mnuSwProps As ToolStripMenuItem
    Friend WithEvents mnuSwUninst As ToolStripMenuItem
    Friend WithEvents psexecbrowse As Button
    Friend WithEvents rdpToolStripButton As ToolStripButton
    Friend WithEvents regToolStripButton As ToolStripButton
    Friend WithEvents setSiteOrg As Button
    Friend WithEvents shareMenu_add As ToolStripMenuItem
    Friend WithEvents shareMenu_open As ToolStripMenuItem
    Friend WithEvents shareMenu_path As ToolStripMenuItem
    Friend WithEvents stdInbtn As Button
    Friend WithEvents sw_Cancel_Button As Button
    Friend WithEvents usrsToolStripButton As ToolStripButton
    Friend WithEvents vncToolStripButton As ToolStripButton
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents StatusBar1 As StatusBar
    Friend WithEvents Panel3 As StatusBarPanel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents computername As ComboBox
    Friend WithEvents altusername_TextBox As TextBox
    Friend WithEvents notification_label As Label
    Friend WithEvents options As TabPage
    Friend WithEvents SmallIcons As ImageList
    ' menus
    Friend WithEvents FileMenu As ToolStripMenuItem
    Friend WithEvents ViewMenu As ToolStripMenuItem
    Friend WithEvents ActionsMenu As ToolStripMenuItem
    Friend WithEvents PowerMenu As ToolStripMenuItem
    Friend WithEvents GroupPolicyMenu As ToolStripMenuItem
    Friend WithEvents SettingsMenu As ToolStripMenuItem
    Friend WithEvents HelpMenu As ToolStripMenuItem
    Friend WithEvents OperatingSystemToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NetworkToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ServicesToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ProcessesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SoftwareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PrintersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MappedDrivesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MessageToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StartupToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ADUserToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents TestToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ClearHistoryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RemoteControlToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VNCToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TelnetMenu As ToolStripMenuItem
    Friend WithEvents MicrosoftMMCToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MappedDrivesMenu As ToolStripMenuItem
    Friend WithEvents StartUpProgramsMenuItem As ToolStripMenuItem
    Friend WithEvents NetSendMenu As ToolStripMenuItem
    Friend WithEvents ShutDownMenu As ToolStripMenuItem
    Friend WithEvents TurnOffToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RestartToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents GPUpdateToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RSOPReportToolStripMenuItem As ToolStripMenuItem
    ' context menus
    Friend WithEvents shareMenu As ContextMenuStrip
    Friend WithEvents svcMenu As ContextMenuStrip
    Friend WithEvents RefreshMenu As ToolStripMenuItem
    Friend WithEvents procMenu As ContextMenuStrip
    Friend WithEvents swMenu As ContextMenuStrip
    Friend WithEvents mnuSwName As ToolStripMenuItem
    Friend WithEvents printermenu As ContextMenuStrip
    Friend WithEvents ptrproperties As ToolStripMenuItem
    Friend WithEvents ptsvrproperties As ToolStripMenuItem
    Friend WithEvents addptr As ToolStripMenuItem
    Friend WithEvents addnwkptrMenuItem As ToolStripMenuItem
    Friend WithEvents ptrrefresh As ToolStripMenuItem
    Friend WithEvents DeletePrinterMenu As ToolStripMenuItem
    Friend WithEvents DeleteNetworkPrinterMenu As ToolStripMenuItem
    ' os tab
    Friend WithEvents Label_Name As TextBox
    Friend WithEvents Label_Ver As TextBox
    Friend WithEvents button_clock As Button
    Friend WithEvents addshare As Button
    Friend WithEvents adbutton As Button
    ' hardware
    Friend WithEvents HWButton As Button
    ' network tab
    Friend WithEvents domainlabel As Label
    ' services and processes tabs
    Friend WithEvents refreshsvc As Button
    Friend WithEvents RunNewProcess As Button
    ' software tab
    Friend WithEvents swListView As ListView
    Friend WithEvents software_button As Button
    Friend WithEvents ShowUpdates As CheckBox
    Friend WithEvents sw_Wait_Panel As Panel
    Friend WithEvents sw_ProgressBar As ProgressBar
    ' printers tab
    Friend WithEvents printerRefresh As Button
    Friend WithEvents addptr4all As CheckBox
    Friend WithEvents MappedDrivesButton As Button
    ' startup, message, aduser tabs
    Friend WithEvents startupbutton As Button
    Friend WithEvents startupList As ListView
    Friend WithEvents _to As TextBox
    Friend WithEvents msgboxTitle As TextBox
    Friend WithEvents NetSendTextBox As TextBox
    Friend WithEvents sendmessage As Button
    Friend WithEvents userupdate_button As Button
    Friend WithEvents aduserName As TextBox
    Friend WithEvents aduserinfo As TextBox
    ' tools tab
    Friend WithEvents RenameGroupBox As GroupBox
    Friend WithEvents oldname As TextBox
    Friend WithEvents newname As TextBox
    Friend WithEvents joindompass As TextBox
    Friend WithEvents domainroleLabel As Label
    Friend WithEvents renamebutton As Button
    ' test tab
    Friend WithEvents interactively As CheckBox
    Friend WithEvents returnval As TextBox
    Friend WithEvents cmdtorun As TextBox
    Friend WithEvents testbox As TextBox
    ' deploy tab
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents deployfolder As TextBox
    Friend WithEvents deploytarget As TextBox
    Friend WithEvents deploybutton As Button
    ' gpo tab
    Friend WithEvents linkGPResult As LinkLabel
    Friend WithEvents debuglevelLabel As Label
    ' options tab
    Friend WithEvents defHW As CheckBox
    Friend WithEvents defNW As CheckBox
    Friend WithEvents defSV As CheckBox
    Friend WithEvents defPR As CheckBox
    Friend WithEvents RadioButton_regedit As RadioButton
    Friend WithEvents RadioButton_remreg As RadioButton
    Friend WithEvents SettingAltUser As TextBox
    Friend WithEvents SettingAltPass As TextBox
    Friend WithEvents Save_Button As Button
    Friend WithEvents PrefCancel As Button
    ' about tab
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents LinkLabel2 As LinkLabel
    Friend WithEvents aboutOK As Button
    Friend WithEvents Button1 As Button
#End Region

    Private Function AddMenu(ByVal parent As ToolStripItemCollection, ByVal name As String, ByVal text As String) As ToolStripMenuItem
        Dim m As New ToolStripMenuItem(text)
        m.Name = name
        parent.Add(m)
        Return m
    End Function

    Private Function Grid(ByVal parent As Control, ByVal name As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal ParamArray columns As String()) As ListView
        Dim lv As ListView = Place(Of ListView)(parent, name, x, y, w, h)
        lv.View = View.Details
        lv.FullRowSelect = True
        lv.HideSelection = False
        lv.SmallImageList = SmallIcons
        For Each col As String In columns
            lv.Columns.Add(col, 110)
        Next
        Return lv
    End Function

    Private Function WaitPanel(ByVal parent As Control, ByVal name As String, ByVal text As String) As Panel
        Dim p As Panel = Place(Of Panel)(parent, name, 250, 150, 260, 80)
        p.BorderStyle = BorderStyle.FixedSingle
        p.BackColor = Color.LightYellow
        p.Visible = False
        Caption(p, 10, 10, text)
        p.BringToFront()
        Return p
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        SuspendLayout()
        ToolTip1 = New ToolTip(components)
        ToolTip2 = New ToolTip(components)
        SaveFileDialog1 = New SaveFileDialog
        SaveFileDialog1.Filter = "Text files|*.txt|All files|*.*"
        BackgroundWorker_NW = New System.ComponentModel.BackgroundWorker
        BackgroundWorker_SW = New System.ComponentModel.BackgroundWorker
        BackgroundWorker_SW.WorkerReportsProgress = True
        BackgroundWorker_SW.WorkerSupportsCancellation = True
        SmallIcons = New ImageList(components)
        For i As Integer = 0 To 2
            SmallIcons.Images.Add(New Bitmap(16, 16))
        Next

        ' ---- main menu ----
        MenuStrip1 = New MenuStrip
        MenuStrip1.Name = "MenuStrip1"
        FileMenu = AddMenu(MenuStrip1.Items, "FileMenu", "File")
        NewToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "NewToolStripMenuItem", "New Window")
        SaveToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "SaveToolStripMenuItem", "Save Report...")
        AppendToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "AppendToolStripMenuItem", "Append Report...")
        ClearToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "ClearToolStripMenuItem", "Clear")
        ViewLogToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "ViewLogToolStripMenuItem", "View Log")
        ClearLogToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "ClearLogToolStripMenuItem", "Clear Log")
        ExitToolStripMenuItem = AddMenu(FileMenu.DropDownItems, "ExitToolStripMenuItem", "Exit")
        ViewMenu = AddMenu(MenuStrip1.Items, "ViewMenu", "View")
        OperatingSystemToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "OperatingSystemToolStripMenuItem", "Operating System")
        NetworkToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "NetworkToolStripMenuItem", "Hardware / Network")
        ServicesToolStripMenuItem1 = AddMenu(ViewMenu.DropDownItems, "ServicesToolStripMenuItem1", "Services")
        ProcessesToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "ProcessesToolStripMenuItem", "Processes")
        SoftwareToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "SoftwareToolStripMenuItem", "Software")
        PrintersToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "PrintersToolStripMenuItem", "Printers")
        MappedDrivesToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "MappedDrivesToolStripMenuItem", "Mapped Drives")
        StartupToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "StartupToolStripMenuItem", "Startup")
        MessageToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "MessageToolStripMenuItem", "Message")
        ADUserToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "ADUserToolStripMenuItem", "AD User")
        ToolsToolStripMenuItem1 = AddMenu(ViewMenu.DropDownItems, "ToolsToolStripMenuItem1", "Tools")
        TestToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "TestToolStripMenuItem", "Test")
        DeployToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "DeployToolStripMenuItem", "Deploy")
        GroupPolicyToolStripMenuItem = AddMenu(ViewMenu.DropDownItems, "GroupPolicyToolStripMenuItem", "Group Policy")
        ActionsMenu = AddMenu(MenuStrip1.Items, "ActionsMenu", "Actions")
        RemoteControlToolStripMenuItem = AddMenu(ActionsMenu.DropDownItems, "RemoteControlToolStripMenuItem", "Remote Control")
        RemoteDesktopConnectionToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "RemoteDesktopConnectionToolStripMenuItem", "Remote Desktop Connection")
        RDPConsoleToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "RDPConsoleToolStripMenuItem", "RDP Console")
        EnableRDPToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "EnableRDPToolStripMenuItem", "Enable RDP")
        DisableRDPToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "DisableRDPToolStripMenuItem", "Disable RDP")
        VNCToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "VNCToolStripMenuItem", "VNC")
        ConnectOnlyToolStripMenuItem = AddMenu(VNCToolStripMenuItem.DropDownItems, "ConnectOnlyToolStripMenuItem", "Connect Only")
        InstallAndConnectToolStripMenuItem = AddMenu(VNCToolStripMenuItem.DropDownItems, "InstallAndConnectToolStripMenuItem", "Install and Connect")
        InstallAndConnectNoUserPromptToolStripMenuItem = AddMenu(VNCToolStripMenuItem.DropDownItems, "InstallAndConnectNoUserPromptToolStripMenuItem", "Install and Connect (No user prompt)")
        RemoteAssistanceToolStripMenuItem = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "RemoteAssistanceToolStripMenuItem", "Remote Assistance")
        TelnetMenu = AddMenu(RemoteControlToolStripMenuItem.DropDownItems, "TelnetMenu", "Telnet")
        MicrosoftMMCToolStripMenuItem = AddMenu(ActionsMenu.DropDownItems, "MicrosoftMMCToolStripMenuItem", "Admin Programs")
        ComputerManagementToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "ComputerManagementToolStripMenuItem", "Computer Management")
        EventViewerToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "EventViewerToolStripMenuItem", "Event Viewer")
        LocalUsersAndGroupsToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "LocalUsersAndGroupsToolStripMenuItem", "Local Users and Groups")
        ServicesToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "ServicesToolStripMenuItem", "Services")
        SharedFoldersToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "SharedFoldersToolStripMenuItem", "Shared Folders")
        MSinfoToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "MSinfoToolStripMenuItem", "MSinfo")
        WindRegMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "WindRegMenuItem", "Registry Editor")
        RemRegMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "RemRegMenuItem", "Remote Registry Editor")
        PerformanceMonitorToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "PerformanceMonitorToolStripMenuItem", "Performance Monitor")
        ViewRecordedDataToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "ViewRecordedDataToolStripMenuItem", "View Recorded Data")
        ADUserInfoToolStripMenuItem = AddMenu(MicrosoftMMCToolStripMenuItem.DropDownItems, "ADUserInfoToolStripMenuItem", "AD User Info")
        MappedDrivesMenu = AddMenu(ActionsMenu.DropDownItems, "MappedDrivesMenu", "Mapped Drives")
        StartUpProgramsMenuItem = AddMenu(ActionsMenu.DropDownItems, "StartUpProgramsMenuItem", "Startup Programs")
        NetSendMenu = AddMenu(ActionsMenu.DropDownItems, "NetSendMenu", "Send Message")
        PowerMenu = AddMenu(MenuStrip1.Items, "PowerMenu", "Power")
        ShutDownMenu = AddMenu(PowerMenu.DropDownItems, "ShutDownMenu", "Shut Down")
        TurnOffToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "TurnOffToolStripMenuItem", "Turn Off")
        RestartToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "RestartToolStripMenuItem", "Restart")
        ForceRebootToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "ForceRebootToolStripMenuItem", "Force Reboot")
        PowerDownToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "PowerDownToolStripMenuItem", "Power Down")
        ForcePowerDownToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "ForcePowerDownToolStripMenuItem", "Force Power Down")
        LogOffMenu = AddMenu(PowerMenu.DropDownItems, "LogOffMenu", "Log Off")
        ForceLogoffToolStripMenuItem = AddMenu(ShutDownMenu.DropDownItems, "ForceLogoffToolStripMenuItem", "Force Logoff")
        LockMenu = AddMenu(PowerMenu.DropDownItems, "LockMenu", "Lock")
        GroupPolicyMenu = AddMenu(MenuStrip1.Items, "GroupPolicyMenu", "Group Policy")
        GPUpdateToolStripMenuItem = AddMenu(GroupPolicyMenu.DropDownItems, "GPUpdateToolStripMenuItem", "GPUpdate")
        BothComputerAndUserToolStripMenuItem = AddMenu(GPUpdateToolStripMenuItem.DropDownItems, "BothComputerAndUserToolStripMenuItem", "Both Computer and User")
        OnlyComputerToolStripMenuItem = AddMenu(GPUpdateToolStripMenuItem.DropDownItems, "OnlyComputerToolStripMenuItem", "Only Computer")
        OnlyUserToolStripMenuItem = AddMenu(GPUpdateToolStripMenuItem.DropDownItems, "OnlyUserToolStripMenuItem", "Only User")
        LocalPolicyMenuItem = AddMenu(GroupPolicyMenu.DropDownItems, "LocalPolicyMenuItem", "Local Policy")
        GPMCRSOPReportToolStripMenuItem = AddMenu(GroupPolicyMenu.DropDownItems, "GPMCRSOPReportToolStripMenuItem", "GPMC RSOP Report")
        RSOPReportToolStripMenuItem = AddMenu(GroupPolicyMenu.DropDownItems, "RSOPReportToolStripMenuItem", "RSOP Report")
        GPResultToolStripMenuItem = AddMenu(GroupPolicyMenu.DropDownItems, "GPResultToolStripMenuItem", "GPResult")
        SettingsMenu = AddMenu(MenuStrip1.Items, "SettingsMenu", "Settings")
        Prefs_Menu = AddMenu(SettingsMenu.DropDownItems, "Prefs_Menu", "Preferences")
        AlwaysOnTopToolStripMenuItem = AddMenu(SettingsMenu.DropDownItems, "AlwaysOnTopToolStripMenuItem", "Always On Top")
        AlwaysOnTopToolStripMenuItem.CheckOnClick = True
        ToolbarEnabled = AddMenu(SettingsMenu.DropDownItems, "ToolbarEnabled", "Toolbar Enabled")
        ToolbarEnabled.CheckOnClick = True
        ToolbarEnabled.Checked = True
        ClearHistoryToolStripMenuItem = AddMenu(SettingsMenu.DropDownItems, "ClearHistoryToolStripMenuItem", "Clear History")
        HelpMenu = AddMenu(MenuStrip1.Items, "HelpMenu", "Help")
        AboutToolStripMenuItem = AddMenu(HelpMenu.DropDownItems, "AboutToolStripMenuItem", "About")

        ' ---- toolbar ----
        ToolStrip1 = New ToolStrip
        ToolStrip1.Name = "ToolStrip1"
        mmcToolStripButton = New ToolStripButton("Computer Mgmt")
        evntToolStripButton = New ToolStripButton("Events")
        usrsToolStripButton = New ToolStripButton("Users")
        regToolStripButton = New ToolStripButton("Registry")
        cmdToolStripButton = New ToolStripButton("Cmd")
        rdpToolStripButton = New ToolStripButton("RDP")
        vncToolStripButton = New ToolStripButton("VNC")
        ToolStripButton1 = New ToolStripButton("Perf Monitor")
        For Each b As ToolStripButton In New ToolStripButton() {mmcToolStripButton, evntToolStripButton, usrsToolStripButton, regToolStripButton, cmdToolStripButton, rdpToolStripButton, vncToolStripButton, ToolStripButton1}
            b.DisplayStyle = ToolStripItemDisplayStyle.Text
            ToolStrip1.Items.Add(b)
        Next
        mmcToolStripButton.Name = "mmcToolStripButton"
        evntToolStripButton.Name = "evntToolStripButton"
        usrsToolStripButton.Name = "usrsToolStripButton"
        regToolStripButton.Name = "regToolStripButton"
        cmdToolStripButton.Name = "cmdToolStripButton"
        rdpToolStripButton.Name = "rdpToolStripButton"
        vncToolStripButton.Name = "vncToolStripButton"
        ToolStripButton1.Name = "ToolStripButton1"

        ' ---- status bar ----
        StatusBar1 = New StatusBar
        StatusBar1.Name = "StatusBar1"
        StatusBar1.ShowPanels = True
        Panel1 = New StatusBarPanel
        Panel2 = New StatusBarPanel
        Panel3 = New StatusBarPanel
        Panel1.Width = 120
        Panel2.AutoSize = StatusBarPanelAutoSize.Spring
        Panel3.Width = 140
        StatusBar1.Panels.AddRange(New StatusBarPanel() {Panel1, Panel2, Panel3})

        ' ---- computer name row ----
        Caption(Me, 8, 56, "computer")
        computername = Place(Of ComboBox)(Me, "computername", 70, 56, 170, 21)
        GO_Button = Place(Of Button)(Me, "GO_Button", 245, 55, 50, 23, "GO")
        Ping = Place(Of Button)(Me, "Ping", 300, 55, 50, 23, "Ping")
        AltUserCheckBox = Place(Of CheckBox)(Me, "AltUserCheckBox", 360, 56, 75, 21, "alt. user")
        altusername_TextBox = Box(Me, "altusername_TextBox", 435, 56, 150, False)
        ButtonClear = Place(Of Button)(Me, "ButtonClear", 640, 55, 75, 23, "Clear")
        ButtonExit = Place(Of Button)(Me, "ButtonExit", 720, 55, 75, 23, "Exit")
        ButtonClear.BackColor = SystemColors.InactiveCaption
        ButtonExit.BackColor = SystemColors.InactiveCaption
        notification_label = Place(Of Label)(Me, "notification_label", 590, 82, 210, 16)

        ' ---- tabs ----
        Tabholder1 = Place(Of TabControl)(Me, "Tabholder1", 4, 100, 872, 470)
        os = Place(Of TabPage)(Tabholder1, "os", 0, 0, 0, 0, "os")
        network = Place(Of TabPage)(Tabholder1, "network", 0, 0, 0, 0, "hardware / network")
        services = Place(Of TabPage)(Tabholder1, "services", 0, 0, 0, 0, "services")
        processes = Place(Of TabPage)(Tabholder1, "processes", 0, 0, 0, 0, "processes")
        software = Place(Of TabPage)(Tabholder1, "software", 0, 0, 0, 0, "software")
        printers = Place(Of TabPage)(Tabholder1, "printers", 0, 0, 0, 0, "printers")
        startup = Place(Of TabPage)(Tabholder1, "startup", 0, 0, 0, 0, "startup")
        message = Place(Of TabPage)(Tabholder1, "message", 0, 0, 0, 0, "message")
        aduser = Place(Of TabPage)(Tabholder1, "aduser", 0, 0, 0, 0, "ad user")
        tools = Place(Of TabPage)(Tabholder1, "tools", 0, 0, 0, 0, "tools")
        test = Place(Of TabPage)(Tabholder1, "test", 0, 0, 0, 0, "test")
        deploy = Place(Of TabPage)(Tabholder1, "deploy", 0, 0, 0, 0, "deploy")
        gpo = Place(Of TabPage)(Tabholder1, "gpo", 0, 0, 0, 0, "gpo")
        options = Place(Of TabPage)(Tabholder1, "options", 0, 0, 0, 0, "options")
        about = Place(Of TabPage)(Tabholder1, "about", 0, 0, 0, 0, "about")

        ' os tab
        Caption(os, 8, 10, "name")
        Label_Name = Box(os, "Label_Name", 100, 10, 200)
        Caption(os, 8, 34, "ip address")
        Label_IP = Box(os, "Label_IP", 100, 34, 200)
        LabelOS = Place(Of Label)(os, "LabelOS", 8, 61, 92, 16, "operating system")
        LabelOS.AutoSize = True
        Label_OS = Box(os, "Label_OS", 110, 58, 290)
        Caption(os, 8, 82, "service pack")
        Label_SP = Box(os, "Label_SP", 100, 82, 200)
        Caption(os, 8, 106, "version")
        Label_Ver = Box(os, "Label_Ver", 100, 106, 200)
        LabelBoot = Place(Of Label)(os, "LabelBoot", 8, 133, 90, 16, "last boot")
        Label_Boot = Box(os, "Label_Boot", 100, 130, 200)
        button_clock = Place(Of Button)(os, "button_clock", 305, 129, 60, 22, "clock")
        Caption(os, 8, 154, "user")
        Label_User = Box(os, "Label_User", 100, 154, 200)
        comboUsers = Place(Of ComboBox)(os, "comboUsers", 100, 154, 200, 21)
        comboUsers.Visible = False
        comboUsers.BringToFront()
        adbutton = Place(Of Button)(os, "adbutton", 305, 153, 60, 22, "AD user")
        ielabel = Place(Of Label)(os, "ielabel", 8, 181, 90, 16, "ie version")
        ie = Box(os, "ie", 100, 178, 200, False)
        proxyset = Place(Of Button)(os, "proxyset", 305, 177, 60, 22, "set")
        proxyset.Visible = False
        shareMenu = New ContextMenuStrip(components)
        shareMenu_open = AddMenu(shareMenu.Items, "shareMenu_open", "Open")
        shareMenu_path = AddMenu(shareMenu.Items, "shareMenu_path", "Properties")
        shareMenu_add = AddMenu(shareMenu.Items, "shareMenu_add", "Add Share")
        shareMenu_delete = AddMenu(shareMenu.Items, "shareMenu_delete", "Delete Share")
        ListView_shares = Grid(os, "ListView_shares", 420, 10, 370, 330, "share", "path")
        ListView_shares.ContextMenuStrip = shareMenu
        ListView_shares.Columns(1).Width = 240
        Button_openshare = Place(Of Button)(os, "Button_openshare", 420, 345, 80, 23, "open")
        addshare = Place(Of Button)(os, "addshare", 505, 345, 80, 23, "add")
        delete_Share = Place(Of Button)(os, "delete_Share", 590, 345, 80, 23, "delete")

        ' hardware / network tab
        HWButton = Place(Of Button)(network, "HWButton", 8, 8, 110, 23, "hardware")
        Caption(network, 8, 36, "make / model")
        makemodel = Box(network, "makemodel", 100, 36, 250)
        Caption(network, 8, 60, "serial")
        SNoBox = Box(network, "SNoBox", 100, 60, 250)
        Caption(network, 8, 84, "chassis")
        chassis = Box(network, "chassis", 100, 84, 250)
        Caption(network, 8, 108, "ram")
        RAMBox = Box(network, "RAMBox", 100, 108, 250)
        Caption(network, 8, 132, "cpu")
        cpuBox = Box(network, "cpuBox", 100, 132, 250)
        Caption(network, 8, 156, "fixed drives")
        hdCombo = Place(Of ComboBox)(network, "hdCombo", 100, 156, 250, 21)
        hdCombo.DropDownStyle = ComboBoxStyle.DropDownList
        PicBox = Place(Of PictureBox)(network, "PicBox", 100, 181, 250, 14)
        PicBox.BorderStyle = BorderStyle.FixedSingle
        usedspacelabel = Place(Of Label)(network, "usedspacelabel", 100, 197, 250, 16)
        cpu_info_lbl = Place(Of LinkLabel)(network, "cpu_info_lbl", 8, 218, 60, 16, "cpu info")
        mem_inf0_lbl = Place(Of LinkLabel)(network, "mem_inf0_lbl", 75, 218, 70, 16, "memory info")
        video_label = Place(Of LinkLabel)(network, "video_label", 150, 218, 60, 16, "video")
        audio_label = Place(Of LinkLabel)(network, "audio_label", 215, 218, 60, 16, "sound")
        networkupdate = Place(Of Button)(network, "networkupdate", 400, 8, 110, 23, "network")
        Caption(network, 400, 36, "hostname")
        hostname = Box(network, "hostname", 490, 36, 300)
        domainlabel = Place(Of Label)(network, "domainlabel", 400, 63, 85, 16, "domain")
        domain = Box(network, "domain", 490, 60, 300)
        Caption(network, 400, 84, "adapter")
        AdaptorID = Box(network, "AdaptorID", 490, 84, 300)
        AdaptorID.Multiline = True
        AdaptorID.Height = 34
        Caption(network, 400, 120, "mac address")
        macaddress = Box(network, "macaddress", 490, 120, 300)
        Label1 = Place(Of Label)(network, "Label1", 400, 147, 85, 16, "ip address")
        ipaddress = Box(network, "ipaddress", 490, 144, 150, False)
        Label2 = Place(Of Label)(network, "Label2", 400, 171, 85, 16, "subnet")
        subnet = Box(network, "subnet", 490, 168, 150, False)
        Caption(network, 400, 192, "gateway")
        gateway = Box(network, "gateway", 490, 192, 150, False)
        lblDhcp = Place(Of Label)(network, "lblDhcp", 400, 218, 240, 16)
        dhcpbutton = Place(Of Button)(network, "dhcpbutton", 650, 144, 140, 23, "switch to dhcp")
        staticbutton = Place(Of Button)(network, "staticbutton", 650, 168, 140, 23, "set static address")
        Caption(network, 400, 240, "dns servers")
        dnsservers = Box(network, "dnsservers", 490, 240, 200, False)
        staticdnsbutton = Place(Of Button)(network, "staticdnsbutton", 695, 239, 95, 22, "set dns")
        Caption(network, 400, 264, "dns suffix")
        suffix = Box(network, "suffix", 490, 264, 200, False)
        primdnssetbutton = Place(Of Button)(network, "primdnssetbutton", 695, 263, 95, 22, "set suffix")
        Caption(network, 400, 290, "search list")
        sfxlist = Place(Of ListBox)(network, "sfxlist", 490, 290, 200, 80)
        sfx1 = Box(network, "sfx1", 490, 374, 200, False)
        sfx_add_button = Place(Of Button)(network, "sfx_add_button", 695, 373, 95, 22, "add")
        sfx_delete = Place(Of Button)(network, "sfx_delete", 695, 290, 95, 22, "delete")
        dnssearchbutton = Place(Of Button)(network, "dnssearchbutton", 695, 316, 95, 22, "save list")
        information = Place(Of RadioButton)(network, "information", 8, 250, 200, 20, "information")
        information.Visible = False
        nw_Wait_Panel = WaitPanel(network, "nw_Wait_Panel", "reading network settings...")

        ' services tab
        svcMenu = New ContextMenuStrip(components)
        svcname = AddMenu(svcMenu.Items, "svcname", "")
        svcname.Font = New Font(svcname.Font, FontStyle.Bold)
        svcstart = AddMenu(svcMenu.Items, "svcstart", "Start")
        svcstop = AddMenu(svcMenu.Items, "svcstop", "Stop")
        svcrestart = AddMenu(svcMenu.Items, "svcrestart", "Restart")
        startmode = AddMenu(svcMenu.Items, "startmode", "Start Mode")
        AutomaticMenu = AddMenu(startmode.DropDownItems, "AutomaticMenu", "Automatic")
        ManualMenu = AddMenu(startmode.DropDownItems, "ManualMenu", "Manual")
        DisabledMenu = AddMenu(startmode.DropDownItems, "DisabledMenu", "Disabled")
        mnuSvcProperties = AddMenu(svcMenu.Items, "mnuSvcProperties", "Properties")
        DeleteServiceToolStripMenuItem = AddMenu(svcMenu.Items, "DeleteServiceToolStripMenuItem", "Delete Service")
        GoogleLookupToolStripMenuItem = AddMenu(svcMenu.Items, "GoogleLookupToolStripMenuItem", "Google Lookup")
        RefreshMenu = AddMenu(svcMenu.Items, "RefreshMenu", "Refresh")
        refreshsvc = Place(Of Button)(services, "refreshsvc", 8, 8, 100, 23, "refresh")
        ListView_Services = Grid(services, "ListView_Services", 8, 36, 785, 400, "Name", "State", "Startup", "Service", "Description", "Accept Pause", "Accept Stop", "Path", "Account")
        ListView_Services.Columns(0).Width = 220
        ListView_Services.ContextMenuStrip = svcMenu
        svc_wait_panel = WaitPanel(services, "svc_wait_panel", "reading services...")
        Panel_SvcAction = WaitPanel(services, "Panel_SvcAction", "")
        Label_SvcAction = Place(Of Label)(Panel_SvcAction, "Label_SvcAction", 10, 10, 240, 16)
        ProgressBar_SvcAction = Place(Of ProgressBar)(Panel_SvcAction, "ProgressBar_SvcAction", 10, 40, 238, 20)
        ProgressBar_SvcAction.Maximum = 100

        ' processes tab
        procMenu = New ContextMenuStrip(components)
        procMenuHeader = AddMenu(procMenu.Items, "procMenuHeader", "")
        procMenuHeader.Font = New Font(procMenuHeader.Font, FontStyle.Bold)
        mnuProcKill = AddMenu(procMenu.Items, "mnuProcKill", "kill process")
        mnuProcGoogle = AddMenu(procMenu.Items, "mnuProcGoogle", "google lookup")
        mnuCopyPath = AddMenu(procMenu.Items, "mnuCopyPath", "copy path")
        svchostMenuItem = AddMenu(procMenu.Items, "svchostMenuItem", "services in this svchost")
        PropertiesToolStripMenuItem = AddMenu(procMenu.Items, "PropertiesToolStripMenuItem", "properties")
        RefreshToolStripMenuItem = AddMenu(procMenu.Items, "RefreshToolStripMenuItem", "refresh")
        ProcessRefresh = Place(Of Button)(processes, "ProcessRefresh", 8, 8, 100, 23, "refresh")
        ListView_Processes = Grid(processes, "ListView_Processes", 8, 36, 785, 340, "Name", "ID", "Memory (KB)", "Path", "CPU (s)")
        ListView_Processes.Columns(3).Width = 300
        ListView_Processes.ContextMenuStrip = procMenu
        Caption(processes, 8, 384, "command")
        newprocess = Box(processes, "newprocess", 70, 384, 330, False)
        interactive = Place(Of CheckBox)(processes, "interactive", 410, 384, 90, 21, "interactive")
        RunNewProcess = Place(Of Button)(processes, "RunNewProcess", 505, 383, 70, 23, "run")
        Caption(processes, 585, 387, "at (HH:mm)")
        ScheduleTime = Box(processes, "ScheduleTime", 655, 384, 50, False)
        ScheduleButton = Place(Of Button)(processes, "ScheduleButton", 710, 383, 80, 23, "schedule")
        ScheduleButton.Enabled = False
        proc_wait_panel = WaitPanel(processes, "proc_wait_panel", "reading processes...")
        svchostPanel = Place(Of Panel)(processes, "svchostPanel", 450, 60, 300, 260)
        svchostPanel.BorderStyle = BorderStyle.FixedSingle
        svchostPanel.BackColor = Color.LightYellow
        svchostPanel.Visible = False
        svcHostTitile = Place(Of Label)(svchostPanel, "svcHostTitile", 8, 8, 200, 16)
        svchostTextBox = Box(svchostPanel, "svchostTextBox", 8, 30, 282, 190)
        svchostTextBox.Multiline = True
        svchostTextBox.Height = 190
        svchostTextBox.ScrollBars = ScrollBars.Vertical
        btn_closeSvcHost = Place(Of Button)(svchostPanel, "btn_closeSvcHost", 215, 226, 75, 23, "close")
        svchostPanel.BringToFront()

        ' software tab
        swMenu = New ContextMenuStrip(components)
        mnuSwName = AddMenu(swMenu.Items, "mnuSwName", "")
        mnuSwName.Font = New Font(mnuSwName.Font, FontStyle.Bold)
        mnuSwProps = AddMenu(swMenu.Items, "mnuSwProps", "Properties")
        mnuSwUninst = AddMenu(swMenu.Items, "mnuSwUninst", "Uninstall")
        software_button = Place(Of Button)(software, "software_button", 8, 8, 100, 23, "software")
        ShowUpdates = Place(Of CheckBox)(software, "ShowUpdates", 120, 9, 200, 21, "show windows updates")
        swListView = Grid(software, "swListView", 8, 36, 785, 400, "Name", "Version", "Publisher", "Install Date", "Location", "Uninstall", "Quiet Uninstall", "URL")
        swListView.Columns(0).Width = 260
        swListView.ContextMenuStrip = swMenu
        sw_Wait_Panel = WaitPanel(software, "sw_Wait_Panel", "reading installed software...")
        sw_ProgressBar = Place(Of ProgressBar)(sw_Wait_Panel, "sw_ProgressBar", 10, 30, 238, 18)
        sw_Cancel_Button = Place(Of Button)(sw_Wait_Panel, "sw_Cancel_Button", 173, 52, 75, 23, "cancel")

        ' printers tab
        printermenu = New ContextMenuStrip(components)
        ptrproperties = AddMenu(printermenu.Items, "ptrproperties", "Printer Properties")
        ptsvrproperties = AddMenu(printermenu.Items, "ptsvrproperties", "Print Server Properties")
        SetPrinterAsDefaultToolStripMenuItem = AddMenu(printermenu.Items, "SetPrinterAsDefaultToolStripMenuItem", "Set as Default")
        DeletePrinterMenu = AddMenu(printermenu.Items, "DeletePrinterMenu", "Delete Printer")
        DeleteNetworkPrinterMenu = AddMenu(printermenu.Items, "DeleteNetworkPrinterMenu", "Delete Network Printer")
        ForThisUserToolStripMenuItem = AddMenu(DeleteNetworkPrinterMenu.DropDownItems, "ForThisUserToolStripMenuItem", "For This User")
        ForAllUsersToolStripMenuItem = AddMenu(DeleteNetworkPrinterMenu.DropDownItems, "ForAllUsersToolStripMenuItem", "For All Users")
        addptr = AddMenu(printermenu.Items, "addptr", "Add Printer Wizard")
        addnwkptrMenuItem = AddMenu(printermenu.Items, "addnwkptrMenuItem", "Add Network Printer")
        ptrrefresh = AddMenu(printermenu.Items, "ptrrefresh", "Refresh")
        printerRefresh = Place(Of Button)(printers, "printerRefresh", 8, 8, 100, 23, "printers")
        printerGrid = Place(Of DataGridView)(printers, "printerGrid", 8, 36, 440, 330)
        printerGrid.Columns.Add("printer", "printer")
        printerGrid.Columns.Add("server", "type / server")
        printerGrid.Columns(0).Width = 250
        printerGrid.AllowUserToAddRows = False
        printerGrid.ReadOnly = True
        printerGrid.RowHeadersVisible = False
        Caption(printers, 8, 374, "\\server\printer")
        addthisprinter = Box(printers, "addthisprinter", 110, 374, 200, False)
        addthisprinter.Enabled = False
        AddPrinterButton = Place(Of Button)(printers, "AddPrinterButton", 315, 373, 60, 23, "add")
        AddPrinterButton.Enabled = False
        addptr4all = Place(Of CheckBox)(printers, "addptr4all", 380, 374, 90, 21, "all users")
        MappedDrivesButton = Place(Of Button)(printers, "MappedDrivesButton", 460, 8, 110, 23, "mapped drives")
        mappings = Place(Of ListBox)(printers, "mappings", 460, 36, 330, 200)
        Caption(printers, 460, 244, "letter")
        addmappeddrive_letter = Box(printers, "addmappeddrive_letter", 510, 244, 30, False)
        addmappeddrive_letter.MaxLength = 2
        Caption(printers, 460, 268, "path")
        addmappeddrive_path = Box(printers, "addmappeddrive_path", 510, 268, 280, False)
        addmappeddrive_button = Place(Of Button)(printers, "addmappeddrive_button", 510, 294, 80, 23, "add")
        addmappeddrive_button.Enabled = False
        deletemappeddrive = Place(Of Button)(printers, "deletemappeddrive", 595, 294, 80, 23, "delete")
        deletemappeddrive.Enabled = False

        ' startup tab
        startupbutton = Place(Of Button)(startup, "startupbutton", 8, 8, 100, 23, "startup")
        startupList = Grid(startup, "startupList", 8, 36, 785, 400, "Name", "Command", "Location", "User")
        startupList.Columns(1).Width = 350

        ' message tab
        Caption(message, 8, 10, "to")
        _to = Box(message, "_to", 80, 10, 250)
        Caption(message, 8, 36, "title")
        msgboxTitle = Box(message, "msgboxTitle", 80, 36, 400, False)
        Caption(message, 8, 62, "message")
        NetSendTextBox = Box(message, "NetSendTextBox", 80, 62, 400, False)
        NetSendTextBox.Multiline = True
        NetSendTextBox.Height = 150
        sendmessage = Place(Of Button)(message, "sendmessage", 405, 218, 75, 23, "send")

        ' ad user tab
        Caption(aduser, 8, 10, "user")
        aduserName = Box(aduser, "aduserName", 80, 10, 200, False)
        userupdate_button = Place(Of Button)(aduser, "userupdate_button", 290, 9, 75, 23, "look up")
        admanagement = Place(Of Button)(aduser, "admanagement", 370, 9, 110, 23, "AD management")
        admanagement.Visible = False
        aduserinfo = Box(aduser, "aduserinfo", 8, 40, 600)
        aduserinfo.Multiline = True
        aduserinfo.Height = 380
        aduserinfo.ScrollBars = ScrollBars.Vertical

        ' tools tab
        Caption(tools, 8, 10, "domain group")
        groupToAdd = Box(tools, "groupToAdd", 100, 10, 200, False)
        btn_AddGroup = Place(Of Button)(tools, "btn_AddGroup", 305, 9, 150, 23, "add to Administrators")
        Caption(tools, 8, 40, "site")
        sitename = Box(tools, "sitename", 100, 40, 200, False)
        Caption(tools, 8, 64, "org")
        org = Place(Of ComboBox)(tools, "org", 100, 64, 200, 21)
        btn_GetSiteOrg = Place(Of Button)(tools, "btn_GetSiteOrg", 305, 39, 70, 23, "get")
        setSiteOrg = Place(Of Button)(tools, "setSiteOrg", 380, 39, 70, 23, "set")
        btn_Monitor = Place(Of Button)(tools, "btn_Monitor", 8, 96, 120, 23, "monitor (EDID)")
        RenameGroupBox = Place(Of GroupBox)(tools, "RenameGroupBox", 8, 130, 450, 150, "rename computer")
        Caption(RenameGroupBox, 8, 20, "name")
        oldname = Box(RenameGroupBox, "oldname", 110, 20, 200)
        domainroleLabel = Place(Of Label)(RenameGroupBox, "domainroleLabel", 315, 23, 130, 16)
        Caption(RenameGroupBox, 8, 46, "new name")
        newname = Box(RenameGroupBox, "newname", 110, 46, 200, False)
        Caption(RenameGroupBox, 8, 72, "domain password")
        joindompass = Box(RenameGroupBox, "joindompass", 110, 72, 200, False)
        joindompass.UseSystemPasswordChar = True
        renamebutton = Place(Of Button)(RenameGroupBox, "renamebutton", 110, 100, 75, 23, "rename")

        ' test tab
        Caption(test, 8, 10, "command")
        command = Box(test, "command", 80, 10, 350, False)
        copy = Place(Of CheckBox)(test, "copy", 440, 10, 60, 21, "copy")
        interactively = Place(Of CheckBox)(test, "interactively", 505, 10, 100, 21, "interactively")
        exec = Place(Of Button)(test, "exec", 610, 9, 60, 23, "exec")
        returnval = Box(test, "returnval", 680, 10, 100)
        Caption(test, 8, 40, "local cmd")
        cmdtorun = Box(test, "cmdtorun", 80, 40, 350, False)
        Button4 = Place(Of Button)(test, "Button4", 440, 39, 100, 23, "command window")
        stdInbtn = Place(Of Button)(test, "stdInbtn", 545, 39, 100, 23, "std in")
        Button2 = Place(Of Button)(test, "Button2", 650, 39, 65, 23, "print log")
        Button3 = Place(Of Button)(test, "Button3", 720, 39, 70, 23, "screenshot")
        testbox = Box(test, "testbox", 8, 70, 785, False)
        testbox.Multiline = True
        testbox.Height = 360
        testbox.ScrollBars = ScrollBars.Vertical

        ' deploy tab
        Caption(deploy, 8, 10, "local folder")
        deployfolder = Box(deploy, "deployfolder", 100, 10, 400, False)
        Caption(deploy, 8, 36, "remote folder")
        deploytarget = Box(deploy, "deploytarget", 100, 36, 400, False)
        deploytarget.Text = "C:\deploy"
        deploybutton = Place(Of Button)(deploy, "deploybutton", 505, 35, 75, 23, "copy")
        ProgressBar1 = Place(Of ProgressBar)(deploy, "ProgressBar1", 8, 66, 572, 20)

        ' gpo tab
        Caption(gpo, 8, 10, "debug setting")
        debuglevelLabel = Place(Of Label)(gpo, "debuglevelLabel", 100, 13, 400, 16)
        linkGPResult = Place(Of LinkLabel)(gpo, "linkGPResult", 8, 40, 150, 16, "gpresult for the user")

        ' options tab
        defHW = Place(Of CheckBox)(options, "defHW", 8, 10, 200, 21, "load hardware at connect")
        defNW = Place(Of CheckBox)(options, "defNW", 8, 34, 200, 21, "load network at connect")
        defSV = Place(Of CheckBox)(options, "defSV", 8, 58, 200, 21, "load services at connect")
        defPR = Place(Of CheckBox)(options, "defPR", 8, 82, 200, 21, "load processes at connect")
        RadioButton_regedit = Place(Of RadioButton)(options, "RadioButton_regedit", 250, 10, 200, 21, "regedit")
        RadioButton_remreg = Place(Of RadioButton)(options, "RadioButton_remreg", 250, 34, 200, 21, "remote registry editor")
        Caption(options, 8, 116, "alternative user")
        SettingAltUser = Box(options, "SettingAltUser", 120, 116, 200, False)
        Caption(options, 8, 140, "password")
        SettingAltPass = Box(options, "SettingAltPass", 120, 140, 200, False)
        SettingAltPass.UseSystemPasswordChar = True
        Caption(options, 8, 170, "psexec")
        psexecpath = Box(options, "psexecpath", 120, 170, 330, False)
        psexecbrowse = Place(Of Button)(options, "psexecbrowse", 455, 169, 70, 23, "browse")
        downloadpsexec = Place(Of Button)(options, "downloadpsexec", 530, 169, 80, 23, "download")
        Save_Button = Place(Of Button)(options, "Save_Button", 8, 204, 75, 23, "save")
        PrefCancel = Place(Of Button)(options, "PrefCancel", 90, 204, 75, 23, "cancel")

        ' about tab
        version = Place(Of Label)(about, "version", 8, 10, 400, 16)
        LinkLabel1 = Place(Of LinkLabel)(about, "LinkLabel1", 8, 40, 250, 16, "helpdesk@support.example")
        LinkLabel2 = Place(Of LinkLabel)(about, "LinkLabel2", 8, 64, 250, 16, "www.homepage.example")
        aboutOK = Place(Of Button)(about, "aboutOK", 8, 96, 75, 23, "OK")
        Button1 = Place(Of Button)(about, "Button1", 90, 96, 75, 23, "back")

        Controls.Add(ToolStrip1)
        Controls.Add(MenuStrip1)
        Controls.Add(StatusBar1)
        MainMenuStrip = MenuStrip1
        AcceptButton = GO_Button
        ClientSize = New Size(880, 600)
        Name = "Form1"
        Text = "SYNEVEL"
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
