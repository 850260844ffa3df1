''' <summary>
''' Small helpers the hand-written form layouts share: a control placed on its parent with its
''' name, bounds and text; a caption label; a text box.
''' </summary>
Friend Module FormLayout
    Friend Function Place(Of T As {Control, New})(ByVal parent As Control, ByVal name As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal text As String = "") As T
        Dim c As New T
        c.Name = name
        c.Text = text
        c.Bounds = New Rectangle(x, y, w, h)
        parent.Controls.Add(c)
        Return c
    End Function

    Friend Sub Caption(ByVal parent As Control, ByVal x As Integer, ByVal y As Integer, ByVal text As String)
        Place(Of Label)(parent, "", x, y + 3, 100, 16, text).AutoSize = True
    End Sub

    Friend Function Box(ByVal parent As Control, ByVal name As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, Optional ByVal readOnlyBox As Boolean = True, Optional ByVal lines As Integer = 1) As TextBox
        Dim t As TextBox = Place(Of TextBox)(parent, name, x, y, w, 20)
        t.ReadOnly = readOnlyBox
        If lines > 1 Then
            t.Multiline = True
            t.ScrollBars = ScrollBars.Vertical
            t.Height = lines * 16
        End If
        Return t
    End Function

    ''' <summary>
    ''' The fixed-size dialog frame the properties windows share.
    ''' </summary>
    Friend Sub DialogFrame(ByVal f As Form, ByVal title As String, ByVal w As Integer, ByVal h As Integer)
        f.Text = title
        f.ClientSize = New Size(w, h)
        f.FormBorderStyle = FormBorderStyle.FixedDialog
        f.MaximizeBox = False
        f.MinimizeBox = False
        f.ShowInTaskbar = False
        f.StartPosition = FormStartPosition.CenterParent
    End Sub
End Module
