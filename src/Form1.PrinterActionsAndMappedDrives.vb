' Manages printers and mapped network drives on the remote computer named by PC.Name, mostly by
' editing the logged-on user's hive under HKEY_USERS\<SID> and the machine-wide print keys.
' Handlers take the selected printer from sServer and sPrinter. Several of them try one route, the
' .NET remote registry or a direct registry delete, and fall back to a second, the WMI registry
' helpers or WMI printer objects. They then log the action and rebuild the printer list or the
' mapping list. Each listed drive letter is appended to sDrivesInUse, and DrivesInUse adds the
' machine's logical disks so that a new mapping cannot reuse a taken letter. When AltUserCheckBox
' is checked, the registry work runs inside an Impersonation of the alternate credentials, which
' is undone afterwards.
Imports System.IO
Imports System.Management
Imports Microsoft.Win32
Imports System.ServiceProcess


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


''' <summary>
''' Server part of the selected printer. SetDefaultPrinter treats the values "Local" and "Network"
''' as markers rather than host names.
''' </summary>
Private sServer As String
''' <summary>
''' Name of the selected printer, used by every printer action in this file.
''' </summary>
Private sPrinter As String
''' <summary>
''' Running list of taken drive letters in "X:" form, for example "Z:Y:". Listings and DrivesInUse
''' append to it without clearing it first, and deletemappeddrive_Click removes letters from it.
''' </summary>
Private sDrivesInUse As String

    Friend WithEvents network As System.Windows.Forms.TabPage
    Friend WithEvents printerGrid As System.Windows.Forms.DataGridView
    Friend WithEvents mappings As System.Windows.Forms.ListBox
    Friend WithEvents addthisprinter As System.Windows.Forms.TextBox
    Friend WithEvents addmappeddrive_letter As System.Windows.Forms.TextBox
    Friend WithEvents addmappeddrive_path As System.Windows.Forms.TextBox
    Friend WithEvents addmappeddrive_button As System.Windows.Forms.Button
    Friend WithEvents deletemappeddrive As System.Windows.Forms.Button

#Region " WS_Admin_Tools code "

#Region "Delete Local Printer"
    ''' <summary>
    ''' The registry route is tried first. WMI is tried only when the registry delete returns False,
    ''' which includes a printer name that was not found under the Printers key.
    ''' </summary>
    Private Sub DeletePrinterMenu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeletePrinterMenu.Click
        Me.Cursor = Cursors.WaitCursor
        Me.Refresh()
        If DeleteLocalPrinterFromRegistry(sPrinter) = True Then
            ' The Spooler service is restarted after either route succeeds and before
            ' RefreshPrinters runs, so the spooler drops the removed printer before the list is
            ' read again.
            restartservice("Spooler")
            RefreshPrinters()
            WriteLog(PC.Name & " - deleted local printer (reg): " & sPrinter)
        Else
            If DeleteLocalPrinter_WMI(sPrinter) = True Then
                restartservice("Spooler")
                RefreshPrinters()
                WriteLog(PC.Name & " - deleted local printer (wmi): " & sPrinter)
            Else
                MsgBox("Delete Printer Failed")
            End If
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Returns True only when a subkey of HKLM\System\CurrentControlSet\Control\Print\Printers
    ''' matches printername case-insensitively and the WMI helper deletes it with all its children.
    ''' An enumeration result of Nothing returns False without showing a message.
    ''' </summary>
    Private Function DeleteLocalPrinterFromRegistry(ByVal printername As String) As Boolean
        Dim arrPrinters As Array
        Dim key, subkey As String
        key = "System\CurrentControlSet\Control\Print\Printers"
        arrPrinters = WMI.RegistryEnumKeys(PC.Name, RegistryHive.LocalMachine, key)
        subkey = ""
        If arrPrinters Is Nothing Then Return False
        ' The first case-insensitive match wins. For example, "Laser" matches the subkey "LASER",
        ' giving the path "System\...\Printers\LASER".
        For Each printer As String In arrPrinters
            If LCase(printer) = LCase(printername) Then
                subkey = key & "\" & printer
                Exit For
            End If
        Next
        If subkey = "" Then
            MsgBox("printer not found")
            Return False
        End If
        If WMI.RegistryDeleteKeyRecursive(PC.Name, RegistryHive.LocalMachine, subkey) = True Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Set Printer as Default"
    Private Sub SetPrinterAsDefaultToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SetPrinterAsDefaultToolStripMenuItem.Click
        Me.Cursor = Cursors.WaitCursor
        ' SetDefaultPrinter catches every exception itself, so undoImpersonation is still reached
        ' without a Finally. If impersonation fails, nothing is changed and no message is shown.
        If AltUserCheckBox.Checked = True Then
            Dim imp As New Impersonation
            If imp.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                SetDefaultPrinter(sPrinter)
                imp.undoImpersonation()
            End If
        Else
            SetDefaultPrinter(sPrinter)
        End If
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub SetDefaultPrinter(ByVal printername As String)
        ' For "Local" and "Network" the name passed in is used as is. Any other server builds
        ' "\\server\printer" from the fields, so a server "ps01" with the printer "laser" gives
        ' "\\ps01\laser".
        If sServer = "Local" Then

        ElseIf sServer = "Network" Then

        Else
            printername = "\\" & sServer & "\" & sPrinter
        End If

        Dim arrPrinters As Array = Nothing
        Dim subkey As String = String.Empty
        Dim deviceData As String = String.Empty
        Dim printerFound As Boolean = False

        ' The user's Devices key holds one value per printer name, whose data is the port part,
        ' for example "winspool,Ne03:".
        subkey = PC.CurrentUserSID & "\Software\Microsoft\Windows NT\CurrentVersion\Devices"
        Try
            arrPrinters = RegistryKey.OpenRemoteBaseKey(
                RegistryHive.Users, PC.Name).OpenSubKey(subkey).GetValueNames
            For Each printer As String In arrPrinters
                ' Registry value names are unique regardless of case, so at most one name matches,
                ' and its data is kept for the Device string.
                If printer.ToLower = printername.ToLower Then
                    deviceData = CStr(RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(subkey).GetValue(printer))
                    printerFound = True
                End If
            Next
            If printerFound = False Then
                MsgBox("could not match printer", MsgBoxStyle.Critical, "Default Printer - Error")
                Exit Sub
            End If

            Dim regKey As String
            ' The default printer is stored as the Device value under ...\Windows in the form
            ' "name,data". For example, "\\ps01\laser" with the data "winspool,Ne03:" is written
            ' as "\\ps01\laser,winspool,Ne03:". If the data is empty, Device is left unchanged.
            regKey = PC.CurrentUserSID & "\Software\Microsoft\Windows NT\CurrentVersion\Windows"
            If String.IsNullOrEmpty(deviceData) = False Then
                RegistryKey.OpenRemoteBaseKey(
                    RegistryHive.Users, PC.Name).OpenSubKey(
                    regKey, True).SetValue(
                    "Device", printername & "," & deviceData)
            End If
            Panel2.Text = "default printer set: " & printername

        Catch ex As Exception
            ' Any failure, including a missing key that makes OpenSubKey return Nothing, ends up
            ' here and is logged with the SID and the printer name.
            WriteLog(PC.Name & " - Error setting default printer. SID=" & PC.CurrentUserSID & ". Printer=" & printername & ". Error: " & ex.Message)
            Panel2.Text = "error setting default printer - see log"
        End Try
    End Sub
#End Region

#Region "Remove Printer"
    Private Sub ForThisUserToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ForThisUserToolStripMenuItem.Click
        Dim arrPrinters As Array
        ' Per-user printer connections are subkeys named with commas in place of backslashes. The
        ' connection \\ps01\laser is stored as ",,ps01,laser".
        arrPrinters = WMI.RegistryEnumKeys(PC.Name, RegistryHive.Users, PC.CurrentUserSID & "\Printers\Connections")
        ' Nothing means the key has no subkeys, so there is nothing to delete.
        If arrPrinters Is Nothing Then arrPrinters = New String() {}
        Dim subkey As String
        For Each subkey In arrPrinters
            ' Matching ignores case, so the server "PS01" with the printer "Laser" removes the
            ' subkey ",,ps01,laser". A connection that is not there is skipped silently.
            If LCase(subkey) = ",," & LCase(sServer) & "," & LCase(sPrinter) Then
                WMI.RegistryDeleteKey(PC.Name, RegistryHive.Users, PC.CurrentUserSID & "\Printers\Connections\" & subkey)
            End If
        Next
        RefreshPrinters()

    End Sub
    Private Sub ForAllUsersToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ForAllUsersToolStripMenuItem.Click
        Dim sCMD As String
        Me.Refresh()
        Me.Cursor = Cursors.WaitCursor
        ' Runs printui's global-delete entry (/gd) against the target machine (/c) for the printer
        ' \\server\printer (/n). Double quotes are stripped from both names so that neither can
        ' close the quoted /n argument early.
        sCMD = "rundll32 printui.dll,PrintUIEntry /gd /c\\" & PC.Name & " /n""\\" & Replace(sServer, """", "") & "\" & Replace(sPrinter, """", "") & """"
        Try
            ' Wait is True with no timeout, so this returns once printui has finished.
            Shell(sCMD, AppWinStyle.Hide, True)
            WriteLog(PC.Name & " - deleted network printer for all users: \\" & sServer & "\" & sPrinter)
        Catch ex As Exception
            MsgBox("unable to delete printer")
            WriteLog(PC.Name & " - delete printer for all users failed: " & ex.Message)
            ' On failure the cursor is reset and the handler returns before the spooler restart
            ' and the list refresh.
            Me.Cursor = Cursors.Default
            Return
        End Try
        ' sGridName is set to the service name just before the restartservice call that takes no
        ' argument. The local-printer delete passes "Spooler" as an argument instead.
        sGridName = "Spooler"
        restartservice()
        Me.Cursor = Cursors.Default
        RefreshPrinters()
    End Sub

    Private Sub printerGrid_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles printerGrid.MouseLeave
        printerGrid.ClearSelection()
    End Sub

#End Region

#End Region

#Region "Add printer"
    Private Sub addnwkptr()
        ' The class is built with no scope, so AddPrinterConnection runs through the local
        ' machine's default WMI namespace, not through PC.Name.
        Dim printer As New Management.ManagementClass("Win32_Printer")      ' Create a new printer object
        Dim myargs() As Object = New Object() {"\\printhost.example\shared_ps"}
        printer.InvokeMethod("AddPrinterConnection", myargs) ' Invoke the method
    End Sub

    Private Sub AddTCPIP_Printer()

    End Sub
    Private Function DeleteLocalPrinter_WMI(ByVal PrinterName As String) As Boolean
        Dim objpr As ManagementObject
        Dim objPrinters As ManagementObjectCollection
        Dim blnResult As Boolean
        ' If the query returns Nothing, LostConnection is called and blnResult keeps its default
        ' of False.
        objPrinters = wmi.wmiQuery("Select * from Win32_Printer")
        If objPrinters Is Nothing Then
            LostConnection()
        Else
            Try
                For Each objpr In objPrinters
                    ' Every printer with this name, ignoring case, is deleted. True means at least
                    ' one was deleted without an exception.
                    If LCase(objpr("Name")) = LCase(PrinterName) Then objpr.Delete() : blnResult = True
                Next
            Catch ex As Exception
                ' An exception part way through the loop returns False, even if earlier matches
                ' were already deleted.
                blnResult = False
            End Try
        End If
        Return blnResult
    End Function

#End Region

#Region " Mapped Drives "
    Private Sub MappedDrivesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MappedDrivesButton.Click
        Me.Cursor = Cursors.WaitCursor
        mappings.Items.Clear()

        ' The SID is looked up once and kept in PC.CurrentUserSID. The string "error" is treated
        ' as a failed lookup and stops the listing.
        If PC.CurrentUserSID = "" Then PC.CurrentUserSID = GetSID(PC.CurrentUser)
        If PC.CurrentUserSID = "error" Then
            Panel2.Text = "error identifying user SID"
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        If AltUserCheckBox.Checked = True Then
            Dim imp As New Impersonation
            ' The Finally block ensures that impersonation ends even if GetMappedDrives throws. If
            ' the credentials are rejected, the list stays empty.
            If imp.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                Try
                    GetMappedDrives(PC.CurrentUserSID)
                Finally
                    imp.undoImpersonation()
                End Try
            Else
                MsgBox("user credentials not accepted")
            End If
        Else
            GetMappedDrives(PC.CurrentUserSID)
        End If
        mappings.Focus()
        ' Delete stays disabled after every refresh until something enables it again.
        deletemappeddrive.Enabled = False
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub GetMappedDrives(ByVal SIDsubkey As String)
        Dim arrSubkeys As [Array] = Nothing
        Dim arrDriveLetters As [Array] = Nothing
        Dim strLocalDrive As String
        Dim subkey As String = ""
        Dim driveLetter As String
        Dim key As RegistryKey
        Dim value As String = ""
        ' The existence check always reads PC.CurrentUserSID, and the later reads use SIDsubkey.
        ' Every caller in this file passes PC.CurrentUserSID, so both refer to the same key.
        key = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(PC.CurrentUserSID & "\Network")
        If key Is Nothing Then
            mappings.Items.Add("no mapped drives")
            addmappeddrive_button.Enabled = True
            Exit Sub
        End If

        subkey = SIDsubkey & "\Network"

        Try
            ' On Windows 2000 SP4 the .NET remote registry is used to read the drives, while every
            ' other OS goes through the WMI registry helpers. Both routes produce items such as
            ' "Z: \\srv\share".
            If PC.OS = "Windows 2000" AndAlso PC.ServicePack = "Service Pack 4" Then
                arrSubkeys = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(PC.CurrentUserSID & "\Network").GetSubKeyNames
                If arrSubkeys.Length = 0 Then
                    mappings.Items.Add("no mapped drives")
                    addmappeddrive_button.Enabled = True
                    Exit Sub
                End If
                For Each driveLetter In arrSubkeys
                    value = RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(PC.CurrentUserSID & "\Network\" & driveLetter).GetValue("RemotePath")
                    mappings.Items.Add(driveLetter & ": " & value)
                    ' Letters are appended on every listing, so repeated refreshes repeat them,
                    ' for example "Z:Z:".
                    sDrivesInUse &= driveLetter & ":"
                Next
            Else
                arrDriveLetters = WMI.RegistryEnumKeys(PC.Name, RegistryHive.Users, subkey)
                If arrDriveLetters Is Nothing Then
                    mappings.Items.Add("no mapped drives")
                Else
                    strLocalDrive = ""
                    For Each driveLetter In arrDriveLetters
                        value = WMI.RegistryGetStringValue(PC.Name, RegistryHive.Users, subkey & "\" & driveLetter, "RemotePath")
                        mappings.Items.Add(driveLetter & ": " & value)
                        sDrivesInUse &= driveLetter & ":"
                    Next
                End If
            End If
            ' A NullReferenceException in either route skips this line, which leaves the add
            ' button in its previous state and shows no message.
            addmappeddrive_button.Enabled = True
        Catch ex As NullReferenceException

        End Try
    End Sub

    Private Sub mappings_MouseDoubleClick(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles mappings.MouseDoubleClick
        Try
            If mappings.SelectedItem.ToString = "no mapped drives" Then Exit Sub
            Dim iTaskId As Double
            ' Strips the three-character "X: " prefix. For "Z: \\srv\share" (15 characters), Mid
            ' from position 4 for 12 characters gives "\\srv\share".
            Dim drive As String = Mid(mappings.SelectedItem, 4, mappings.SelectedItem.ToString.Length - 3)
            ' With Wait set to False, Shell returns the Explorer process id at once. Quotes are
            ' removed so that the path cannot break the quoted argument.
            iTaskId = Shell("Explorer /n,""" & Replace(drive, """", "") & """", AppWinStyle.NormalFocus, False, -1)
            WriteLog(PC.Name & " - Accessed network drive: " & drive)
        Catch ex As NullReferenceException
            MsgBox("nothing selected")
        End Try
    End Sub

    Private Sub addmappeddrive_button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles addmappeddrive_button.Click

        ' Only the first character is kept, in upper case. Empty text gives an empty letter, which
        ' the next check rejects.
        Dim letter As String = Mid(UCase(addmappeddrive_letter.Text), 1, 1)
        Dim UNC_Path As String = addmappeddrive_path.Text
        If String.IsNullOrEmpty(letter) Then
            MsgBox("drive letter is empty")
            Exit Sub
        End If
        ' Any position above zero counts as in use. For example, "A:B:C:Z:" with the letter "Z"
        ' gives 7.
        If InStr(DrivesInUse(), letter) Then
            MsgBox("Drive " & letter & ": is already in use." & vbNewLine & "Please use another letter")
            Exit Sub
        End If
        If Mid(UNC_Path, 1, 2) <> "\\" Then
            MsgBox("mapped drive path should be in the form " & "'" & "\\servername\sharename" & "'")
            Exit Sub
        End If
        ' The text after "\\" must contain a backslash before its last character. "\\srv\share"
        ' passes because Mid(…,4,7) is "rv\shar", while "\\srv\" fails because Mid(…,4,2) is "rv".
        If UNC_Path.Length < 4 OrElse InStr(Mid(UNC_Path, 4, UNC_Path.Length - 4), "\") = 0 Then
            MsgBox("mapped drive path should be in the form " & "'" & "\\servername\sharename" & "'")
            Exit Sub
        End If

        ' The .NET route is tried first, and any exception switches to the WMI route.
        If AltUserCheckBox.Checked = False Then
            Try
                Add_Mapped_Drive_API(letter, UNC_Path)
            Catch ex As Exception
                Add_Mapped_Drive_WMI(letter, UNC_Path)
            End Try
        Else
            Try
                Dim imp As New Impersonation
                ' If Add_Mapped_Drive_API throws, the Finally block undoes impersonation before
                ' the outer Catch runs, so the WMI route runs as the original user. If the
                ' credentials are rejected, neither route runs, but the list is still rebuilt.
                If imp.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                    Try
                        Add_Mapped_Drive_API(letter, UNC_Path)
                    Finally
                        imp.undoImpersonation()
                    End Try
                End If
            Catch ex As Exception
                Add_Mapped_Drive_WMI(letter, UNC_Path)
            End Try

        End If

        ' The list is rebuilt from the registry in every case, so it shows the result of whichever
        ' route ran.
        mappings.Items.Clear()
        GetMappedDrives(PC.CurrentUserSID)
    End Sub
    Private Function DrivesInUse() As String
        ' A: and B: are always reserved. For example, disks C: and D: give "A:B:C:D:", which is
        ' then appended to sDrivesInUse, and the whole field is returned.
        Dim strDrive As String = "A:B:"
        Dim objDrive As ManagementObject
        Dim objdrv As ManagementObjectCollection

        objdrv = wmi.wmiQuery("SELECT DeviceID FROM Win32_LogicalDisk")
        ' A failed query calls LostConnection and returns Nothing instead of a list.
        If objdrv Is Nothing Then
            LostConnection()
            Return Nothing
        Else
            For Each objDrive In objdrv
                strDrive &= objDrive("DeviceID")
            Next

            sDrivesInUse &= strDrive
            Return sDrivesInUse
        End If
    End Function

    ''' <summary>
    ''' Creates HKEY_USERS\&lt;SID&gt;\Network\&lt;letter&gt; through the .NET remote registry,
    ''' creating Network first if needed, and then writes the six connection values. Exceptions are
    ''' rethrown so that the caller can retry through WMI.
    ''' </summary>
    Private Sub Add_Mapped_Drive_API(ByVal letter As String, ByVal UNC_Path As String)
        Dim arrSubkeys As [Array] = Nothing
        Dim regKey As String
        Dim subkey As String
        Dim keyExists As Boolean
        Try
            keyExists = False
            arrSubkeys = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                PC.CurrentUserSID, True).GetSubKeyNames
            For Each subkey In arrSubkeys
                If LCase(subkey) = "network" Then
                    keyExists = True
                End If
            Next
            ' When Network is missing, the letter key cannot exist yet, so both keys are created
            ' without a duplicate check.
            If keyExists = False Then
                Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                    PC.CurrentUserSID, True).CreateSubKey("Network")
                Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                    PC.CurrentUserSID & "\Network", True).CreateSubKey(letter)
            Else
                regKey = PC.CurrentUserSID & "\Network"
                keyExists = False
                arrSubkeys = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(
                    RegistryHive.Users, PC.Name).OpenSubKey(regKey, True).GetSubKeyNames
                Try
                    For Each subkey In arrSubkeys
                        If UCase(subkey) = letter Then
                            keyExists = True
                        End If
                    Next
                Catch ex As Exception
                End Try
                If keyExists = False Then
                    Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                        PC.CurrentUserSID & "\Network", True).CreateSubKey(letter)
                Else
                    ' Returning normally here means the caller does not fall back to the WMI route
                    ' for a letter that is already taken.
                    MsgBox("Drive " & letter & ": is already in use." & vbNewLine & "Please use another letter")
                    Exit Sub
                End If
            End If

            ' Each SetValue call opens the base key again. An OpenSubKey that returns Nothing
            ' throws, and that exception reaches the caller's fallback.
            regKey = PC.CurrentUserSID & "\Network\" & letter
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("ConnectionType", 1, RegistryValueKind.DWord)
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("DeferFlags", 4, RegistryValueKind.DWord)
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("ProviderName", "Microsoft Windows Network", RegistryValueKind.String)
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("ProviderType", 131072, RegistryValueKind.DWord)
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("RemotePath", UNC_Path, RegistryValueKind.String)
            Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(
                regKey, True).SetValue("UserName", 0, RegistryValueKind.DWord)
        Catch ex As Exception
            ' The caller falls back to WMI.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Does the same work as Add_Mapped_Drive_API through the WMI registry helpers. Any failure,
    ''' including an enumeration of the SID key that returns Nothing, is shown as a message instead
    ''' of being thrown.
    ''' </summary>
    Private Sub Add_Mapped_Drive_WMI(ByVal letter As String, ByVal UNC_Path As String)
        Dim arrSubkeys As [Array] = Nothing
        Dim regKey As String
        Dim subkey As String
        Dim keyExists As Boolean
        Try
            regKey = PC.CurrentUserSID
            arrSubkeys = wmi.RegistryEnumKeys(PC.Name, RegistryHive.Users, regKey)
            For Each subkey In arrSubkeys
                If LCase(subkey) = "network" Then
                    keyExists = True
                End If
            Next
            If keyExists = False Then
                regKey = PC.CurrentUserSID & "\Network"
                wmi.RegistryCreateKey(PC.Name, RegistryHive.Users, regKey)
            End If
            regKey = PC.CurrentUserSID & "\Network"
            keyExists = False
            arrSubkeys = wmi.RegistryEnumKeys(PC.Name, RegistryHive.Users, regKey)
            ' A Network key with no subkeys enumerates as Nothing, and the loop's
            ' NullReferenceException is ignored, so keyExists stays False and the letter key is
            ' created.
            Try
                For Each subkey In arrSubkeys
                    If UCase(subkey) = letter Then
                        keyExists = True
                    End If
                Next
            Catch ex As NullReferenceException
            End Try
            regKey = PC.CurrentUserSID & "\Network\" & letter
            If keyExists = False Then
                wmi.RegistryCreateKey(PC.Name, RegistryHive.Users, regKey)
            Else
                MsgBox("Drive " & letter & ": is already in use." & vbNewLine & "Please use another letter")
                Exit Sub
            End If

            ' These are the same six values, with the same kinds, that the .NET route writes.
            wmi.RegistrySetDWORDValue(PC.Name, RegistryHive.Users, regKey, "ConnectionType", 1)
            wmi.RegistrySetDWORDValue(PC.Name, RegistryHive.Users, regKey, "DeferFlags", 4)
            wmi.RegistrySetStringValue(PC.Name, RegistryHive.Users, regKey, "ProviderName", "Microsoft Windows Network")
            wmi.RegistrySetDWORDValue(PC.Name, RegistryHive.Users, regKey, "ProviderType", 131072)
            wmi.RegistrySetStringValue(PC.Name, RegistryHive.Users, regKey, "RemotePath", UNC_Path)
            wmi.RegistrySetDWORDValue(PC.Name, RegistryHive.Users, regKey, "UserName", 0)

        Catch ex As Exception
            MsgBox("add mapped drive failed. " & vbNewLine & ex.Message)
        End Try
    End Sub
    Private Sub deletemappeddrive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles deletemappeddrive.Click
        ' The letter is the first character of the selected item, so "z: \\srv\share" gives "Z".
        Dim letter As String = Mid(UCase((Trim(mappings.SelectedItem.ToString))), 1, 1)
        Try
            Dim regKey As String
            regKey = PC.CurrentUserSID & "\Network\" & letter
            ' If the alternate credentials are rejected, the delete falls back to the WMI helper
            ' under the current user instead of stopping.
            If AltUserCheckBox.Checked = True Then
                Dim imp As New Impersonation
                If imp.impersonateValidUser(sAltDomainUser, sAltDomain, sAltPassword) = True Then
                    Try
                        ' DeleteSubKey throws if the letter key is missing or has subkeys of its
                        ' own. The outer Catch reports this, and the list is then not refreshed.
                        Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(PC.CurrentUserSID & "\Network", True).DeleteSubKey(letter)
                    Finally
                        imp.undoImpersonation()
                    End Try
                Else
                    wmi.RegistryDeleteKey(PC.Name, RegistryHive.Users, regKey)
                End If
            Else
                Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHive.Users, PC.Name).OpenSubKey(PC.CurrentUserSID & "\Network", True).DeleteSubKey(letter)
            End If
            ' The item is read before Items.Clear, which empties SelectedItem.
            WriteLog(PC.Name & " - Mapped drive deleted: " & mappings.SelectedItem.ToString)
            mappings.Items.Clear()
            ' Replace removes every "Z:" occurrence, including repeats left by earlier listings,
            ' before the list is read again.
            sDrivesInUse = sDrivesInUse.Replace(letter & ":", "")
            GetMappedDrives(PC.CurrentUserSID)
        Catch ex As Exception
            MsgBox("delete mapped drive failed. " & vbNewLine & ex.Message)
        End Try
    End Sub

    Private Sub addmappeddrive_letter_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles addmappeddrive_letter.TextChanged
        ' Assigning Text puts the caret back at the start, which is why Select follows.
        addmappeddrive_letter.Text = UCase(addmappeddrive_letter.Text)
        addmappeddrive_letter.Select(2, 1)    '2 is required to move to end
    End Sub
#End Region

End Class
