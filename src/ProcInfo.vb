''' <summary>
''' The properties of one process, with a kill button that works like the processes menu.
''' </summary>
Public Class ProcInfo
    Inherits Form
    Friend WithEvents txtProcName As TextBox
    Friend WithEvents txtProcPath As TextBox
    Friend WithEvents txtProcPid As TextBox
    Friend WithEvents Button_Kill As Button
    Friend WithEvents btnClose As Button

    Public Sub New()
        DialogFrame(Me, "Process Properties", 420, 130)
        ' Overrides the CenterParent that DialogFrame set, so the window opens at whatever
        ' Location it is given instead of centred on its owner.
        StartPosition = FormStartPosition.Manual
        Caption(Me, 10, 10, "name")
        ' Captions sit at x=10 and boxes at x=80, on rows 24 pixels apart (10, 34, 58).
        txtProcName = Box(Me, "txtProcName", 80, 10, 330)
        Caption(Me, 10, 34, "path")
        txtProcPath = Box(Me, "txtProcPath", 80, 34, 330)
        Caption(Me, 10, 58, "process id")
        txtProcPid = Box(Me, "txtProcPid", 80, 58, 100)
        Button_Kill = Place(Of Button)(Me, "Button_Kill", 255, 96, 75, 23, "Kill")
        btnClose = Place(Of Button)(Me, "btnClose", 335, 96, 75, 23, "Close")
        ' With Cancel as its DialogResult, Close also ends a ShowDialog, and CancelButton maps
        ' Escape to the same button.
        btnClose.DialogResult = DialogResult.Cancel
        CancelButton = btnClose
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Terminates the process, waits up to about ten seconds for it to go, then drops its row.
    ''' </summary>
    Private Sub Button_Kill_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button_Kill.Click
        Dim pid As Integer = CInt(txtProcPid.Text)
        Cursor = Cursors.WaitCursor
        If Not Form1.WMI_Kill_Process(pid) Then
            Cursor = Cursors.Default
            MsgBox("Process kill command failed", MsgBoxStyle.Exclamation, "SYNEVEL - Kill Process")
            Exit Sub
        End If
        Dim running As Boolean = True
        ' Polls up to 11 times (i = 0 to 10) with a one-second sleep after each check that finds
        ' the process alive. The UI thread blocks meanwhile, and a process already gone on the
        ' first check costs no wait.
        For i As Integer = 0 To 10
            running = Form1.IsProcessRunning(pid)
            If Not running Then Exit For
            System.Threading.Thread.Sleep(1000)
        Next
        Cursor = Cursors.Default
        If running Then
            MsgBox("Process was successfully sent a kill command" & Chr(13) & "but is still running", MsgBoxStyle.Information, "SYNEVEL - Kill Process")
            Exit Sub
        End If
        For Each item As ListViewItem In Form1.ListView_Processes.Items
            ' Sub-item 1 holds the pid, compared as text with the box; only the first matching row
            ' is removed.
            If item.SubItems(1).Text = txtProcPid.Text Then
                item.Remove()
                Exit For
            End If
        Next
        ' Reached only when the process is gone; both failure paths return earlier and leave the
        ' dialog open.
        Close()
    End Sub
End Class
