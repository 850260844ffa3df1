''' <summary>
''' The detail window of the hardware tab: a heading panel with two labels above the text.
''' </summary>
Public Class Fm_HWInfo_Display
    Inherits Form
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Info_TextBox As TextBox

    Public Sub New()
        Text = "Information"
        ClientSize = New Size(420, 380)
        StartPosition = FormStartPosition.Manual
        Info_TextBox = Box(Me, "Info_TextBox", 0, 0, 420, True, 2)
        Info_TextBox.Dock = DockStyle.Fill
        Panel1 = Place(Of Panel)(Me, "Panel1", 0, 0, 420, 30)
        Panel1.Dock = DockStyle.Top
        Label1 = Place(Of Label)(Panel1, "Label1", 3, 3, 200, 15)
        Label1.AutoSize = True
        Label2 = Place(Of Label)(Panel1, "Label2", 210, 3, 200, 15)
        Label2.AutoSize = True
    End Sub
End Class
