#Region " Imports "

Imports System.Globalization.CultureInfo
Imports System.ServiceProcess
Imports System.Threading
Imports System.IO
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Net.Dns
Imports System.Runtime.InteropServices
Imports System.Management

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region " Declares "

    'Me.Refresh command
    '[Me.Refresh flushes the update message queue, but otherwise doesn't do anything]

#Region " Services Panel Declarations "
#End Region

#Region " Process Panel Declarations "

    ''' <summary>
    ''' These hold the selected process row as text, and the id is converted to Integer where a
    ''' number is needed.
    ''' </summary>
    Protected Friend pGrid_Name As String
    Protected Friend pGrid_ID As String
    Protected Friend pGrid_Path As String
    Dim ProcDataTable As DataTable
    Dim m_Proc_SortingColumn As ColumnHeader

#End Region

#End Region

#Region " Services Panel Events "
    Private Sub mnuSvcProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSvcProperties.Click
        Refresh()

        'get an instance of the Service Properties dialogue
        Dim P As New SvcInfo                                'dialogue instance
        ' FormLoading stays True while the fields and the combo are filled, and it is cleared only
        ' just before ShowDialog.
        P.FormLoading = True                                'set loading to true

        'fill in the label fields
        P.txtSvcCaption.Text = sGridCaption
        P.txtSvcName.Text = sGridName
        P.txtSvcPath.Text = sGridPath
        P.lblSvcStatus.Text = sGridState
        P.txtDescription.Text = sGridDescription

        'select the combo box item matching the current selected row
        Select Case sGridStartMode
            ' SelectedIndex 0, 1 and 2 must follow the combo's item order of Auto, Manual and
            ' Disabled. Any other start mode sets no index.
            Case "Auto"
                P.svcStartupCombo.SelectedIndex = 0
            Case "Manual"
                P.svcStartupCombo.SelectedIndex = 1
            Case "Disabled"
                P.svcStartupCombo.SelectedIndex = 2
        End Select

        'set the form buttons to their initial values
        Select Case sGridState
            ' Any other state leaves the four buttons at their designer values.
            Case "Running"          'can stop, pause but not start resume
                P.btnSvcStart.Enabled = False
                P.btnSvcStop.Enabled = True
                P.btnSvcPause.Enabled = CBool(sGridCanPause)
                P.btnSvcResume.Enabled = False
            Case "Stopped"          'can start but not stop, pause resume
                P.btnSvcStart.Enabled = True
                P.btnSvcStop.Enabled = False
                P.btnSvcPause.Enabled = False
                P.btnSvcResume.Enabled = False
            Case "Paused"           'can resume but not start stop pause
                P.btnSvcStart.Enabled = False
                P.btnSvcStop.Enabled = False
                P.btnSvcPause.Enabled = False
                P.btnSvcResume.Enabled = True
        End Select

        'setloading completed and show the dialogue
        P.FormLoading = False
        P.ShowDialog()

    End Sub

    Private Sub DeleteServiceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteServiceToolStripMenuItem.Click
        Refresh()
        ' Confirm delete request
        If MsgBox("Are you sure you want to delete" & vbNewLine & "the selected service?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "DELETE  " & UCase(sGridName) & " ?") = MsgBoxResult.Yes Then
            ' The log entry is written only after the user confirms with Yes.
            RemoveService()
            WriteLog(pc.Name & " - delete service: " & sGridName)
        End If
    End Sub

    Private Sub RefreshMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshMenu.Click
        RefreshServices()
    End Sub

    Private Sub AutomaticMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutomaticMenu.Click
        Refresh()
        ' An already checked item is the current mode, so no WMI call is made.
        If AutomaticMenu.Checked = True Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        Try
            ' The grid reports this mode as "Auto", while "Automatic" is passed here.
            Service_ChangeStartMode(sGridName, "Automatic")
            UpdateSelectedService(sGridName)
        Catch ex As Exception
            MsgBox("Startmode change failed:" & vbNewLine & Err.Number & vbNewLine & Err.Description)
        End Try
        Cursor = Cursors.Default
    End Sub

    Private Sub ManualMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ManualMenu.Click
        Refresh()
        If ManualMenu.Checked = True Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        Try
            Service_ChangeStartMode(sGridName, "Manual")
            UpdateSelectedService(sGridName)
        Catch ex As Exception
            MsgBox("Startmode change failed:" & vbNewLine & Err.Number & vbNewLine & Err.Description)
        End Try
        Cursor = Cursors.Default
    End Sub

    Private Sub DisabledMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisabledMenu.Click
        Refresh()
        If DisabledMenu.Checked = True Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        Try
            Service_ChangeStartMode(sGridName, "Disabled")
            UpdateSelectedService(sGridName)
        Catch ex As Exception
            MsgBox("Startmode change failed:" & vbNewLine & Err.Number & vbNewLine & Err.Description)
        End Try
        Cursor = Cursors.Default
    End Sub

    Private Sub GoogleLookupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GoogleLookupToolStripMenuItem.Click
        Refresh()
        'Perform google lookup on selected row
        If sGridName <> "" Then
            'Command to open webpage
            Process.Start("http://www.google.com/search?q=" & sGridName & " service")
        End If
    End Sub

    'sorting by a column of the ListView Services
    Private Sub ListView_Services_ColumnSort(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView_Services.ColumnClick
        ' Get the new sorting column.
        Dim new_sorting_column As ColumnHeader = ListView_Services.Columns(e.Column)
        Dim sort_order As SortOrder
        ' Figure out the new sorting order.
        If m_Svc_SortingColumn Is Nothing Then
            ' New column. Sort ascending.
            sort_order = SortOrder.Ascending
        Else
            ' See if this is the same column.
            If new_sorting_column.Equals(m_Svc_SortingColumn) Then
                ' Same column. Switch the sort order.
                If m_Svc_SortingColumn.Text.StartsWith(".") Then
                    ' A "." prefix means the column is ascending now, so a repeat click makes it
                    ' descending. A " " prefix flips it back to ascending.
                    sort_order = SortOrder.Descending
                Else
                    sort_order = SortOrder.Ascending
                End If
            Else
                ' New column. Sort ascending.
                sort_order = SortOrder.Ascending
            End If

            ' Remove the old sort indicator.
            m_Svc_SortingColumn.Text = m_Svc_SortingColumn.Text.Substring(1)
        End If
        ' Display the new sort order.
        m_Svc_SortingColumn = new_sorting_column
        ' Every sorted header carries a one-character prefix: "." for ascending and " " for
        ' descending. Stripping the old indicator with Substring(1) relies on this, so anything
        ' that sets a sorting column must also add the prefix.
        If sort_order = SortOrder.Ascending Then
            m_Svc_SortingColumn.Text = "." & m_Svc_SortingColumn.Text
        Else
            m_Svc_SortingColumn.Text = " " & m_Svc_SortingColumn.Text
        End If
        ' Create a comparer.
        ListView_Services.ListViewItemSorter = New ListViewComparer(e.Column, sort_order)
        ' Sort.
        ListView_Services.Sort()
    End Sub
#End Region

#Region " Process Panel Events "

    Private Sub ProcessRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProcessRefresh.Click
        RefreshProcesses()
        ' Clearing AcceptButton lets Enter reach ListView_Processes_KeyDown instead of being taken
        ' by a form default button.
        Me.AcceptButton = Nothing
    End Sub

    Private Sub RefreshProcesses()
        'disable controls to prevent multiple parallel instances of WMI queries
        ProcessRefresh.Enabled = False
        proc_wait_panel.Visible = True
        Panel2.Text = "enumerating running processes..."

        ' The header text and m_Proc_SortingColumn are set together to keep the same one-character
        ' prefix rule, marking Name as ascending after a reload.
        ListView_Processes.Columns(0).Text = ".Name"
        m_Proc_SortingColumn = ListView_Processes.Columns(0)

        ' create worker and start processing
        Dim worker As New System.ComponentModel.BackgroundWorker
        With worker
            AddHandler .DoWork, AddressOf GetProcesses
            AddHandler .RunWorkerCompleted, AddressOf ProcessesWorkerCompleted
            .RunWorkerAsync()
        End With

    End Sub

    ''' <summary>
    ''' RunWorkerCompleted is raised on the UI thread, so controls can be updated here. The refresh
    ''' button is re-enabled only here, which keeps one process query running at a time.
    ''' </summary>
    Sub ProcessesWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        'update ui
        FillProcessListView()
        ListView_Processes.Focus()
        proc_wait_panel.Visible = False
        Panel2.Text = "ready"
        ProcessRefresh.Enabled = True
        If e.Error IsNot Nothing Then MsgBox("An error occurred: " & e.Error.Message)
    End Sub

    ''' <summary>
    ''' This runs on the BackgroundWorker thread, so it only builds ProcDataTable and touches no
    ''' control. FillProcessListView reads the table later on the UI thread, and the column order
    ''' here must match the indexes 0 to 4 used there.
    ''' </summary>
    Private Sub GetProcesses(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ProcDataTable = New DataTable
        'define table columns
        With ProcDataTable.Columns
            .Add(New DataColumn("Name", GetType(String)))
            .Add(New DataColumn("ID", GetType(Integer)))
            .Add(New DataColumn("WorkingSetSize", GetType(Integer)))
            .Add(New DataColumn("ExecutablePath", GetType(String)))
            .Add(New DataColumn("CPU", GetType(Integer)))
        End With

        'use a WMI query to get process info
        Dim P As ManagementObject          'wmi objects
        Dim rowProc As DataRow
        Dim objProcessCollection As ManagementObjectCollection = wmi.wmiQuery("SELECT Name, ProcessID, WorkingSetSize, ExecutablePath, KernelModeTime, UserModeTime FROM Win32_Process")

        'if WMI query fails, assume connection lost.
        If objProcessCollection Is Nothing Then
            LostConnection()
            ' ProcDataTable already exists with its columns, so leaving here makes the completed
            ' handler show an empty list.
            Exit Sub
        End If

        'Process WMI objects and write data to processes datagrid
        For Each P In objProcessCollection
            rowProc = ProcDataTable.NewRow
            With rowProc
                .Item("Name") = CType(P("Name"), String)
                .Item("ID") = CType(P("ProcessID"), Integer)
                ' WorkingSetSize arrives in bytes and is shown in KB, so 4,194,304 becomes 4096. The
                ' byte count is read as a Long, so a working set above 2 GB still converts.
                Try
                    .Item("WorkingSetSize") = CType(P("WorkingSetSize"), Long) / 1024
                Catch ex As Exception
                    .Item("WorkingSetSize") = 0
                End Try
                .Item("ExecutablePath") = CType(P("ExecutablePath"), String)
                ' KernelModeTime and UserModeTime count 100-nanosecond units, so dividing their
                ' sum by 10,000,000 gives whole CPU seconds. For example, 25,000,000 + 5,000,000 =
                ' 30,000,000 units shows as 3.
                .Item("CPU") = CType((CType(P("KernelModeTime"), Single) + CType(P("UserModeTime"), Single)) / 10000000, Integer)
            End With
            ProcDataTable.Rows.Add(rowProc)
        Next

    End Sub

    ''' <summary>
    ''' This reads processes for pc.Name through System.Diagnostics instead of WMI. It fills only
    ''' four columns with no CPU column and an empty path, and any failure is shown in a message
    ''' box.
    ''' </summary>
    Private Sub GetProcesses_API()
        ProcDataTable = New DataTable
        'define table columns
        With ProcDataTable.Columns
            .Add(New DataColumn("Name", GetType(String)))
            .Add(New DataColumn("ID", GetType(Integer)))
            .Add(New DataColumn("WorkingSetSize", GetType(Integer)))
            .Add(New DataColumn("ExecutablePath", GetType(String)))
        End With

        Dim rowProc As DataRow
        Dim P As System.Diagnostics.Process

        Try
            Dim Processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses(pc.Name)
            Dim Counter As Integer
            For Counter = 0 To Processes.Length - 1
                P = Processes(Counter)
                rowProc = ProcDataTable.NewRow
                With rowProc
                    .Item("Name") = P.ProcessName
                    .Item("ID") = P.Id
                    .Item("WorkingSetSize") = CType(P.WorkingSet64 / 1024, Integer)
                    .Item("ExecutablePath") = String.Empty
                End With
                ProcDataTable.Rows.Add(rowProc)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Sub FillProcessListView()
        ListView_Processes.Items.Clear()

        Dim imageIndex As Integer
        Dim lvdata As ListViewItem
        Dim itemForeColor As Color

        ' DBNull cannot be converted to String for the ListViewItem, so each empty field gets a
        ' default before the row is used.
        For Each row As DataRow In ProcDataTable.Rows

            'ensure there are no null data feilds
            If row(0) Is System.DBNull.Value Then row(0) = String.Empty  '0 Name
            If row(1) Is System.DBNull.Value Then row(1) = 0             '1 ID 
            If row(2) Is System.DBNull.Value Then row(2) = 0             '2 Working Set Size
            If row(3) Is System.DBNull.Value Then row(3) = String.Empty  '3 Exec path
            If row(4) Is System.DBNull.Value Then row(4) = 0             '4 CPU

            itemForeColor = Color.Black
            ' Image index 2 marks the three protected system processes, and 1 marks every other
            ' process.
            imageIndex = 1
            If row(0).ToLower() = "system" Or row(0).ToLower() = "csrss.exe" Or row(0).ToLower() = "system idle process" Then
                imageIndex = 2
            End If

            'data grid data
            lvdata = New ListViewItem(New String() {row(0), row(1), row(2), row(3), row(4)}, imageIndex, itemForeColor, Color.WhiteSmoke, New Font("Microsoft Sans Serif", 7.5))
            ListView_Processes.Items.Add(lvdata)
        Next

    End Sub

    Public Function ProcessOwnerById(ByVal ProcessID As Integer) As String
        On Error Resume Next
        Dim strUser As String = ""
        Dim strDomain As String = ""

        ' -----------------------
        ' get process owner using win32_process query and invoke 'getowner' method
        ' -----------------------
        Dim objProcessCol As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_Process WHERE ProcessID = '" & ProcessID & "'")
        'if WMI query fails, assume connection lost.
        If objProcessCol Is Nothing Then
            LostConnection()
            ProcessOwnerById = Nothing
            Exit Function
        End If

        Dim strReturn As String()
        Dim objProcess As ManagementObject
        For Each objProcess In objProcessCol
            ' Return the username "GetOwner" method of the Win32_Process component
            strReturn = New String(1) {}                                          'return value array
            ' GetOwner writes its out parameters into this two-slot array: slot 0 gets the user
            ' name and slot 1 the domain.
            objProcess.InvokeMethod("GetOwner", strReturn)                        'invoke getowner method of object
            strUser = strReturn(0)                                                'get username from return value array
            strDomain = strReturn(1)                                              'get domain from return value array
        Next
        ' With no matching process, or with errors skipped by On Error Resume Next, both parts
        ' stay empty and the result is just "\". Nothing is returned only when the query itself
        ' fails.
        ProcessOwnerById = strDomain & "\" & strUser
    End Function

    'this kills the process by via wmi by process id
    Protected Friend Function WMI_Kill_Process(ByVal PID As Integer) As Boolean
        Try
            Dim objProcess As ManagementObject   'wmi objects
            ' Win32_Process.Handle holds the process id as a string. True is returned only for
            ' exactly one match and means Terminate was sent, not that the process ended, which is
            ' why the caller polls. Any exception gives False.
            Dim objProcessCol As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_Process WHERE Handle = '" & PID.ToString & "'")
            If objProcessCol.Count = 1 Then
                For Each objProcess In objProcessCol
                    objProcess.InvokeMethod("Terminate", Nothing)
                Next
                Return True
            Else
                'this shouldnt happen ... but just incase
                Return False
            End If
        Catch ex As Exception
            WriteLog(pc.Name & " - kill process " & PID & " failed: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub ListView_Processes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_Processes.SelectedIndexChanged
        For Each item As System.Windows.Forms.ListViewItem In ListView_Processes.Items
            item.BackColor = Color.WhiteSmoke
            item.ForeColor = Color.Black
        Next
        If Not (ListView_Processes.SelectedItems Is Nothing) Then
            For Each item As ListViewItem In ListView_Processes.SelectedItems
                pGrid_Name = item.SubItems(0).Text
                pGrid_ID = item.SubItems(1).Text
                pGrid_Path = item.SubItems(3).Text

                ' Unselecting the row hides the system highlight so the custom colours show. The
                ' row's values stay in pGrid_* for the menus and dialogs, and with several rows
                ' selected the last one wins.
                item.Selected = False
                item.BackColor = ListView_SelectedItem_Colour
                item.ForeColor = Color.White
            Next
        End If


        procMenuHeader.Text = pGrid_Name
        mnuProcKill.Text = "kill process" & "  " & "[" & pGrid_ID & "]"
        mnuProcGoogle.Text = "google lookup"

        ' FillProcessListView gives these same three names the second icon, so keep both lists
        ' alike. ShowProcessInfoDialog copies mnuProcKill.Enabled, so its kill button follows this
        ' rule too.
        If pGrid_Name.ToLower = "system" Or pGrid_Name.ToLower = "csrss.exe" Or pGrid_Name.ToLower = "system idle process" Then
            'cant kill or google these ...
            mnuProcKill.Enabled = False
            mnuProcGoogle.Enabled = False
        Else
            mnuProcKill.Enabled = True
            mnuProcGoogle.Enabled = True
        End If

        If pGrid_Name.ToLower = "svchost.exe" Then
            svchostMenuItem.Visible = True
        Else
            svchostMenuItem.Visible = False
        End If

        If String.IsNullOrEmpty(pGrid_Path) Then
            mnuCopyPath.Enabled = False
        Else
            mnuCopyPath.Enabled = True
        End If

    End Sub

    'Processes listview double click event to show process info dialogue
    Private Sub ListView_Processes_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView_Processes.MouseDoubleClick
        If Not String.IsNullOrEmpty(pGrid_Name) Then
            ShowProcessInfoDialog()
        End If
    End Sub

    'process listview - press enter key shows process info dialogue
    Private Sub ListView_Processes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListView_Processes.KeyDown
        If e.KeyCode = Keys.Enter Then
            ShowProcessInfoDialog()
        End If
    End Sub

    Private Sub svchostMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles svchostMenuItem.Click
        Dim sl As String = String.Empty
        Dim p As ManagementObject        'object to query
        ' This lists every service whose Win32_Service.ProcessID equals the selected process id.
        ' The menu item is visible only for svchost.exe.
        Dim objServicesCollection As ManagementObjectCollection = wmi.wmiQuery("SELECT Name FROM Win32_Service where ProcessID=" & pGrid_ID)
        If objServicesCollection Is Nothing Then LostConnection() : Exit Sub
        For Each p In objServicesCollection
            sl = sl & CType(p("Name"), String) & vbNewLine
        Next

        svcHostTitile.Text = "svchost  " & "[" & pGrid_ID & "]"
        svchostTextBox.Text = sl
        svchostPanel.Visible = True
    End Sub

    Private Sub btn_closeSvcHost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_closeSvcHost.Click
        ' close svchost panel
        svchostPanel.Visible = False
    End Sub

    'procedure for launching process info dialogue
    Private Sub ShowProcessInfoDialog()
        Dim subFormPoint As Point   'sets point relative to form location

        With subFormPoint
            .X = Me.Location.X + 15
            .Y = Me.Location.Y - 20
            ' The dialog opens 15 pixels right of and 20 above the form, clamped so it never
            ' starts above the top edge.
            If .Y < 0 Then .Y = 0
        End With

        Dim P As New ProcInfo
        P.Location = subFormPoint
        ' Enter closes the dialog the same way Cancel does.
        P.AcceptButton = P.CancelButton
        P.Text = pGrid_Name & " Properties"
        P.txtProcName.Text = pGrid_Name
        P.txtProcPath.Text = pGrid_Path
        P.txtProcPid.Text = pGrid_ID
        P.Button_Kill.Enabled = mnuProcKill.Enabled
        ' The dialog is non-modal and gets copies of the pGrid_* values, so a later selection
        ' change does not alter an open dialog.
        P.Show()
    End Sub

    'processes event - kills a process
    Private Sub mnuProcKill_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProcKill.Click
        Refresh()
        If Not (ListView_Processes.SelectedItems Is Nothing) Then
            Cursor = Cursors.WaitCursor

            If WMI_Kill_Process(pGrid_ID) Then
                Dim proc_running As Boolean = True
                Dim i As Integer = 0

                ' This polls on the UI thread, so the form does not respond while waiting. It
                ' makes at most 11 checks with a 1 second sleep after each, about 11 seconds in
                ' all.
                While proc_running
                    Panel2.Text = "waiting for process to terminate"
                    proc_running = IsProcessRunning(CInt(pGrid_ID))
                    Thread.Sleep(1000)
                    i += 1      'while for max 10 sec
                    If i > 10 Then Exit While
                End While

                ' Only the killed row is removed, without a WMI reload. pGrid_* are cleared so the
                ' menus no longer point at the ended process.
                If proc_running = False Then
                    Panel2.Text = "process terminated"
                    'Refresh the ListView_Processes datagrid on completion
                    For Each item As ListViewItem In ListView_Processes.Items
                        If item.SubItems(1).Text = pGrid_ID Then
                            item.Remove()
                            Exit For
                        End If
                    Next

                    'reset public process variables
                    pGrid_Name = Nothing
                    pGrid_ID = Nothing
                    pGrid_Path = Nothing

                Else
                    Panel2.Text = "process not yet terminated"
                    MsgBox("Process was successfully sent a kill command" & Chr(13) & "but is still running", MsgBoxStyle.Information, "SYNEVEL - Kill Process")
                End If
            Else
                MsgBox("Process kill command failed" & Chr(13) & "see log for details", MsgBoxStyle.Exclamation, "SYNEVEL - Kill Process")
            End If

            Cursor = Cursors.Default
        End If
    End Sub

    Private Sub mnuProcGoogle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProcGoogle.Click
        Refresh()
        ' A failing Process.Start is ignored here, so no error reaches the user.
        On Error Resume Next
        'Perform google lookup on selected row
        If pGrid_Name <> "" Then
            'Command to open webpage
            Process.Start("http://www.google.com/search?q=" & pGrid_Name)

        End If
    End Sub

    Private Sub mnuCopyPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopyPath.Click
        Refresh()
        ' The menu item is enabled only for a non-empty path, because Clipboard.SetText rejects
        ' null or empty text.
        My.Computer.Clipboard.SetText(pGrid_Path)
    End Sub

    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PropertiesToolStripMenuItem.Click
        Refresh()
        ShowProcessInfoDialog()
    End Sub

    Private Sub RefreshToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem.Click
        RefreshProcesses()
        Me.AcceptButton = Nothing
    End Sub

#End Region

#Region " Run New Proceess Events "

    Private Sub RunNewProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunNewProcess.Click

        Cursor = Cursors.WaitCursor

        If interactive.Checked Then
            'launch process using PSEXEC for interactive [-i]
            If psexecpath.Text <> "" Then
                synevelPSEXEC("-d -i " & newprocess.Text, AppWinStyle.Hide, True, "C")
                WriteLog(pc.Name & " - psexec started remote process: " & newprocess.Text)
                ' The short wait gives the new process time to appear before the list is reloaded.
                Thread.Sleep(800)                           'wait a few miliseconds
                ListView_Processes.Items.Clear()            'clear the current processes listview

                RefreshProcesses()                          'refresh processes listview
            Else
                'attempt a scheduled task if no psexec
                Dim result As Integer

                Try

                    ' ScheduleJob returns 0 on failure and the job id otherwise.
                    result = ScheduleJob(pc.Name, newprocess.Text, True, "now")

                    If result = 0 Then
                        WriteLog(pc.Name & " - start remote process failed: " & newprocess.Text)
                        Panel2.Text = "start process failed"
                        ' The cursor is restored here because the early Exit Sub skips the reset
                        ' at the end.
                        Cursor = Cursors.Default ' Normal cursor
                        Exit Sub
                    Else
                        Panel2.Text = "process scheduled with id: " & result
                    End If

                Catch ex As Exception
                    MsgBox("An error occurred: " & ex.Message)
                End Try

                '2k3/xp dont need psexec for interactive winexec
                'problem with vista remains:
                '      - needs psexec to login/logout users after reboot
                '      - needs psexec also to run exes in c:\windows directory (runs from remote profile)

            End If

            'RemoteExec interactive=false
        Else
            'launch process using remoteexec() winmgmt via DCOM [non interactive]
            Dim result As Integer
            Try
                result = RemoteExec(pc.Name, newprocess.Text, False)

                ' A non-zero result is the new process id, and 0 means the start failed.
                If result <> 0 Then
                    Thread.Sleep(900)                       'wait a few miliseconds
                    ListView_Processes.Items.Clear()        ' Clear the current processes listview
                    RefreshProcesses()                      'Refresh the current processes listview
                    WriteLog(pc.Name & " - started remote process: " & newprocess.Text)
                    Panel2.Text = "process started with id: " & result
                Else
                    Panel2.Text = "process execute failed"
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try


        End If

        Cursor = Cursors.Default ' Normal cursor

    End Sub

    Private Sub ScheduleButton_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleButton.Click

        ' A blank command schedules nothing.
        If Trim(newprocess.Text) = "" Then Exit Sub    'nothing to do

        'schedule a remote task to launch a process
        Dim schedule_hour As Integer
        Dim schedule_min As Integer
        Dim new_schedule_hour As Integer
        Dim JobID As Integer
        Dim hourOffset As Integer

        'parse input from scheduletime textbox
        schedule_hour = Split(ScheduleTime.Text, ":")(0)
        schedule_min = Split(ScheduleTime.Text, ":")(1)

        'get offset from utc time
        hourOffset = TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).Hours
        ' ScheduleTime holds a local "HH:mm" time. The hour is shifted by the current UTC offset
        ' before it goes to ScheduleJob, so 14:30 at UTC+2 is sent as "12:30". Only the whole-hour
        ' part of the offset is applied, and the hour wraps into 0-23.
        new_schedule_hour = (schedule_hour - hourOffset + 24) Mod 24      'hour minus offset

        JobID = ScheduleJob(pc.Name, Trim(newprocess.Text), interactive.Checked, new_schedule_hour & ":" & schedule_min)

        If JobID = 0 Then
            MsgBox("error creating scheduled task", MsgBoxStyle.Critical)
        Else
            MsgBox("Scheduled task created successfully." & vbNewLine & "JobID: " & JobID, MsgBoxStyle.Information, "Task Scheduled")
        End If
    End Sub

    Private Sub ScheduleTime_TextChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleTime.TextChanged

        ' The button is enabled only for exactly five characters split by ":" into hour 0–23 and
        ' minute 0–59. ScheduleButton_Click depends on this when it splits the text at ":".
        If ScheduleTime.Text.Length = 5 Then

            'Split the input
            Dim s() As String
            s = Split(ScheduleTime.Text, ":")

            'Check for valid data
            Dim iHour As Integer
            Dim iMin As Integer
            If s.Length <> 2 OrElse Not IsNumeric(s(0)) OrElse Not IsNumeric(s(1)) Then
                'Disable ok button if invalid
                ScheduleButton.Enabled = False
                Exit Sub
            End If
            iHour = s(0)
            iMin = s(1)

            If iHour >= 0 And iHour < 24 Then
                If iMin >= 0 And iMin < 60 Then
                    ScheduleButton.Enabled = True
                Else
                    'Disable ok button if invalid
                    ScheduleButton.Enabled = False
                End If
            Else
                'Disable ok button if invalid
                ScheduleButton.Enabled = False
            End If
        Else
            ScheduleButton.Enabled = False
        End If

    End Sub

#End Region

#Region " Component Designer "

#End Region

#Region " Designer Controls "

    Private WithEvents processes As System.Windows.Forms.TabPage
    Friend WithEvents ProcessRefresh As System.Windows.Forms.Button
    Friend WithEvents interactive As System.Windows.Forms.CheckBox
    Friend WithEvents newprocess As System.Windows.Forms.TextBox
    Friend WithEvents psexecpath As System.Windows.Forms.TextBox
    Friend WithEvents command As System.Windows.Forms.TextBox
    Friend WithEvents ScheduleTime As System.Windows.Forms.TextBox
    Friend WithEvents ScheduleButton As System.Windows.Forms.Button
    Friend WithEvents mnuProcKill As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProcGoogle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyPath As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents procMenuHeader As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ListView_Processes As System.Windows.Forms.ListView
    Friend WithEvents proc_wait_panel As System.Windows.Forms.Panel
    Friend WithEvents svchostMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents svchostPanel As System.Windows.Forms.Panel
    Friend WithEvents svchostTextBox As System.Windows.Forms.TextBox
    Friend WithEvents svcHostTitile As System.Windows.Forms.Label

#End Region

End Class
