''' <summary>
''' The WMI session with the remote computer: root\cimv2 for the queries, the MicrosoftIE
''' namespace for ieQuery and StdRegProv in root\default for the registry wrappers.
''' </summary>
Public Class wmiConnection
    Public Shared wmiScope As ManagementScope
    Private ieScope As ManagementScope
    Private regProvider As ManagementClass

    Public Function WMIConnect(ByVal computer As String, ByVal user As String, ByVal password As String) As Boolean
        Dim options As New ConnectionOptions
        options.Impersonation = ImpersonationLevel.Impersonate
        options.EnablePrivileges = True
        If Not String.IsNullOrEmpty(user) Then
            options.Username = user
            options.Password = password
        End If
        Try
            Dim scope As New ManagementScope("\\" & computer & "\root\cimv2", options)
            scope.Connect()
            Dim regScope As New ManagementScope("\\" & computer & "\root\default", options)
            regScope.Connect()
            ieScope = New ManagementScope("\\" & computer & "\root\cimv2\Applications\MicrosoftIE", options)
            regProvider = New ManagementClass(regScope, New ManagementPath("StdRegProv"), Nothing)
            wmiScope = scope
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function wmiQuery(ByVal wql As String) As ManagementObjectCollection
        Return RunQuery(wmiScope, wql)
    End Function

    Public Function ieQuery(ByVal wql As String) As ManagementObjectCollection
        Return RunQuery(ieScope, wql)
    End Function

    ''' <summary>
    ''' Nothing means the computer no longer answers. A query WMI rejects (an unknown class, say)
    ''' still raises its ManagementException for the caller to handle.
    ''' </summary>
    Private Function RunQuery(ByVal scope As ManagementScope, ByVal wql As String) As ManagementObjectCollection
        Try
            Dim searcher As New ManagementObjectSearcher(scope, New ObjectQuery(wql))
            Dim result As ManagementObjectCollection = searcher.Get()
            ' Count runs the query now, so a dead connection shows here and not in the caller's loop.
            Dim count As Integer = result.Count
            Return result
        Catch ex As ManagementException
            Throw
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "StdRegProv"
    Private Function RegistryCall(ByVal method As String, ByVal hive As RegistryHive, ByVal key As String, Optional ByVal valueName As String = Nothing, Optional ByVal valueParam As String = Nothing, Optional ByVal value As Object = Nothing) As ManagementBaseObject
        Dim inParams As ManagementBaseObject = regProvider.GetMethodParameters(method)
        inParams("hDefKey") = CUInt(CLng(hive) And &HFFFFFFFFL)
        inParams("sSubKeyName") = key
        If valueName IsNot Nothing Then inParams("sValueName") = valueName
        If valueParam IsNot Nothing Then inParams(valueParam) = value
        Return regProvider.InvokeMethod(method, inParams, Nothing)
    End Function

    Private Function Succeeded(ByVal outParams As ManagementBaseObject) As Boolean
        Return CInt(outParams("ReturnValue")) = 0
    End Function

    Public Function RegistryGetStringValue(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String) As String
        Return RegistryCall("GetStringValue", hive, key, valueName)("sValue")
    End Function

    Public Function RegistrySetStringValue(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String, ByVal value As String) As Boolean
        Return Succeeded(RegistryCall("SetStringValue", hive, key, valueName, "sValue", value))
    End Function

    ''' <summary>
    ''' A missing value reads as 0.
    ''' </summary>
    Public Function RegistryGetDWORDValue(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String) As Integer
        Return CInt(RegistryCall("GetDWORDValue", hive, key, valueName)("uValue"))
    End Function

    Public Function RegistrySetDWORDValue(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String, ByVal value As Integer) As Boolean
        Return Succeeded(RegistryCall("SetDWORDValue", hive, key, valueName, "uValue", CUInt(value)))
    End Function

    ''' <summary>
    ''' The names of the subkeys, or Nothing when the key has none or cannot be read.
    ''' </summary>
    Public Function RegistryEnumKeys(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String) As Array
        Dim names As String() = RegistryCall("EnumKey", hive, key)("sNames")
        If names Is Nothing OrElse names.Length = 0 Then Return Nothing
        Return names
    End Function

    Public Function RegistryCreateKey(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String) As Boolean
        Return Succeeded(RegistryCall("CreateKey", hive, key))
    End Function

    Public Function RegistryDeleteKey(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String) As Boolean
        Return Succeeded(RegistryCall("DeleteKey", hive, key))
    End Function

    ''' <summary>
    ''' DeleteKey only removes a key without subkeys, so the subkeys go first, deepest first.
    ''' </summary>
    Public Function RegistryDeleteKeyRecursive(ByVal computer As String, ByVal hive As RegistryHive, ByVal key As String) As Boolean
        Dim subkeys As Array = RegistryEnumKeys(computer, hive, key)
        If subkeys IsNot Nothing Then
            For Each subkey As String In subkeys
                If Not RegistryDeleteKeyRecursive(computer, hive, key & "\" & subkey) Then Return False
            Next
        End If
        Return RegistryDeleteKey(computer, hive, key)
    End Function
#End Region
End Class
