''' <summary>
''' Runs the calling thread as another account (the alternative credentials) until
''' undoImpersonation. Needs LogonUser from advapi32, so it only succeeds on Windows.
''' </summary>
Public Class Impersonation
    ''' <summary>
    ''' Logon type 9 makes Windows keep the caller's local identity and use the given account only
    ''' for outbound network access, so local file and registry checks still run as the current
    ''' user.
    ''' </summary>
    Private Const LOGON32_LOGON_NEW_CREDENTIALS As Integer = 9
    Private Const LOGON32_PROVIDER_DEFAULT As Integer = 0
    ''' <summary>
    ''' Holds the live impersonation between a successful impersonateValidUser and
    ''' undoImpersonation; one instance tracks only one impersonation at a time.
    ''' </summary>
    Private context As System.Security.Principal.WindowsImpersonationContext

    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean

    Public Function impersonateValidUser(ByVal userName As String, ByVal domain As String, ByVal password As String) As Boolean
        Dim token As IntPtr = IntPtr.Zero
        Try
            ' On a failed logon the token stays zero, so the Finally block skips CloseHandle and
            ' context is left as it was.
            If Not LogonUser(userName, domain, password, LOGON32_LOGON_NEW_CREDENTIALS, LOGON32_PROVIDER_DEFAULT, token) Then Return False
            context = New System.Security.Principal.WindowsIdentity(token).Impersonate()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Runs on success, failure and exception alike, so a token LogonUser opened is always
            ' released.
            If token <> IntPtr.Zero Then CloseHandle(token)
        End Try
    End Function

    Public Sub undoImpersonation()
        ' Calling this without a prior impersonation does nothing, and clearing context makes a
        ' second call harmless.
        If context IsNot Nothing Then context.Undo()
        context = Nothing
    End Sub
End Class
