''' <summary>
''' Protects the stored alternative credentials for the current Windows user (DPAPI), as Base64
''' text for the registry.
''' </summary>
Public Class EncryptText
    Public Shared Function Encrypt(ByVal plainText As String) As String
        If String.IsNullOrEmpty(plainText) Then Return String.Empty
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(data, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Empty, missing or unreadable text gives an empty string.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String) As String
        If String.IsNullOrEmpty(cipherText) Then Return String.Empty
        Try
            Dim data As Byte() = System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(cipherText), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.UTF8.GetString(data)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
