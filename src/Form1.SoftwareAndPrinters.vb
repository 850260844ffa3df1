' Keeps three views of a remote computer, PC, in step with its state: sortable columns in the
' process list, an installed-software inventory and a printer list with add-printer actions. The
' software scan runs on BackgroundWorker_SW. GetSoftware reads the registry Uninstall keys through
' the wmi helper into swDataTable, reporting progress as it goes. RunWorkerCompleted then hands
' the table to FillSwListView, which filters Windows updates by the ShowUpdates checkbox.
' Selecting a list row copies its columns into the swGrid_* fields, which the properties dialog
' and the uninstall menu read afterwards. RefreshPrinters fills printerGrid from WMI and then from
' the user's registry connections. A right-click stores sPrinter and sServer for the printer menu
' handlers.
Imports System.Math
Imports System.DirectoryServices
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Management
Imports Microsoft.Win32


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Events"

#Region "Processes"

    ''' <summary>
    ''' The sort direction is kept in the header text itself: a leading "." means ascending and a
    ''' leading space means descending. Clicking "Name" three times gives ".Name", then " Name",
    ''' then ".Name" again.
    ''' </summary>
    Private Sub ListView_Processes_ColumnSort(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView_Processes.ColumnClick

        'Get clicked column
        Dim col As ColumnHeader = ListView_Processes.Columns(e.Column)

        Dim sort_Order As SortOrder

        ' On the first click ever, no column carries a marker yet, so there is nothing to strip
        ' and the sort starts ascending.
        If m_Proc_SortingColumn Is Nothing Then
            sort_Order = SortOrder.Ascending
        Else
            ' When the same column is clicked again, col and m_Proc_SortingColumn are the same
            ' header. Stripping the marker below therefore leaves plain text, and the new marker
            ' is added to it.
            If col.Equals(m_Proc_SortingColumn) Then
                'Reverse the current sort direction for this column.
                If m_Proc_SortingColumn.Text.StartsWith(".") Then
                    sort_Order = SortOrder.Descending
                Else
                    sort_Order = SortOrder.Ascending
                End If
            Else
                'New column. Sort ascending
                sort_Order = SortOrder.Ascending
            End If

            'Remove sort indicator from old column
            m_Proc_SortingColumn.Text = m_Proc_SortingColumn.Text.Substring(1)
        End If

        'we have a new column. Save it
        m_Proc_SortingColumn = col

        ' The header text always gets exactly one marker character. This is what lets Substring(1)
        ' remove it on the next click.
        If sort_Order = SortOrder.Ascending Then
            m_Proc_SortingColumn.Text = "." + m_Proc_SortingColumn.Text
        Else
            m_Proc_SortingColumn.Text = " " + m_Proc_SortingColumn.Text
        End If

        ' Create a comparer.
        ListView_Processes.ListViewItemSorter = New ListViewComparer(e.Column, sort_Order)
        ' Sort.
        ListView_Processes.Sort()


    End Sub

#End Region

#Region "Software"

    ''' <summary>
    ''' Refresh paints the wait panel at once, before the UI thread goes on to start the worker.
    ''' RunWorkerAsync raises InvalidOperationException if BackgroundWorker_SW is still busy from an
    ''' earlier scan.
    ''' </summary>
    Private Sub software_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles software_button.Click

        swListView.Items.Clear()
        sw_Wait_Panel.Visible = True
        sw_Wait_Panel.Refresh()
        sw_ProgressBar.Value = 0

        BackgroundWorker_SW.RunWorkerAsync()

        ' With no AcceptButton, pressing Return does not click a form default button, so Return on
        ' the focused list can reach swListView_KeyDown.
        AcceptButton = Nothing
        swListView.Focus()

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and touches no controls; it only fills swDataTable and reports
    ''' progress. An exception thrown here ends up in e.Error of RunWorkerCompleted.
    ''' </summary>
    Private Sub GetSoftware(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker_SW.DoWork
        'establish local datatable
        swDataTable = New DataTable
        ' These eight columns, in this order, are what FillSwListView indexes as 0 to 7.
        ' swListView_SelectedIndexChanged reads the same order back as subitems.
        swDataTable.Columns.Add(New DataColumn("name", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("version", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("publisher", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("installdate", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("installlocation", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("uninstallString", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("uninstallSilentString", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("urlinfoabout", GetType(String)))

        Dim Key As String
        Dim result As Array
        Dim ResultX64 As Array
        Dim regkey As String
        Dim name As String
        Dim publisher As String
        Dim installdate As String
        Dim installlocation As String
        Dim version As String
        Dim uninstall As String
        Dim uninstallquiet As String
        Dim infourl As String

        'Use Registry query to get installed software
        Dim RegPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        ' result.Length is read at once, so a Nothing return from RegistryEnumKeys would raise
        ' here and reach e.Error.
        result = wmi.RegistryEnumKeys(PC.Name, RegistryHive.LocalMachine, RegPath)
        Dim icount As Integer = result.Length
        ResultX64 = Nothing
        Dim RegPathX64 As String = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
        ' On 64-bit machines, 32-bit programs are listed under Wow6432Node. icount covers both key
        ' lists, so progress climbs to 100 across both loops and not per loop.
        If PC.x64 Then
            ResultX64 = wmi.RegistryEnumKeys(PC.Name, RegistryHive.LocalMachine, RegPathX64)
            icount = icount + ResultX64.Length
        End If

        ' Each key, kept or skipped, adds 100/icount. With 40 native and 10 Wow6432Node keys,
        ' icount is 50 and each step adds 2. If both lists are empty, no loop body runs, so there
        ' is no division by zero.
        Dim iprogress As Single = 0.0
        For Each Key In result
            regkey = RegPath & "\" & Key
            name = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "DisplayName")
            ' Keys without a DisplayName, such as component entries, are left out of the table but
            ' still count toward progress.
            If Not String.IsNullOrEmpty(name) Then
                version = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "DisplayVersion")
                publisher = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "Publisher")
                installdate = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "InstallDate")
                installlocation = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "InstallLocation")
                uninstall = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "UninstallString")
                uninstallquiet = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "QuietUninstallString")
                infourl = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "URLInfoAbout")
                swDataTable.Rows.Add(name, version, publisher, installdate, installlocation, uninstall, uninstallquiet, infourl)
            End If

            iprogress = iprogress + (100 / icount)
            ' The Single is converted to Integer on the call, with rounding. For three keys,
            ' 33.33, 66.67 and 100 report as 33, 67 and 100.
            BackgroundWorker_SW.ReportProgress(iprogress)

            ' Leaving early keeps the rows gathered so far. e.Cancel is not set, so
            ' RunWorkerCompleted still lists that partial table.
            If BackgroundWorker_SW.CancellationPending = True Then
                Exit Sub
            End If
        Next


        ' ResultX64 stays Nothing when PC.x64 is false, which skips the second pass.
        If Not ResultX64 Is Nothing Then
            Dim XstrKey As String
            For Each XstrKey In ResultX64
                regkey = RegPathX64 & "\" & XstrKey
                name = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "DisplayName")
                If Not String.IsNullOrEmpty(name) Then
                    version = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "DisplayVersion")
                    publisher = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "Publisher")
                    installdate = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "InstallDate")
                    installlocation = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "InstallLocation")
                    uninstall = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "UninstallString")
                    uninstallquiet = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "QuietUninstallString")
                    infourl = wmi.RegistryGetStringValue(PC.Name, RegistryHive.LocalMachine, regkey, "URLInfoAbout")
                    swDataTable.Rows.Add(name, version, publisher, installdate, installlocation, uninstall, uninstallquiet, infourl)
                End If

                iprogress = iprogress + (100 / icount)
                BackgroundWorker_SW.ReportProgress(iprogress)

                If BackgroundWorker_SW.CancellationPending = True Then
                    Exit Sub
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Raised on the UI thread, so the progress bar can be set directly.
    ''' </summary>
    Private Sub BackgroundWorker_SW_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker_SW.ProgressChanged
        'change status and progress bar
        sw_ProgressBar.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Only sets CancellationPending; GetSoftware stops at its next key check. CancelAsync raises
    ''' InvalidOperationException unless WorkerSupportsCancellation is enabled on the worker.
    ''' </summary>
    Private Sub sw_Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles sw_Cancel_Button.Click
        BackgroundWorker_SW.CancelAsync()
    End Sub

    ''' <summary>
    ''' Runs after success, cancellation or an exception alike. The list is filled from whatever
    ''' swDataTable holds before any error message is shown.
    ''' </summary>
    Private Sub BackgroundWorker_SW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker_SW.RunWorkerCompleted
        'fill software listview
        FillSwListView(ShowUpdates.Checked)
        sw_Wait_Panel.Visible = False
        Panel2.Text = "ready."
        If e.Error IsNot Nothing Then MsgBox("An error occurred: " & e.Error.Message)
    End Sub

    ''' <summary>
    ''' Appends to swListView without clearing it, so callers clear the items first. Rows are read
    ''' from the cached swDataTable, not from the remote machine.
    ''' </summary>
    Private Sub FillSwListView(ByVal IncludeUpdates As Boolean)
        'populate software listview
        For Each row As DataRow In swDataTable.Rows
            Dim strArr(7) As String
            If Not row(0) Is DBNull.Value Then
                For i = 0 To 7
                    ' Missing registry values are stored as DBNull and shown as empty cells.
                    If Not row(i) Is DBNull.Value Then
                        strArr(i) = row(i)
                    Else
                        strArr(i) = String.Empty
                    End If
                Next
            End If
            ' The name checks are case-sensitive and need both conditions. "Security Update for
            ' Windows" is hidden unless IncludeUpdates is set, while "windows update" in lower
            ' case is always shown.
            If strArr(0).Contains("Windows") And (strArr(0).Contains("Update") Or strArr(0).Contains("Hotfix")) Then
                If IncludeUpdates Then
                    Dim lvi As New ListViewItem(New String() {strArr(0), strArr(1), strArr(2), strArr(3), strArr(4), strArr(5), strArr(6), strArr(7)})
                    swListView.Items.Add(lvi)
                End If
            Else
                Dim lvi As New ListViewItem(New String() {strArr(0), strArr(1), strArr(2), strArr(3), strArr(4), strArr(5), strArr(6), strArr(7)})
                swListView.Items.Add(lvi)
            End If


        Next

    End Sub


    ''' <summary>
    ''' Reads the same native Uninstall key directly through RegistryKey.OpenRemoteBaseKey instead
    ''' of the wmi helper, without the Wow6432Node pass. It builds a seven-column table with no
    ''' plain uninstall-string column. Remote registry access requires the Remote Registry service
    ''' on the target.
    ''' </summary>
    Private Sub Software_API()

        'establish local datatable
        swDataTable = New DataTable
        swDataTable.Columns.Add(New DataColumn("name", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("version", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("publisher", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("installdate", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("installlocation", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("uninstallSilentString", GetType(String)))
        swDataTable.Columns.Add(New DataColumn("urlinfoabout", GetType(String)))

        'Use Registry query to get installed software
        Dim MyRegKey As RegistryKey
        Dim MySubKeys As Array
        Dim MyRegPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        MyRegKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, PC.Name)
        MySubKeys = MyRegKey.OpenSubKey(MyRegPath).GetSubKeyNames

        For Each s As String In MySubKeys
            Dim regkey As String = MyRegPath & "\" & s
            ' GetValue returns Object and is converted to String implicitly. A missing DisplayName
            ' gives Nothing, and the entry is skipped.
            Dim Name As String = MyRegKey.OpenSubKey(regkey).GetValue("DisplayName")
            If Not String.IsNullOrEmpty(Name) Then
                Dim version As String = MyRegKey.OpenSubKey(regkey).GetValue("DisplayVersion")
                Dim Publisher As String = MyRegKey.OpenSubKey(regkey).GetValue("Publisher")
                Dim InstallDate As String = MyRegKey.OpenSubKey(regkey).GetValue("InstallDate")
                Dim installlocation As String = MyRegKey.OpenSubKey(regkey).GetValue("InstallLocation")
                Dim uninstallquiet As String = MyRegKey.OpenSubKey(regkey).GetValue("QuietUninstallString")
                Dim infourl As String = MyRegKey.OpenSubKey(regkey).GetValue("URLInfoAbout")
                swDataTable.Rows.Add(Name, version, Publisher, InstallDate, installlocation, uninstallquiet, infourl)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows the values swListView_SelectedIndexChanged last stored in the swGrid_* fields.
    ''' StartPosition must be Manual for the offset Location, 20 right and 10 up from the main form,
    ''' to be honoured.
    ''' </summary>
    Private Sub OpenSoftwarePropertiesDialog()
        Dim frmSW As New SwInfo
        frmSW.Location = New System.Drawing.Point(Me.Location.X + 20, Me.Location.Y - 10)
        frmSW.StartPosition = FormStartPosition.Manual
        frmSW.Text = swGrid_Name & " Properties"
        frmSW.swHostname.Text = PC.Name
        frmSW.swOS.Text = PC.OperatingSystem.Replace("(R)", "")
        frmSW.swname.Text = swGrid_Name
        frmSW.swdate.Text = swGrid_Date
        frmSW.swpath.Text = swGrid_Location
        frmSW.swpub.Text = swGrid_Pub
        frmSW.swver.Text = swGrid_version
        frmSW.swuninstall.Text = swGrid_Uninst
        frmSW.swuninstsilent.Text = swGrid_UninstSilent
        ' For MSI entries, a silent command is built from the product code, replacing any registry
        ' value. "MsiExec.exe /I{ABC}" becomes "msiexec /x {ABC} /qn", keeping everything from the
        ' first "{" onward.
        If swGrid_Uninst.ToLower.StartsWith("msiexec") AndAlso swGrid_Uninst.Contains("{") Then
            frmSW.swuninstsilent.Text = "msiexec /x " & swGrid_Uninst.Substring(swGrid_Uninst.IndexOf("{")) & " /qn"
        End If
        If String.IsNullOrEmpty(swGrid_URL) Then
            frmSW.swURL.Text = ""
        Else
            frmSW.swURL.Text = swGrid_URL
        End If
        'disable button if no uninstall string
        frmSW.btnUninstall.Enabled = Not String.IsNullOrEmpty(frmSW.swuninstall.Text)

        ' Show is modeless, so each call opens another independent window.
        frmSW.Show()
    End Sub

    Private Sub mnuSwProps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSwProps.Click

        OpenSoftwarePropertiesDialog()

    End Sub

    Private Sub mnuSwUninst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSwUninst.Click

        ' Uses the uninstall string of the row selected last, not the row under the mouse.
        UninstallSoftware(PC.Name, swGrid_Uninst)

    End Sub

    ''' <summary>
    ''' Applies the same MSI rewrite as OpenSoftwarePropertiesDialog, so the silent form is what
    ''' runs remotely. An empty or Nothing string is passed to RemoteExec unchanged.
    ''' </summary>
    Public Sub UninstallSoftware(ByVal Computer As String, ByVal UninstallString As String)
        If Not String.IsNullOrEmpty(UninstallString) Then
            If UninstallString.ToLower.StartsWith("msiexec") AndAlso UninstallString.Contains("{") Then
                UninstallString = "msiexec /x " & UninstallString.Substring(UninstallString.IndexOf("{")) & " /qn"
            End If
        End If

        ' The confirmation appears only when RemoteExec returns a nonzero value; any other result
        ' shows nothing here.
        If RemoteExec(Computer, UninstallString, False) <> 0 Then
            MsgBox("uninstall initiated successfully", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "SYNEVEL - Software Removal")
        End If

    End Sub

    ''' <summary>
    ''' Selection is drawn by hand. Every row is reset to the normal colours, and each selected item
    ''' is unselected and painted with ListView_SelectedItem_Colour instead. When several items are
    ''' selected, the swGrid_* fields end up holding the last one.
    ''' </summary>
    Private Sub swListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles swListView.SelectedIndexChanged

        Dim lvi As ListViewItem
        For Each lvi In swListView.Items
            lvi.BackColor = Color.WhiteSmoke
            lvi.ForeColor = Color.Black
        Next
        If Not swListView.SelectedItems Is Nothing Then
            Dim lviSelected As ListViewItem
            For Each lviSelected In swListView.SelectedItems
                lviSelected.Selected = False
                lviSelected.BackColor = ListView_SelectedItem_Colour
                lviSelected.ForeColor = Color.White
                ' Subitem indices follow the swDataTable column order: 5 is the uninstall string,
                ' 6 the quiet uninstall string and 7 the info URL.
                swGrid_Name = lviSelected.SubItems(0).Text
                swGrid_version = lviSelected.SubItems(1).Text
                swGrid_Pub = lviSelected.SubItems(2).Text
                swGrid_Date = lviSelected.SubItems(3).Text
                swGrid_Location = lviSelected.SubItems(4).Text
                swGrid_Uninst = lviSelected.SubItems(5).Text
                swGrid_UninstSilent = lviSelected.SubItems(6).Text
                swGrid_URL = lviSelected.SubItems(7).Text
                mnuSwName.Text = swGrid_Name

                'disable uninstall menu if no uninstall string
                If String.IsNullOrEmpty(swGrid_Uninst) Then
                    mnuSwUninst.Enabled = False
                Else
                    mnuSwUninst.Enabled = True
                End If

            Next
        Else
            ' no list view item selected
            swGrid_Name = Nothing
            swGrid_version = Nothing
            swGrid_Pub = Nothing
            swGrid_Date = Nothing
            swGrid_Location = Nothing
            swGrid_Uninst = Nothing
            swGrid_UninstSilent = Nothing
            swGrid_URL = Nothing
        End If
    End Sub


    Private Sub swListView_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles swListView.MouseDoubleClick

        OpenSoftwarePropertiesDialog()

    End Sub

    Private Sub swListView_KeyDown(sender As Object, e As KeyEventArgs) Handles swListView.KeyDown

        If e.KeyCode = Keys.Return Then
            OpenSoftwarePropertiesDialog()
        End If

    End Sub

    ''' <summary>
    ''' Re-filters the already fetched swDataTable, so toggling the checkbox does not query the
    ''' remote machine again.
    ''' </summary>
    Private Sub ShowUpdates_CheckedChanged(sender As Object, e As EventArgs) Handles ShowUpdates.CheckedChanged

        swListView.Items.Clear()
        FillSwListView(ShowUpdates.Checked)

    End Sub

#End Region

#Region "Printers"

    Private Sub printerRefresh_Click(sender As Object, e As EventArgs) Handles printerRefresh.Click
        RefreshPrinters()
    End Sub

    ''' <summary>
    ''' RowTemplate only affects rows added afterwards. WMI printers are therefore tinted
    ''' GreenYellow and registry network connections PaleGoldenrod, which tells the two sources
    ''' apart.
    ''' </summary>
    Private Sub RefreshPrinters()
        Me.Cursor = Cursors.WaitCursor
        printerGrid.Rows.Clear()
        printerGrid.RowTemplate.DefaultCellStyle.BackColor = Color.GreenYellow
        LocalPrinters(PC.Name)
        printerGrid.RowTemplate.DefaultCellStyle = New DataGridViewCellStyle With {.BackColor = Color.PaleGoldenrod}
        ' Without a usable user SID there is no HKEY_USERS path to read, so only the WMI printers
        ' are shown.
        If PC.CurrentUserSID = "error" Or PC.CurrentUserSID = "" Then
            Panel2.Text = "unable to get network printers"
        Else
            ' Impersonation wraps just the registry read and is undone only when it started. If
            ' logon fails, network printers are skipped without a message.
            If AltUserCheckBox.Checked Then
                Dim objImpersonation As New Impersonation
                If objImpersonation.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                    GetNetworkPrinters()
                    objImpersonation.undoImpersonation()
                End If
            Else
                GetNetworkPrinters()
            End If
        End If
        printerGrid.ClearSelection()
        printerGrid.Focus()
        Me.Cursor = Cursors.Default
        addthisprinter.Enabled = True
        AddPrinterButton.Enabled = True
        addthisprinter.BackColor = Color.White

    End Sub

    ''' <summary>
    ''' The query goes through the wmi helper's connection, which is why strComputer is not part of
    ''' the query text.
    ''' </summary>
    Private Sub LocalPrinters(ByVal strComputer As String)
        Dim objPrinter As ManagementObject
        Dim strType As String
        Dim queryCollection As ManagementObjectCollection
        ' populate printer grid with printer info from the remote computer
        queryCollection = wmi.wmiQuery("Select Attributes, Name from Win32_Printer")
        ' A Nothing collection is taken to mean the WMI connection to PC is gone.
        If queryCollection Is Nothing Then
            LostConnection()
            Exit Sub
        End If
        Try
            For Each objPrinter In queryCollection
                ' In Win32_Printer, attribute bit 64 marks a local printer. Column 1 holds "Local"
                ' or "Network" for every row added here.
                If objPrinter("Attributes") And 64 Then strType = "Local" Else strType = "Network"

                printerGrid.Rows.Add(objPrinter("Name"), strType)
            Next objPrinter
        Catch ex As Exception
            Panel2.Text = "error enumerating local printers"
            WriteLog(PC.Name & " - error enumerating local printers. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Connection subkey names are UNC paths with backslashes turned into commas, as
    ''' AddPrinterForCurrent writes them. ",,srv,ptr" splits into "", "", "srv" and "ptr", so column
    ''' 0 gets the printer and column 1 the server.
    ''' </summary>
    Private Sub GetNetworkPrinters()
        Dim MyRegKey As RegistryKey
        Dim MySubKeys As Array
        Dim MyRegPath As String = PC.CurrentUserSID & "\Printers\Connections"
        Dim subkey As String
        Dim Tokens() As String

        Try
            MyRegKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name)
            ' OpenSubKey returns Nothing when the Connections key does not exist. GetSubKeyNames
            ' then throws, and that case is logged like any other failure.
            MySubKeys = MyRegKey.OpenSubKey(MyRegPath).GetSubKeyNames
        Catch ex As Exception
            WriteLog(PC.Name & " - Error returning Network Printer SubKeys for sid: " & PC.CurrentUserSID & ". Error: " & ex.Message)
            Panel2.Text = "error enumerating network printers - see log"
            Exit Sub
        End Try
        For Each subkey In MySubKeys
            Tokens = Split(subkey, ",")
            printerGrid.Rows.Add(Tokens(3), Tokens(2))
        Next
    End Sub

    ''' <summary>
    ''' Right-clicking a cell selects just that cell and stores its row's name and column 1 value
    ''' for the menu items. Clicking outside a cell leaves sPrinter and sServer at their previous
    ''' values.
    ''' </summary>
    Private Sub printerGrid_MouseDown(sender As Object, e As MouseEventArgs) Handles printerGrid.MouseDown
        If e.Button = MouseButtons.Right Then
            Dim ht As DataGridView.HitTestInfo = sender.HitTest(e.X, e.Y)
            If ht.Type = DataGridViewHitTestType.Cell Then
                ptrproperties.Enabled = True
                ptsvrproperties.Enabled = True
                SetPrinterAsDefaultToolStripMenuItem.Enabled = True
                printerGrid.ClearSelection()
                printerGrid.Item(ht.ColumnIndex, ht.RowIndex).Selected = True
                sPrinter = printerGrid.Item(0, ht.RowIndex).Value
                sServer = printerGrid.Item(1, ht.RowIndex).Value
                ' Column 1 holds "Local" or "Network" only for WMI rows, which get the plain
                ' delete item. Rows from registry connections hold a server name and get the
                ' network-delete item.
                If sServer = "Local" Or sServer = "Network" Then
                    DeletePrinterMenu.Enabled = True
                    DeleteNetworkPrinterMenu.Enabled = False
                Else
                    DeletePrinterMenu.Enabled = False
                    DeleteNetworkPrinterMenu.Enabled = True
                End If
                printermenu.Show(printerGrid, New Drawing.Point(e.X, e.Y))
            Else
                ptrproperties.Enabled = False
                ptsvrproperties.Enabled = False
                SetPrinterAsDefaultToolStripMenuItem.Enabled = False
                printermenu.Show(printerGrid, New Drawing.Point(e.X, e.Y))
            End If

        End If
    End Sub

    Private Sub ptrproperties_Click(sender As Object, e As EventArgs) Handles ptrproperties.Click
        ' WMI rows live on PC itself, so the server becomes the computer name. This overwrites
        ' sServer for any handler that reads it before the next right-click.
        If sServer = "Local" Or sServer = "Network" Then sServer = PC.Name
        GetPrinterProperties(sServer, sPrinter)
    End Sub

    Private Sub GetPrinterProperties(strcomputer As String, strprinter As String)
        ' printui /p opens the properties of the printer named by /n as \\computer\printer. Shell
        ' returns without waiting.
        Shell("rundll32 printui.dll, PrintUIEntry /p /n""\\" & strcomputer & "\" & strprinter & """", vbHide)
    End Sub

    Private Sub ptsvrproperties_Click(sender As Object, e As EventArgs) Handles ptsvrproperties.Click
        If sServer = "Local" Or sServer = "Network" Then sServer = PC.Name
        ' /s opens print server properties for the machine in /n, and /t1 picks the zero-based
        ' starting tab.
        Shell("rundll32 printui.dll, PrintUIEntry /s /t1 /n\\" & sServer, vbHide)
    End Sub

    Private Sub addptr_Click(sender As Object, e As EventArgs) Handles addptr.Click
        ' /il starts the add-printer wizard, and /c aims it at the remote computer.
        Shell("rundll32 printui.dll, PrintUIEntry /il /c\\" & PC.Name, vbHide)
        WriteLog(PC.Name & " - Add printer wizard launched")
    End Sub

    Private Sub addnwkptr_Click(sender As Object, e As EventArgs) Handles addnwkptrMenuItem.Click
        addthisprinter.Enabled = True
        AddPrinterButton.Enabled = True
        addthisprinter.BackColor = Color.White
    End Sub

    Private Sub ptrrefresh_Click(sender As Object, e As EventArgs) Handles ptrrefresh.Click
        RefreshPrinters()
    End Sub

    Private Sub AddPrinterButton_Click(sender As Object, e As EventArgs) Handles AddPrinterButton.Click
        ' The text must start with "\\" and contain another "\" between position 3 and the
        ' next-to-last character. "\\srv\ptr" passes because the checked slice is "srv\pt".
        ' "\\srv" and "\\srv\" fail. Math.Max keeps the length from going negative for texts
        ' shorter than three characters.
        If Mid(addthisprinter.Text, 1, 2) <> "\\" Or InStr(Mid(addthisprinter.Text, 3, Math.Max(0, addthisprinter.Text.Length - 3)), "\") = 0 Then
            MsgBox("check syntax. (\\servername\printer)")
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor

        ' All users through printui; otherwise the current user's registry hive, optionally under
        ' alternate credentials.
        If addptr4all.Checked Then 'add printer for all current users
            AddPrinterForAllUsers()
        Else
            If AltUserCheckBox.Checked Then 'add printer for user specified
                Dim objImpersonation As New Impersonation
                If objImpersonation.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                    AddPrinterForCurrent()
                    objImpersonation.undoImpersonation()
                End If
            Else
                AddPrinterForCurrent()
            End If
        End If

        ' The spooler restart, the refresh and the log line below run on every path, even when the
        ' add failed or impersonation did not start.
        restartservice("Spooler")
        RefreshPrinters()

        addthisprinter.BackColor = SystemColors.Control
        addthisprinter.Enabled = False
        AddPrinterButton.Enabled = False
        Me.Cursor = Cursors.Default

        WriteLog(PC.Name & " - Install network printer: " & addthisprinter.Text)

    End Sub

    Private Sub AddPrinterForAllUsers()
        Try
            ' /ga adds the connection for every user of the machine given by /c. Shell waits until
            ' rundll32 has finished.
            Shell("rundll32 printui.dll,PrintUIEntry /ga /c\\" & PC.Name & " /n""" & addthisprinter.Text & """", vbHide, True)
            WriteLog(PC.Name & " - added network printer: " & addthisprinter.Text)
        Catch ex As Exception
            MsgBox("unable to add printer")
            WriteLog(PC.Name & " - add printer for all users failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the per-user connection directly into HKEY_USERS\&lt;SID&gt;\Printers\Connections on
    ''' PC. Missing Printers and Connections keys are created first, and each is opened writable,
    ''' which CreateSubKey requires.
    ''' </summary>
    Private Sub AddPrinterForCurrent()
        Dim MyRegKey As RegistryKey
        Try
            MyRegKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name)
            Dim MySubKey As RegistryKey = MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers")
            Dim connectionKey As String
            If MySubKey Is Nothing Then MyRegKey.OpenSubKey(PC.CurrentUserSID, True).CreateSubKey("Printers")
            MySubKey = MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers\Connections")
            If MySubKey Is Nothing Then MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers", True).CreateSubKey("Connections")
            ' Only the first three backslashes become commas: "\\srv\ptr" gives ",,srv,ptr", and
            ' token 2 is the server "srv". This is the form GetNetworkPrinters splits when reading
            ' connections back.
            connectionKey = Replace(addthisprinter.Text, "\", ",", 1, 3)
            Dim strTokens() As String = Split(connectionKey, ",")
            ' CreateSubKey opens the key when it already exists, so adding the same printer twice
            ' just rewrites its values.
            MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers\Connections", True).CreateSubKey(connectionKey)
            MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers\Connections\" & connectionKey, True).SetValue("Provider", "win32spl.dll", RegistryValueKind.String)
            MyRegKey.OpenSubKey(PC.CurrentUserSID & "\Printers\Connections\" & connectionKey, True).SetValue("Server", strTokens(2), RegistryValueKind.String)
        Catch ex As Exception
            ' A user hive that is not loaded (no SID key) or an unreachable registry ends here.
            MsgBox("unable to add printer")
            WriteLog(PC.Name & " - add printer for current user failed: " & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class
