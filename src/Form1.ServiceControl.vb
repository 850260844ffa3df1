' Lets the user stop, start, restart, delete and reconfigure Windows services listed in
' ListView_Services, and view their properties. Selecting a row copies its columns into the sGrid
' fields and sets up the context-menu items, and the menu and key handlers then act on those
' fields, so a row has to be selected first. Start and stop go through ServiceControl and then
' poll Get_ServiceState about once a second on the UI thread, moving a progress panel and
' refreshing the row through UpdateSelectedService. Deletion and start-mode changes call WMI
' Win32_Service methods; sc.exe and ServiceController give other routes, and two lookup properties
' turn numeric WMI return codes into text.
Imports System.Management
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cached copies of the selected row's columns, filled only by
    ''' ListView_Services_SelectedIndexChanged. They keep their values after the row is deselected,
    ''' so later menu actions and the properties dialog use the last row clicked.
    ''' </summary>
    Dim sGridCaption As String
    Dim sGridName As String
    Dim sGridDescription As String
    Dim sGridCanPause As String
    Dim sGridCanStop As String
    Dim sGridPath As String
    Dim sGridAccount As String

    ''' <summary>
    ''' svcname shows the selected caption. svcstart, svcstop and svcrestart are enabled according
    ''' to the service's state, and the three start-mode items are checked to match its start mode.
    ''' </summary>
    Friend WithEvents svcname As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents svcstop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents svcstart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents svcrestart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutomaticMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ManualMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisabledMenu As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Progress panel shown while a stop or start is awaited. Its label names the action, and the
    ''' bar is filled by the polling loops below.
    ''' </summary>
    Friend WithEvents Panel_SvcAction As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar_SvcAction As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_SvcAction As System.Windows.Forms.Label

    ''' <summary>
    ''' Default property, so it can be read as Form1(code). It maps WMI service return codes 0 to 24
    ''' to short names. Any other code, including the -1 that RemoveService keeps when no service
    ''' matched, gives "Unknown Error".
    ''' </summary>
    Protected Friend Default ReadOnly Property [WMI_ServiceDeleteReturnCode](ByVal code As Integer) As String
        Get
            Select Case code
                Case 0 : Return "Success"
                Case 1 : Return "Not Supported"
                Case 2 : Return "Access Denied"
                Case 3 : Return "Dependent Services Running"
                Case 4 : Return "Invalid Service Control"
                Case 5 : Return "Service Cannot Accept Control"
                Case 6 : Return "Service Not Active"
                Case 7 : Return "Service Request Timeout"
                Case 8 : Return "Unknown Failure"
                Case 9 : Return "Path Not Found"
                Case 10 : Return "Service Already Running"
                Case 11 : Return "Service Database Locked"
                Case 12 : Return "Service Dependency Deleted"
                Case 13 : Return "Service Dependency Failure"
                Case 14 : Return "Service Disabled"
                Case 15 : Return "Service Logon Failure"
                Case 16 : Return "Service Marked For Deletion"
                Case 17 : Return "Service No Thread"
                Case 18 : Return "Status Circular Dependency"
                Case 19 : Return "Status Duplicate Name"
                Case 20 : Return "Status Invalid Name"
                Case 21 : Return "Status Invalid Parameter"
                Case 22 : Return "Status Invalid Service Account"
                Case 23 : Return "Status Service Exists"
                Case 24 : Return "Service Already Paused"
                Case Else : Return "Unknown Error"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gives a sentence for a nonzero WMI service return code. Code 0 has no case and falls to Case
    ''' Else, so callers use it only after checking result &lt;&gt; 0. For example, 2 gives the
    ''' access message and 30 gives "Unknown return code [30]".
    ''' </summary>
    Protected Friend ReadOnly Property [WMI_SvcReturnCodeDefinition](ByVal code As Integer) As String
        Get
            Dim sReturnCode As String = Nothing
            Select Case code
                Case 1 : sReturnCode = "The request is not supported."
                Case 2 : sReturnCode = "The user did not have the necessary access."
                Case 3 : sReturnCode = "The service cannot be started because it depends on other services that are not running."
                Case 4 : sReturnCode = "The requested control code is not valid, or it is unacceptable to the service."
                Case 5 : sReturnCode = "The requested control code cannot be sent to the service because the state of the service."
                Case 6 : sReturnCode = "The service has not been started."
                Case 7 : sReturnCode = "The service did not respond to the start request in a timely fashion."
                Case 8 : sReturnCode = "Unknown failure when starting the service."
                Case 9 : sReturnCode = "The directory path to the service executable was not found."
                Case 10 : sReturnCode = "The service is already running"
                Case 11 : sReturnCode = "The database to add a new service is locked."
                Case 12 : sReturnCode = "A dependency for which this service relies on has been removed from the system."
                Case 13 : sReturnCode = "The service failed to find the service needed from a dependent service."
                Case 14 : sReturnCode = "The service has been disabled from the system."
                Case 15 : sReturnCode = "The service does not have the correct authentication to run on the system."
                Case 16 : sReturnCode = "This service is being removed from the system."
                Case 17 : sReturnCode = "There is no execution thread for the service."
                Case 18 : sReturnCode = "There are circular dependencies when starting the service."
                Case 19 : sReturnCode = "There is a service running under the same name."
                Case 20 : sReturnCode = "There are invalid characters in the name of the service."
                Case 21 : sReturnCode = "Invalid parameters have been passed to the service."
                Case 22 : sReturnCode = "The account, which this service is to run under is either invalid or lacks the permissions to run the service."
                Case 23 : sReturnCode = "The service exists in the database of services available from the system."
                Case 24 : sReturnCode = "The service is currently paused in the system."
                Case Else : sReturnCode = "Unknown return code [" & code & "]"
            End Select
            Return sReturnCode
        End Get
    End Property

    ''' <summary>
    ''' Shared and independent of form state. It binds directly to the Win32_Service instance by its
    ''' key path, runs Delete and returns its ReturnValue, which is 0 on success. It returns -1 when
    ''' the exception message is "not found"; other exceptions are rethrown to the caller.
    ''' </summary>
    Public Shared Function UninstallService(ByVal ServiceName As String) As Integer

        Dim sQuery As String = "Win32_Service.Name='" & ServiceName & "'"
        Dim o As New ManagementObject(New ManagementPath(sQuery))

        ' Invoke the Delete() method for a service 
        Dim result As Integer
        Try
            Dim outparams As ManagementBaseObject = o.InvokeMethod("delete", Nothing, Nothing)
            ' ReturnValue is the method's uint32 result. CInt converts it so it can be compared
            ' with the codes in WMI_ServiceDeleteReturnCode.
            result = CInt(outparams("ReturnValue").Value)
        Catch ex As Exception
            If ex.Message.ToLower.Trim = "not found" OrElse ex.GetHashCode = 41149443 Then
                result = -1
            Else
                Throw ex
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sends a stop through ServiceControl without waiting or showing progress. Only a nonzero
    ''' immediate return code is reported; StopServiceProgress is the variant that also waits for
    ''' the service to reach Stopped.
    ''' </summary>
    Private Sub StopService()
        Dim result As Integer = ServiceControl(sGridName, WMIServiceParameter.StopService)
        If result <> 0 Then MsgBox("There was an error stopping the " & sGridName & " service." & vbCr & WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Service Control Error")
    End Sub

    ''' <summary>
    ''' Start counterpart of StopService. It reports only ServiceControl's immediate result and does
    ''' not poll for Running.
    ''' </summary>
    Public Sub StartService()
        Dim result As Integer = ServiceControl(sGridName, WMIServiceParameter.StartService)
        If result <> 0 Then MsgBox("There was an error starting the " & sGridName & " service." & vbCr & WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Service Control Error")
    End Sub

    ''' <summary>
    ''' Changes the start mode through the WMI ChangeStartMode method on every service returned by a
    ''' name query.
    ''' </summary>
    Protected Friend Sub Service_ChangeStartMode(ByVal servicename As String, ByVal NewStartMode As String)
        'Syntax ChangeStartMode(Service Start mode)
        'service start mode is a String, is one of Automatic, Manual or Disabled.

        If (NewStartMode <> "Automatic") AndAlso (NewStartMode <> "Manual") AndAlso (NewStartMode <> "Disabled") Then
            MsgBox("Invalid service start mode passed")
            Exit Sub
        End If

        Try
            Dim inParams As ManagementBaseObject
            Dim outParams As ManagementBaseObject
            Dim service As ManagementObject
            Dim returnValue As Integer

            ' Backslashes and single quotes in the name are escaped for the quoted WQL string
            ' literal, so a name containing a quote still forms a valid query. A Nothing result is
            ' handled as a lost connection.
            Dim services As ManagementObjectCollection = wmi.wmiQuery("SELECT name FROM Win32_Service Where Name ='" & Replace(Replace(servicename, "\", "\\"), "'", "\'") & "'")
            If services Is Nothing Then
                LostConnection()
                Exit Sub
            End If

            For Each service In services
                inParams = service.GetMethodParameters("ChangeStartMode")
                inParams("StartMode") = NewStartMode
                outParams = service.InvokeMethod("ChangeStartMode", inParams, Nothing)
                ' A nonzero ReturnValue is turned into an exception so that it reaches the single
                ' Catch, which shows the code in a message box titled with the service name.
                If outParams.Properties("ReturnValue").Value <> 0 Then
                    returnValue = Convert.ToInt32(outParams("returnValue"))
                    If returnValue <> 0 Then
                        Throw New Exception("ChangeStartMode method error code " & returnValue)
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("An error occurred: " & vbCr & ex.Message, MsgBoxStyle.Critical, servicename & " startmode change error")
        End Try
    End Sub

    ''' <summary>
    ''' ServiceController route to stopping a service on a named computer. WaitForStatus has no
    ''' timeout here, so the call blocks until the service reports Stopped or an exception is
    ''' raised.
    ''' </summary>
    Private Sub ServiceControlStopService(ByVal SComputer As String, ByVal servicename As String)
        Try
            'Create a service Reference
            Using svcSvc As New ServiceProcess.ServiceController(servicename, SComputer)
                svcSvc.Stop()
                svcSvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            End Using
        Catch ex As Exception
            ' Err is filled by Visual Basic from the caught exception, so this shows that
            ' exception's message and number.
            MsgBox(Err.Description & vbCrLf & "error code: " & Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Start counterpart of ServiceControlStopService. It likewise waits without a timeout, here
    ''' for Running.
    ''' </summary>
    Private Sub ServiceControlStartService(ByVal SComputer As String, ByVal servicename As String)
        Try
            'Create a service Reference
            Using svcSvc As New ServiceProcess.ServiceController(servicename, SComputer)
                svcSvc.Start()

                svcSvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
            End Using
        Catch ex As Exception
            MsgBox(Err.Description & vbCrLf & "error code: " & Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Stops and then starts one service through ServiceController, waiting for each state in turn.
    ''' If Stop throws, for example because the service is not running, the start is skipped.
    ''' Finally disposes the controller whether or not the restart succeeded.
    ''' </summary>
    Private Sub restartservice(ByVal servicename As String)
        Dim svcSvc As New ServiceProcess.ServiceController
        svcSvc.MachineName = pc.Name
        svcSvc.ServiceName = servicename
        Try
            svcSvc.Stop()
            svcSvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
            svcSvc.Start()
            svcSvc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
        Catch ex As Exception
            MsgBox(Err.Description & vbCrLf & "error code: " & Err.Number)
        Finally
            svcSvc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Restarts the service named by the current selection.
    ''' </summary>
    Private Sub restartservice()
        restartservice(sGridName)
    End Sub

    ''' <summary>
    ''' Deletes the selected service through WMI. A running service is stopped first, because
    ''' deletion only goes ahead once the state reads Stopped. On success it removes the service
    ''' from both SvcDataTable and the list view; on failure it shows the short name of the WMI
    ''' code.
    ''' </summary>
    Private Sub RemoveService()
        Panel2.Text = "removing " & sGridName & " service..."
        Me.Cursor = Cursors.WaitCursor
        Try
            If sGridState = "Running" Then
                StopServiceProgress()
            End If
            ' StopServiceProgress returns no status, so the state is read again here. If the
            ' service is still not stopped, the delete is dropped without a message.
            If Get_ServiceState(sGridName) <> "Stopped" Then
                Panel2.Text = "ready"
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            ' Starts at -1 so that, when the query matches no service, the failure message reads
            ' "Unknown Error".
            Dim result As Integer = -1
            Dim services As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM Win32_Service WHERE Name ='" & Replace(Replace(sGridName, "\", "\\"), "'", "\'") & "'")
            If services Is Nothing Then
                LostConnection()
                Exit Sub
            End If

            Dim service As ManagementObject
            Dim OutParams As ManagementBaseObject
            For Each service In services
                OutParams = service.InvokeMethod("Delete", Nothing, Nothing)
                ' If several services matched, only the last Delete's return value is kept.
                result = OutParams.Item("ReturnValue")
            Next

            If result = 0 Then
                Panel2.Text = sGridName.ToLower & " service deleted"

                Dim TableRow As System.Data.DataRow
                ' Matching ignores case. Column 0 of the table is compared here, while column 3 of
                ' the list view holds the name; only the first matching table row is deleted.
                For Each TableRow In SvcDataTable.Rows
                    If TableRow.Item(0).ToString.ToLower = sGridName.ToLower Then
                        TableRow.Delete()
                        Exit For
                    End If
                Next

                Dim oItem As ListViewItem
                For Each oItem In ListView_Services.Items
                    If oItem.SubItems.Item(3).Text.ToLower = sGridName.ToLower Then
                        oItem.Remove()
                    End If
                Next
            Else
                MsgBox("Delete Failed" & vbCr & WMI_ServiceDeleteReturnCode(result), MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            MsgBox(Err.Description & vbCrLf & "error code: " & Err.Number)
        End Try
        Panel2.Text = "ready"
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Overload that applies the start mode to the selected service.
    ''' </summary>
    Private Sub ChangeServiceStartmode_SC(ByVal strStartMode As String)
        ChangeServiceStartmode_SC(sGridName, strStartMode)
    End Sub

    ''' <summary>
    ''' Changes the start mode by running sc.exe against pc.Name. Shell waits for sc to exit, so
    ''' UpdateSelectedService reads the row after the change is made. sc's exit code is not read;
    ''' only an exception from Shell reaches the message box. The log line is written whether or not
    ''' the change succeeded.
    ''' </summary>
    Private Sub ChangeServiceStartmode_SC(ByVal ServiceName As String, ByVal strStartMode As String)
        Try
            ' sc requires the space after "start=". The service name is quoted, so a name with
            ' spaces stays one argument.
            Dim ChangeServiceStartmodeCommand As String = "SC \\" & pc.Name & " config """ & ServiceName & """ start= " & strStartMode
            Shell(ChangeServiceStartmodeCommand, AppWinStyle.Hide, True)
            UpdateSelectedService(ServiceName)
        Catch ex As Exception
            MsgBox(Err.Description & vbCrLf & "error code: " & Err.Number)
        End Try
        WriteLog(pc.Name & " - change startmode to " & strStartMode & "for service: " & ServiceName)
    End Sub

    ''' <summary>
    ''' Resets every row to WhiteSmoke, with green text for Running and red text otherwise. Each
    ''' selected row is then deselected and painted with ListView_SelectedItem_Colour, so the
    ''' highlight comes from this handler rather than the control's own selection.
    ''' </summary>
    Private Sub ListView_Services_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView_Services.SelectedIndexChanged
        Dim item As ListViewItem
        For Each item In ListView_Services.Items
            item.BackColor = Color.WhiteSmoke
            If item.SubItems(1).Text = "Running" Then
                item.ForeColor = Color.DarkGreen
            Else
                item.ForeColor = Color.DarkRed
            End If
        Next
        If ListView_Services.SelectedItems IsNot Nothing Then
            Dim lvitem As ListViewItem
            For Each lvitem In ListView_Services.SelectedItems
                lvitem.Selected = False
                lvitem.BackColor = ListView_SelectedItem_Colour
                lvitem.ForeColor = Color.White
                ' Column order the rest of the file relies on: 0 caption, 1 state, 2 start mode, 3
                ' name, 4 description, 5 can-pause, 6 can-stop, 7 path, 8 account.
                sGridCaption = lvitem.SubItems.Item(0).Text
                sGridState = lvitem.SubItems.Item(1).Text
                sGridStartMode = lvitem.SubItems.Item(2).Text
                sGridName = lvitem.SubItems.Item(3).Text
                sGridDescription = lvitem.SubItems.Item(4).Text
                sGridCanPause = lvitem.SubItems.Item(5).Text
                sGridCanStop = lvitem.SubItems.Item(6).Text
                sGridPath = lvitem.SubItems.Item(7).Text
                sGridAccount = lvitem.SubItems.Item(8).Text
                svcname.Text = sGridCaption
                ' A disabled service gets no start, stop or restart. Otherwise Running allows stop
                ' and restart, Stopped allows only start, and any other state (for example a
                ' pending one) enables all three.
                If sGridStartMode = "Disabled" Then
                    svcstart.Enabled = False
                    svcstop.Enabled = False
                    svcrestart.Enabled = False
                Else
                    Select Case sGridState
                        Case ("Running")
                            svcstart.Enabled = False
                            svcstop.Enabled = True
                            svcrestart.Enabled = True
                        Case ("Stopped")
                            svcstart.Enabled = True
                            svcstop.Enabled = False
                            svcrestart.Enabled = False
                        Case Else
                            svcstart.Enabled = True
                            svcstop.Enabled = True
                            svcrestart.Enabled = True
                    End Select
                End If
                ' The list stores the automatic mode as "Auto". Any mode not matched here leaves
                ' all three items unchecked.
                If sGridStartMode = "Disabled" Then
                    DisabledMenu.Checked = True
                    AutomaticMenu.Checked = False
                    ManualMenu.Checked = False
                ElseIf sGridStartMode = "Auto" Then
                    DisabledMenu.Checked = False
                    AutomaticMenu.Checked = True
                    ManualMenu.Checked = False
                ElseIf sGridStartMode = "Manual" Then
                    DisabledMenu.Checked = False
                    AutomaticMenu.Checked = False
                    ManualMenu.Checked = True
                Else
                    DisabledMenu.Checked = False
                    AutomaticMenu.Checked = False
                    ManualMenu.Checked = False
                End If
            Next
        End If
    End Sub

    Private Sub ListView_Services_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView_Services.MouseDoubleClick
        LoadServicePropertiesForm()
    End Sub

    Private Sub ListView_Services_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListView_Services.KeyDown
        If e.KeyCode = Keys.Return Then LoadServicePropertiesForm()
    End Sub

    ''' <summary>
    ''' Opens SvcInfo modally, filled from the cached selection. FormLoading is True while the
    ''' fields are set and False before the dialog is shown.
    ''' </summary>
    Private Sub LoadServicePropertiesForm()
        Dim frmService As New SvcInfo
        frmService.FormLoading = True
        frmService.txtSvcCaption.Text = sGridCaption
        frmService.txtSvcName.Text = sGridName
        frmService.txtSvcPath.Text = sGridPath
        frmService.lblSvcStatus.Text = sGridState
        frmService.txtSvcAccount.Text = sGridAccount
        frmService.txtDescription.Text = sGridDescription
        ' CBool parses the list's text, so these columns must hold "True" or "False", or another
        ' value CBool accepts, or this throws.
        frmService.CanPause = CBool(sGridCanPause)
        frmService.CanStop = CBool(sGridCanStop)
        frmService.Text = sGridCaption & " Properties"
        ' Maps the start mode to combo index 0, 1 or 2. An unlisted mode leaves the combo's
        ' selection as the designer set it.
        Select Case sGridStartMode
            Case "Auto" : frmService.svcStartupCombo.SelectedIndex = 0
            Case "Manual" : frmService.svcStartupCombo.SelectedIndex = 1
            Case "Disabled" : frmService.svcStartupCombo.SelectedIndex = 2
        End Select
        frmService.FormLoading = False
        frmService.ShowDialog()
    End Sub

#Region " Service Control - WMI "

    ''' <summary>
    ''' The form is repainted before the blocking work starts so the closed menu does not stay on
    ''' screen.
    ''' </summary>
    Private Sub svcstop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles svcstop.Click
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor
        StopServiceProgress()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Stops the selected service and waits up to about 17 seconds for it to report Stopped, all on
    ''' the UI thread. Panel_SvcAction.Refresh forces a paint, since the blocked message loop will
    ''' not repaint the panel on its own.
    ''' </summary>
    Private Sub StopServiceProgress()
        Label_SvcAction.Text = "Stopping " & sGridCaption
        ProgressBar_SvcAction.Value = 0
        Panel_SvcAction.Visible = True
        Panel_SvcAction.Refresh()

        Dim result As Integer = ServiceControl(sGridName, WMIServiceParameter.StopService)
        If result <> 0 Then
            Me.Cursor = Cursors.Default
            MsgBox(WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Error")
            Panel_SvcAction.Visible = False
            Exit Sub
        End If

        ' Allows one second before the first poll. Each poll then adds 6 to the bar over about one
        ' second. The counter ends the loop after the 16th poll, leaving the bar at 96 if the
        ' state never matched.
        Threading.Thread.Sleep(1000)
        Dim sState As String = String.Empty
        Dim sCount As Integer = 0
        Do Until sState = "Stopped"
            ProgressBar_SvcAction.Increment(3)
            sState = Get_ServiceState(sGridName)
            UpdateSelectedService(sGridName)
            Threading.Thread.Sleep(400)
            ProgressBar_SvcAction.Increment(3)
            Threading.Thread.Sleep(600)
            If sCount >= 15 Then Exit Do
            sCount += 1
        Loop

        ' Fills the bar to the end before the panel is hidden. For example, if the service reports
        ' Stopped on the third poll, the bar is at 18, and this loop adds 5 every 10 ms until it
        ' reaches 100.
        Do Until ProgressBar_SvcAction.Value >= 100
            ProgressBar_SvcAction.Increment(5)
            Threading.Thread.Sleep(10)
        Loop

        If sState <> "Stopped" Then
            MsgBox("Unable to stop service within time." & vbCr & vbCr & "Check the event log", MsgBoxStyle.Critical, "Service Stop Failed")
        End If

        Panel_SvcAction.Visible = False
    End Sub

    ''' <summary>
    ''' Same sequence as StopServiceProgress, but it sends a start, waits for Running and fills the
    ''' remaining bar in 20 ms steps.
    ''' </summary>
    Private Sub svcstart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles svcstart.Click
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor

        Label_SvcAction.Text = "Starting " & sGridCaption
        ProgressBar_SvcAction.Value = 0
        Panel_SvcAction.Visible = True
        Panel_SvcAction.Refresh()

        Dim result As Integer = ServiceControl(sGridName, WMIServiceParameter.StartService)
        If result <> 0 Then
            MsgBox(WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Error")
            Me.Cursor = Cursors.Default
            Panel_SvcAction.Visible = False
            Exit Sub
        End If

        Threading.Thread.Sleep(1000)
        Dim sState As String = String.Empty
        Dim sCount As Integer = 0
        Do Until sState = "Running"
            ProgressBar_SvcAction.Increment(3)
            sState = Get_ServiceState(sGridName)
            UpdateSelectedService(sGridName)
            Threading.Thread.Sleep(400)
            ProgressBar_SvcAction.Increment(3)
            Threading.Thread.Sleep(600)
            If sCount >= 15 Then Exit Do
            sCount += 1
        Loop

        Do Until ProgressBar_SvcAction.Value >= 100
            ProgressBar_SvcAction.Increment(5)
            Threading.Thread.Sleep(20)
        Loop

        If sState = "Running" Then

        Else
            MsgBox("Unable to start service within time." & vbCr & vbCr & "Check the event log", MsgBoxStyle.Critical, "Service Start Failed")
        End If

        Panel_SvcAction.Visible = False
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Restart as two timed phases on the same panel. The stop phase must end with Stopped before
    ''' the start is sent; if it times out, only the stop failure is shown. Each phase polls at most
    ''' 16 times, and Me.Refresh keeps the updated row visible while the UI thread sleeps.
    ''' </summary>
    Private Sub svcrestart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles svcrestart.Click
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor
        Panel2.Text = "restarting " & sGridName & ".  please wait..."

        Label_SvcAction.Text = "Stopping " & sGridCaption
        ProgressBar_SvcAction.Value = 0
        Panel_SvcAction.Visible = True
        Panel_SvcAction.Refresh()

        Dim result As Integer = ServiceControl(sGridName, WMIServiceParameter.StopService)
        If result <> 0 Then
            Me.Cursor = Cursors.Default
            MsgBox(WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Error")
            Panel_SvcAction.Visible = False
            Exit Sub
        End If

        Threading.Thread.Sleep(1000)
        Dim sState As String = String.Empty
        Dim sCount As Integer = 0
        Do Until sState = "Stopped"
            ProgressBar_SvcAction.Increment(3)
            sState = Get_ServiceState(sGridName)
            UpdateSelectedService(sGridName)
            Me.Refresh()
            Threading.Thread.Sleep(400)
            ProgressBar_SvcAction.Increment(3)
            Threading.Thread.Sleep(600)
            If sCount >= 15 Then Exit Do
            sCount += 1
        Loop

        Do Until ProgressBar_SvcAction.Value >= 100
            ProgressBar_SvcAction.Increment(5)
            Threading.Thread.Sleep(20)
        Loop

        ' Resets the label and bar so the start phase shows its own progress from zero.
        If sState = "Stopped" Then
            Label_SvcAction.Text = "Starting " & sGridCaption
            ProgressBar_SvcAction.Value = 0
            Panel_SvcAction.Refresh()

            result = ServiceControl(sGridName, WMIServiceParameter.StartService)
            If result <> 0 Then
                MsgBox(WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, "Error")
                Me.Cursor = Cursors.Default
                Panel_SvcAction.Visible = False
                Exit Sub
            End If

            Threading.Thread.Sleep(1000)
            sState = String.Empty
            sCount = 0
            Do Until sState = "Running"
                ProgressBar_SvcAction.Increment(3)
                sState = Get_ServiceState(sGridName)
                UpdateSelectedService(sGridName)
                Me.Refresh()
                Threading.Thread.Sleep(400)
                ProgressBar_SvcAction.Increment(3)
                Threading.Thread.Sleep(600)

                If sCount >= 15 Then Exit Do
                sCount += 1
            Loop

            Do Until ProgressBar_SvcAction.Value >= 100
                ProgressBar_SvcAction.Increment(5)
                Threading.Thread.Sleep(20)
            Loop

            If sState = "Running" Then

            Else
                MsgBox("Unable to start service within time." & vbCr & vbCr & "Check the event log", MsgBoxStyle.Critical, "Service Start Failed")
            End If
        Else
            MsgBox("Unable to stop service within time." & vbCr & vbCr & "Check the event log", MsgBoxStyle.Critical, "Service Stop Failed")
        End If

        ' Reached after both phases, or after a stop timeout. Early exits on a nonzero return code
        ' reset only the cursor and the panel, not this status text.
        Panel2.Text = "ready"
        Panel_SvcAction.Visible = False
        Me.Cursor = Cursors.Default
    End Sub

#End Region

End Class
