''' <summary>
''' The properties of one service. Its buttons and start-mode combo act on the service through
''' Form1 and then follow the state the computer reports.
''' </summary>
Public Class SvcInfo
    Inherits Form
    ''' <summary>True while the opener fills the fields, so the combo does not change the start mode.</summary>
    Public FormLoading As Boolean
    ''' <summary>
    ''' The opener may set these, and ControlService refreshes them from AcceptPause and AcceptStop;
    ''' SetButtons reads both.
    ''' </summary>
    Public CanPause As Boolean
    Public CanStop As Boolean
    Friend WithEvents txtSvcCaption As TextBox
    Friend WithEvents txtSvcName As TextBox
    Friend WithEvents txtSvcPath As TextBox
    Friend WithEvents txtSvcAccount As TextBox
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents lblSvcStatus As Label
    Friend WithEvents svcStartupCombo As ComboBox
    Friend WithEvents btnSvcStart As Button
    Friend WithEvents btnSvcStop As Button
    Friend WithEvents btnSvcPause As Button
    Friend WithEvents btnSvcResume As Button
    Friend WithEvents btnClose As Button

    Public Sub New()
        DialogFrame(Me, "Service Properties", 460, 300)
        Caption(Me, 10, 10, "display name")
        txtSvcCaption = Box(Me, "txtSvcCaption", 110, 10, 340)
        Caption(Me, 10, 34, "service name")
        txtSvcName = Box(Me, "txtSvcName", 110, 34, 340)
        Caption(Me, 10, 58, "description")
        ' Four lines make this box 64 pixels tall (58 to 122), which is why the path row starts at
        ' 126, not 82.
        txtDescription = Box(Me, "txtDescription", 110, 58, 340, True, 4)
        Caption(Me, 10, 126, "path")
        txtSvcPath = Box(Me, "txtSvcPath", 110, 126, 340)
        Caption(Me, 10, 150, "log on as")
        txtSvcAccount = Box(Me, "txtSvcAccount", 110, 150, 340)
        Caption(Me, 10, 176, "startup type")
        svcStartupCombo = Place(Of ComboBox)(Me, "svcStartupCombo", 110, 176, 150, 21)
        svcStartupCombo.DropDownStyle = ComboBoxStyle.DropDownList
        svcStartupCombo.Items.AddRange(New Object() {"Auto", "Manual", "Disabled"})
        Caption(Me, 10, 204, "status")
        lblSvcStatus = Place(Of Label)(Me, "lblSvcStatus", 110, 207, 150, 16)
        btnSvcStart = Place(Of Button)(Me, "btnSvcStart", 110, 232, 75, 23, "Start")
        btnSvcStop = Place(Of Button)(Me, "btnSvcStop", 190, 232, 75, 23, "Stop")
        btnSvcPause = Place(Of Button)(Me, "btnSvcPause", 270, 232, 75, 23, "Pause")
        btnSvcResume = Place(Of Button)(Me, "btnSvcResume", 350, 232, 75, 23, "Resume")
        ' All four start disabled, and SvcInfo_Load takes "all still disabled" to mean the opener
        ' chose no button state.
        For Each b As Button In New Button() {btnSvcStart, btnSvcStop, btnSvcPause, btnSvcResume}
            b.Enabled = False
        Next
        btnClose = Place(Of Button)(Me, "btnClose", 375, 268, 75, 23, "Close")
        btnClose.DialogResult = DialogResult.Cancel
        CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' An opener that set no button state leaves it to the service's status.
    ''' </summary>
    Private Sub SvcInfo_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Any enabled button means the opener decided, so SetButtons is skipped and its choice
        ' stands.
        If Not (btnSvcStart.Enabled Or btnSvcStop.Enabled Or btnSvcPause.Enabled Or btnSvcResume.Enabled) Then SetButtons()
    End Sub

    Private Sub SetButtons()
        ' The status label's text is the only state source. Only the exact strings "Stopped",
        ' "Running" and "Paused" enable anything, and any other text disables all four buttons.
        Dim state As String = lblSvcStatus.Text
        btnSvcStart.Enabled = (state = "Stopped")
        btnSvcStop.Enabled = (state = "Running") AndAlso CanStop
        btnSvcPause.Enabled = (state = "Running") AndAlso CanPause
        btnSvcResume.Enabled = (state = "Paused")
    End Sub

    Private Sub btnSvcStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSvcStart.Click
        ' Start and stop go through Form1.ServiceControl. Its integer result code flows into
        ' ControlService like the pause and resume results.
        ControlService(Form1.ServiceControl(txtSvcName.Text, Form1.WMIServiceParameter.StartService))
    End Sub

    Private Sub btnSvcStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSvcStop.Click
        ControlService(Form1.ServiceControl(txtSvcName.Text, Form1.WMIServiceParameter.StopService))
    End Sub

    Private Sub btnSvcPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSvcPause.Click
        ControlService(InvokeServiceMethod("PauseService"))
    End Sub

    Private Sub btnSvcResume_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSvcResume.Click
        ControlService(InvokeServiceMethod("ResumeService"))
    End Sub

    ''' <summary>
    ''' Pause and resume have no Form1 wrapper; -1 when the service is not found.
    ''' </summary>
    Private Function InvokeServiceMethod(ByVal method As String) As Integer
        ' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is
        ' not doubled again; a'b becomes a\'b inside the WQL string.
        Dim services As ManagementObjectCollection = Form1.wmi.wmiQuery("SELECT Name FROM Win32_Service WHERE Name ='" & txtSvcName.Text.Replace("\", "\\").Replace("'", "\'") & "'")
        ' A Nothing result is treated as a dropped connection and reported to Form1, not as a
        ' missing service.
        If services Is Nothing Then
            Form1.LostConnection()
            Return -1
        End If
        For Each svc As ManagementObject In services
            ' Only the first matching service is used; its ReturnValue is the Win32_Service method
            ' result, 0 for success.
            Return CInt(svc.InvokeMethod(method, Nothing, Nothing)("ReturnValue"))
        Next
        Return -1
    End Function

    Private Sub ControlService(ByVal result As Integer)
        ' Any non-zero code, -1 included, is shown. The refresh below runs whether or not the call
        ' succeeded.
        If result <> 0 Then MsgBox(Form1.WMI_SvcReturnCodeDefinition(result), MsgBoxStyle.Critical, Text)
        Form1.UpdateSelectedService(txtSvcName.Text)
        ' The label must be updated before SetButtons, which decides the buttons from this text.
        lblSvcStatus.Text = Form1.Get_ServiceState(txtSvcName.Text)
        ' The controls a service accepts change with its state (a stopped one accepts none).
        Dim services As ManagementObjectCollection = Form1.wmi.wmiQuery("SELECT AcceptPause, AcceptStop FROM Win32_Service WHERE Name ='" & txtSvcName.Text.Replace("\", "\\").Replace("'", "\'") & "'")
        ' If the query fails, CanPause and CanStop keep their previous values.
        If services IsNot Nothing Then
            For Each svc As ManagementObject In services
                CanPause = CBool(svc("AcceptPause"))
                CanStop = CBool(svc("AcceptStop"))
            Next
        End If
        SetButtons()
    End Sub

    Private Sub svcStartupCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles svcStartupCombo.SelectedIndexChanged
        ' Filling the combo programmatically fires this event, and FormLoading stops that from
        ' writing a start mode back. Index -1 means no selection.
        If FormLoading OrElse svcStartupCombo.SelectedIndex < 0 Then Exit Sub
        ' The array's order must match the combo items: index 0, shown as "Auto", is sent as
        ' "Automatic"; 1 sends "Manual" and 2 sends "Disabled".
        Form1.Service_ChangeStartMode(txtSvcName.Text, New String() {"Automatic", "Manual", "Disabled"}(svcStartupCombo.SelectedIndex))
        ' Only the main list is refreshed; the combo keeps the user's choice.
        Form1.UpdateSelectedService(txtSvcName.Text)
    End Sub
End Class
