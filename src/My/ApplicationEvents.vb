Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' An error no handler catches (a step that needs Windows itself, say) is shown and the
        ''' window goes on, as Windows' own error dialog lets it. Mono has no such dialog: it prints
        ''' the error and leaves the window deaf to the mouse.
        ''' </summary>
        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            e.ExitApplication = False
            MsgBox(e.Exception.Message, MsgBoxStyle.Critical, "SYNEVEL")
        End Sub
    End Class
End Namespace
