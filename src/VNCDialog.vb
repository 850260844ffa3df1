''' <summary>
''' Asks how to reach the computer over VNC. The item order matters to Form1: item 2, connecting
''' to a server already there, is removed when none runs.
''' </summary>
Public Class VNCDialog
    Inherits Form
    Public IsWMIConnected As Boolean
    Public IsLoggedOn As Boolean
    Friend WithEvents vncCombo As ComboBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Sub New()
        DialogFrame(Me, "VNC", 330, 90)
        vncCombo = Place(Of ComboBox)(Me, "vncCombo", 10, 12, 310, 21)
        vncCombo.DropDownStyle = ComboBoxStyle.DropDownList
        vncCombo.Items.AddRange(New Object() {"Install VNC and connect", "Install VNC and connect (No user prompt)", "Connect to existing VNC server"})
        btnOK = Place(Of Button)(Me, "btnOK", 165, 55, 75, 23, "OK")
        btnOK.DialogResult = DialogResult.OK
        btnCancel = Place(Of Button)(Me, "btnCancel", 245, 55, 75, 23, "Cancel")
        btnCancel.DialogResult = DialogResult.Cancel
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Installing needs the WMI connection. With nobody logged on there is nobody to accept the
    ''' prompt, so the no-prompt install is offered first.
    ''' </summary>
    Private Sub VNCDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsWMIConnected Then
            vncCombo.Items.Remove("Install VNC and connect")
            vncCombo.Items.Remove("Install VNC and connect (No user prompt)")
        End If
        Dim noPrompt As Integer = vncCombo.Items.IndexOf("Install VNC and connect (No user prompt)")
        If Not IsLoggedOn AndAlso noPrompt >= 0 Then
            vncCombo.SelectedIndex = noPrompt
        ElseIf vncCombo.Items.Count > 0 Then
            vncCombo.SelectedIndex = 0
        End If
        btnOK.Enabled = vncCombo.Items.Count > 0
    End Sub
End Class
