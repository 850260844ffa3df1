''' <summary>
''' Shows the connected computer's clock beside this one's.
''' </summary>
Public Class time
    Inherits Form
    Friend WithEvents txt_computername As TextBox
    Friend WithEvents lbl_localtime As Label
    Friend WithEvents txt_RemoteTime As TextBox
    Friend WithEvents btnClose As Button

    Public Sub New()
        DialogFrame(Me, "Time", 300, 110)
        Caption(Me, 10, 10, "computer")
        txt_computername = Box(Me, "txt_computername", 100, 10, 190)
        Caption(Me, 10, 34, "remote time")
        txt_RemoteTime = Box(Me, "txt_RemoteTime", 100, 34, 190)
        Caption(Me, 10, 58, "local time")
        lbl_localtime = Place(Of Label)(Me, "lbl_localtime", 100, 61, 190, 16)
        btnClose = Place(Of Button)(Me, "btnClose", 215, 80, 75, 23, "Close")
        ' A button whose DialogResult is set closes a form shown with ShowDialog when it is
        ' clicked, so Close needs no Click handler of its own.
        btnClose.DialogResult = DialogResult.Cancel
        ' Escape now presses Close as well, so the dialog also ends with Cancel from the keyboard.
        CancelButton = btnClose
    End Sub
End Class
