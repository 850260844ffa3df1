Imports System.Windows.Forms
Imports System.Data
Imports System.IO
Imports System.Collections
Imports Microsoft.Win32
Imports System
Imports System.reflection
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports system.text
Imports System.DirectoryServices
Imports System.Management
Imports System.ServiceProcess
Imports System.Net.NetworkInformation

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents org As System.Windows.Forms.ComboBox
    Friend WithEvents sitename As System.Windows.Forms.TextBox
    Friend WithEvents groupToAdd As System.Windows.Forms.TextBox
#Region "Constants DLLs and Enums"
    ''' <summary>
    ''' Values combine as bit flags: ForceReboot = Reboot 2 + force 4 = 6, ForcePowerDown =
    ''' PowerDown 8 + 4 = 12.
    ''' </summary>
    Private Enum Win32ShutdownFlag
        Logoff = 0
        Shutdown = 1
        Reboot = 2
        ForceLogOff = 4
        ForceReboot = 6
        PowerDown = 8
        ForcePowerDown = 12
    End Enum

    ''' <summary>
    ''' Member order gives the column indexes 0 to 8.
    ''' </summary>
    Private Enum ServiceColumn
        DisplayName
        State
        Startup
        Name
        Description
        AcceptPause
        AcceptStop
        Path
        Account
    End Enum

    ''' <summary>
    ''' Powers of two so the actions and modes can be ORed together.
    ''' </summary>
    Public Enum WMIServiceParameter
        StartService = 1
        StopService = 2
        DeleteService = 4
        ModeAutomatic = 8
        ModeManual = 16
        ModeDisabled = 32
    End Enum


    Private Delegate Function CopyProgressRoutine(ByVal totalFileSize As Long, ByVal totalBytesTransferred As Long, ByVal streamSize As Long, ByVal streamBytesTransferred As Long, ByVal dwStreamNumber As Integer, ByVal dwCallbackReason As Integer, ByVal hSourceFile As Integer, ByVal hDestinationFile As Integer, ByVal lpData As Integer) As Integer


#End Region


    Public Sub ListEventLog()
        Dim eventLogs() As EventLog = EventLog.GetEventLogs(pc.Name)

        For Each eLog As EventLog In eventLogs
            For Each logEntry As EventLogEntry In eLog.Entries
                ' DateDiff with DateInterval.Day counts day boundaries crossed, so an entry from
                ' Monday shows on Wednesday (2 > 1) but not on Tuesday (1). Each match opens its
                ' own message box.
                If logEntry.Source = "MsiInstaller" AndAlso DateDiff(DateInterval.Day, logEntry.TimeGenerated, DateTime.Now) > 1 Then
                    MsgBox("Source: " & logEntry.Source & " Time: " & logEntry.TimeGenerated.ToString & " Message: " & logEntry.Message)
                End If
            Next
        Next
    End Sub

    Public Sub ListEventLog(ByVal source As String, ByVal user As String)
        Dim eventLogs() As EventLog = EventLog.GetEventLogs(pc.Name)

        For Each eLog As EventLog In eventLogs
            ' Lowercased so "System" matches in any case.
            If eLog.LogDisplayName.ToLower = "system" Then
                For Each logEntry As EventLogEntry In eLog.Entries
                    If logEntry.Source = "Print" AndAlso logEntry.UserName.ToLower = user.ToLower Then
                        MsgBox("Time: " & logEntry.TimeGenerated.ToString & vbNewLine & "Message: " & logEntry.Message & vbNewLine & logEntry.Category & vbNewLine & CType(logEntry.CategoryNumber, String) & vbNewLine & logEntry.Index & vbNewLine & logEntry.InstanceId)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads logs on the machine running the tool, not pc.Name. The display name match is
    ''' case-sensitive, and an empty string is returned when no log matches or it holds no entry.
    ''' </summary>
    Public Function LastLogEntry(Optional ByVal LogName As String = "Application") As String

        Dim ev As EventLog = Nothing
        For Each log As EventLog In EventLog.GetEventLogs()

            If log.LogDisplayName = LogName Then
                ev = log
                Exit For
            End If

        Next
        If Not ev Is Nothing AndAlso ev.Entries.Count > 0 Then
            ' Entries runs oldest first, so the last index holds the newest entry.
            Return ev.Entries(ev.Entries.Count - 1).Message
        Else
            Return String.Empty
        End If

    End Function

    Private Sub btn_AddGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_AddGroup.Click
        AddtoLocalGroup("Administrators", groupToAdd.Text)
    End Sub

    Private Sub AddtoLocalGroup(ByVal sLocalGroup As String, ByVal sDomainGroup As String)
        ' WinNT ADsPaths use a forward slash between domain and object, so a "DOMAIN\Group" entry
        ' becomes "DOMAIN/Group" before the path is built.
        sDomainGroup = Replace(sDomainGroup, "\", "/")

        Me.Cursor = Cursors.WaitCursor

        Dim sGroupAddress As Object
        Dim oGroupAddress As Object

        'A placeholder object for a generic user/group object in the AD 
        Dim objTempObject As Object

        'Connect to the local machine
        objTempObject = GetObject("WinNT:")

        'This is the long way of doing it...we will use this method incase 
        ' we want to supply a different username/password. 
        'the OpenDSObject can only be called through the Local work station 
        'context. (I.E. Work Station -> Local WorkStation) This is why we 
        '-cannot- use a Fully Qualified Path like we can with LDAP. 
        oGroupAddress = objTempObject.OpenDSObject("WinNT://" & pc.Name & "/" & sLocalGroup & ",group", sAltUsername, sAltPassword, 3)

        ' This binding uses the current user's credentials, unlike the local group above, which is
        ' opened with the alternate username and password.
        sGroupAddress = GetObject("WinNT://" & sDomainGroup & ",group")


        'Add the domain group to the local machine group. 
        'Don't ask me why this is backwards. ;) 
        Try
            ' Only the Add call is inside the Try, so only its errors are shown in a message box
            ' rather than raised.
            oGroupAddress.Add(sGroupAddress.AdsPath)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btn_GetSiteOrg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_GetSiteOrg.Click
        ' Both values live under HKLM\Software\BELNERIO on the remote machine, read through the WMI
        ' connection.
        sitename.Text = wmi.RegistryGetStringValue(pc.Name, RegistryHive.LocalMachine, "Software\BELNERIO", "Site")
        org.Text = wmi.RegistryGetStringValue(pc.Name, RegistryHive.LocalMachine, "Software\BELNERIO", "Org")
    End Sub

    Private Sub setSiteOrg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setSiteOrg.Click
        Me.Cursor = Cursors.WaitCursor
        wmi.RegistrySetStringValue(pc.Name, RegistryHive.LocalMachine, "Software\BELNERIO", "Site", sitename.Text)
        wmi.RegistrySetStringValue(pc.Name, RegistryHive.LocalMachine, "Software\BELNERIO", "Org", org.Text)
        Me.Cursor = Cursors.Default
    End Sub

    Friend Sub ProcessExited(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Cast the sender to a Process type.
        Dim myProcess As System.Diagnostics.Process = CType(sender, System.Diagnostics.Process)

        ' Define some local variables.
        Dim sExitInfo As String

        ' Update exit information.
        sExitInfo = "The process exited, raising the Exited event at: " & _
          CType(myProcess.ExitTime, String) & "." & _
          Environment.NewLine & "Exit Code: " & _
          CType(myProcess.ExitCode, String) & ""

        MessageBox.Show(sExitInfo)

        ' Close the process.
        myProcess.Close()

    End Sub

    Private Sub btn_Monitor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Monitor.Click
        Get_EDID_Data()
    End Sub

    Private Sub Get_EDID_Data()
        ' HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Enum\DISPLAY\SAM0227\4&1E7C38DC&0&UID106497
        ' EDID key return from the registry path
        ' HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Enum\DISPLAY\SAM0227\4&1E7C38DC&0&UID106497\Device Parameters\EDID 

        ' Declare EDID_arr to get the EDID_Data
        Dim EDID_arr As String()
        ' The lookup runs only when PC.OS is exactly "Windows XP"; any other value does nothing.
        If PC.OS = "Windows XP" Then
            'Check for the key 
            Dim regPath As String = "SYSTEM\CurrentControlSet\Enum\DISPLAY"

            Dim key As Microsoft.Win32.RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, pc.Name).OpenSubKey(regPath)
            Dim arrNameCount As Integer = 0

            EDID_arr = Nothing

            Dim verkey As String


            ' Walks DISPLAY\<verkey>\<subkey>. An instance is kept only if it has a HardwareID
            ' value, a Control subkey, and a HardwareID entry starting with "monitor\" in any
            ' case.
            For Each verkey In key.GetSubKeyNames
                For Each subkey In key.OpenSubKey(verkey).GetSubKeyNames
                    For Each valueName In key.OpenSubKey(verkey & "\" & subkey).GetValueNames
                        If valueName = "HardwareID" Then
                            Dim hasControl As Boolean = False
                            For Each childKeyName In key.OpenSubKey(verkey & "\" & subkey).GetSubKeyNames
                                If childKeyName = "Control" Then
                                    hasControl = True
                                End If
                            Next
                            If hasControl Then
                                ' HardwareID is a multi-string value, so GetValue returns a String
                                ' array that is walked here.
                                For Each keyValue As String In key.OpenSubKey(verkey & "\" & subkey).GetValue("HardwareID")
                                    If keyValue.ToLower.StartsWith("monitor\") Then
                                        ' The array grows by one per matching HardwareID string,
                                        ' so an instance with two "monitor\" IDs is listed twice.
                                        ReDim Preserve EDID_arr(arrNameCount)
                                        EDID_arr.SetValue(verkey & "\" & subkey, arrNameCount)
                                        arrNameCount = arrNameCount + 1
                                    End If
                                Next
                            End If
                        End If

                    Next

                Next
            Next



            ' With no matches, arrNameCount stays 0, EDID_arr stays Nothing and this loop does not
            ' run.
            For i = 0 To arrNameCount - 1
                Dim EDIDKEY As String = "SYSTEM\CurrentControlSet\Enum\DISPLAY\" & EDID_arr(i) & "\Device Parameters"
                Dim EDIDValue As String = RegistryGetBinaryValue(pc.Name, Microsoft.Win32.RegistryHive.LocalMachine, EDIDKEY, "EDID")
                MsgBox(EDIDValue)
            Next

        End If

        'Info from: http://www.codeproject.com/KB/dotnet/managing_registry.aspx
        ' EDID value for this registry path can be read and returned to the calling routine 
        ' RegistryGetBinaryValue Function with the help of the below function 

    End Sub



    Public Function RegistryGetBinaryValue(ByVal machineName As String, ByVal registryHive As Microsoft.Win32.RegistryHive, ByVal subKeyName As String, ByVal valueName As String) As String

        ' A value that is not binary makes this cast fail; a missing value stays Nothing.
        Dim valueBytes As Byte() = CType(RegistryKey.OpenRemoteBaseKey(registryHive, machineName).OpenSubKey(subKeyName).GetValue(valueName), Byte())

        Return BinToHex(valueBytes)
    End Function

    Private Function BinToHex(ByVal data As Byte()) As String
        Dim hex As StringBuilder = Nothing

        If data IsNot Nothing Then
            hex = New StringBuilder()
            For i As Integer = 0 To data.Length - 1
                ' Each byte becomes two lowercase hex digits and a space, e.g. {0, 255, 16} gives
                ' "00 ff 10 " with a trailing space.
                hex.Append(data(i).ToString("x2")) ' hex format
                hex.Append(" "c, 1)
            Next
        End If

        ' Nothing input returns Nothing, not an empty string.
        Return If((hex Is Nothing), Nothing, hex.ToString())
    End Function

End Class
