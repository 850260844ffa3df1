''' <summary>
''' The properties of one installed program, with its uninstall button.
''' </summary>
Public Class SwInfo
    Inherits Form
    Friend WithEvents swHostname As TextBox
    Friend WithEvents swOS As TextBox
    Friend WithEvents swname As TextBox
    Friend WithEvents swver As TextBox
    Friend WithEvents swpub As TextBox
    Friend WithEvents swdate As TextBox
    Friend WithEvents swpath As TextBox
    Friend WithEvents swuninstall As TextBox
    Friend WithEvents swuninstsilent As TextBox
    Friend WithEvents swURL As TextBox
    Friend WithEvents btnUninstall As Button
    Friend WithEvents btnClose As Button

    Public Sub New()
        DialogFrame(Me, "Software Properties", 480, 300)
        Dim y As Integer = 10
        ' Captions step down 24 pixels from y=10 (10, 34, … 226). The boxes below are placed on
        ' the same rows by hand, so both lists must stay in the same order.
        For Each field As String In New String() {"computer", "os", "name", "version", "publisher", "install date", "location", "uninstall", "quiet uninstall", "url"}
            Caption(Me, 10, y, field)
            y += 24
        Next
        swHostname = Box(Me, "swHostname", 110, 10, 360)
        swOS = Box(Me, "swOS", 110, 34, 360)
        swname = Box(Me, "swname", 110, 58, 360)
        swver = Box(Me, "swver", 110, 82, 360)
        swpub = Box(Me, "swpub", 110, 106, 360)
        swdate = Box(Me, "swdate", 110, 130, 360)
        swpath = Box(Me, "swpath", 110, 154, 360)
        swuninstall = Box(Me, "swuninstall", 110, 178, 360)
        swuninstsilent = Box(Me, "swuninstsilent", 110, 202, 360)
        swURL = Box(Me, "swURL", 110, 226, 360)
        ' The buttons sit at y=266, below the last box, which ends at 246.
        btnUninstall = Place(Of Button)(Me, "btnUninstall", 310, 266, 75, 23, "Uninstall")
        btnClose = Place(Of Button)(Me, "btnClose", 395, 266, 75, 23, "Close")
        ' btnClose has no DialogResult, so Escape clicks it and its Click handler does the
        ' closing.
        CancelButton = btnClose
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub btnUninstall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUninstall.Click
        ' Passes the computer name and the plain uninstall command, not the quiet one, to
        ' Form1.UninstallSoftware. The dialog stays open afterwards.
        Form1.UninstallSoftware(swHostname.Text, swuninstall.Text)
    End Sub
End Class
