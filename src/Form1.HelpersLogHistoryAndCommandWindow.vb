Imports System.IO.Path
Imports System.IO.Directory
Imports System.IO.File
Imports System.Management
Imports System.ServiceProcess
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports Microsoft.Win32
Imports PerformanceGraph


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Function ScheduleLocalTime(ByVal strComputer As String) As String
        Dim FullTimeString As String
        Dim iUtcOffsetHours As Integer
        Dim objItem As ManagementObject
        Dim colItems As ManagementObjectCollection
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSecond As Integer
        ' XP and 2003 are read through Win32_LocalTime, and other systems by parsing
        ' LocalDateTime. If the query fails, the connection is reported lost and Nothing is
        ' returned.
        If InStr(PC.OperatingSystem, "XP") <> 0 OrElse InStr(PC.OperatingSystem, "2003") <> 0 Then
            colItems = wmi.wmiQuery("Select hour, minute, second from Win32_LocalTime")
            If colItems Is Nothing Then
                LostConnection()
                Return Nothing
            Else
                For Each objItem In colItems
                    iHour = objItem("Hour")
                    iMinute = objItem("Minute")
                    iSecond = objItem("Second")
                Next
            End If
        Else
            Dim Computers_Date_Time As String = Nothing
            colItems = wmi.wmiQuery("Select LocalDateTime from Win32_OperatingSystem")
            If colItems Is Nothing Then
                LostConnection()
                Return Nothing
            Else
                For Each objItem In colItems
                    Computers_Date_Time = objItem("LocalDateTime").ToString
                Next
            End If
            ' LocalDateTime is a CIM datetime string; with 1-based Mid, characters 9-10 are the
            ' hour, 11-12 the minute and 13-14 the second.
            iHour = Int32.Parse(Mid(Computers_Date_Time, 9, 2))
            iMinute = Int32.Parse(Mid(Computers_Date_Time, 11, 2))
            iSecond = Int32.Parse(Mid(Computers_Date_Time, 13, 2))
        End If
        ' Only whole hours of the console machine's own UTC offset are taken, so any half-hour
        ' part of the offset is dropped. With an offset of +2, a remote 14:30 becomes hour 12.
        iUtcOffsetHours = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).Hours
        ' The target is the next whole minute. Within the last four seconds it skips one more, so
        ' 10:41:57 gives 10:43 instead of a start time only seconds away.
        If iSecond > 55 Then
            iMinute = iMinute + 2
        Else
            iMinute = iMinute + 1
        End If
        ' At most 2 is added, so one subtraction is enough: minute 59 plus 1 gives 60, which
        ' becomes 0 with the hour raised by one.
        If iMinute > 59 Then
            iMinute = iMinute - 60
            iHour = iHour + 1
        End If
        ' update the computers time
        If iSecond < 45 Then
            ' The remote clock is set to 56 seconds past the minute before the target, so the job
            ' starts about four seconds later. This only happens below second 45, and a failure
            ' leaves the clock unchanged. Example: at 10:41:20 the target is 10:42 and the clock
            ' is set to 10:41:56.
            Dim iClock As Integer = iHour * 60 + iMinute - 1
            Try
                RemoteExec(strComputer, "cmd /c time " & iClock \ 60 & ":" & iClock Mod 60 & ":56", False)
            Catch ex As Exception

            End Try
        End If
        iHour = (iHour - iUtcOffsetHours + 24) Mod 24
        ' The asterisks fill the date part of a WMI schedule start time, so it matches any day.
        ' Seconds are always 00. Hour 9 and minute 5 give "********0905" followed by
        ' "00.000000-000".
        FullTimeString = "********" & iHour.ToString.PadLeft(2, "0"c) & iMinute.ToString.PadLeft(2, "0"c) & "00.000000-000"
        Return FullTimeString
    End Function
    Private Sub RebootPC(ByVal flag As Win32ShutdownFlag)
        Try
            Dim params(1) As Object
            Dim objItem As ManagementObject
            Dim colItems As ManagementObjectCollection = wmi.wmiQuery("SELECT * FROM win32_operatingsystem")
            If colItems Is Nothing Then
                LostConnection()
                Exit Sub
            Else
                ' Win32Shutdown takes the shutdown flags followed by a reserved value of 0.
                params(0) = flag
                params(1) = 0
                For Each objItem In colItems
                    objItem.InvokeMethod("Win32Shutdown", params)
                Next
                WriteLog(pc.Name & " - PowerOption: " & flag)
                ' A logoff leaves the machine reachable, so the form is kept. Every other flag
                ' takes the machine away, so the form is cleared.
                If flag <> Win32ShutdownFlag.Logoff Then ClearBoxes()
            End If
        Catch ex As Exception
            MsgBox("unable to perform action")
        End Try
    End Sub
    Private Sub openfolder(ByVal sFolder As String)
        ' The path is passed through a field, so it is read when the worker runs. Opening it off
        ' the UI thread keeps the form responsive, and errors are discarded.
        FolderToOpen = sFolder
        Dim bgw As New System.ComponentModel.BackgroundWorker
        AddHandler bgw.DoWork, AddressOf OpenFolder_DoWork
        bgw.RunWorkerAsync()
    End Sub
    Private Sub OpenFolder_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Process.Start(FolderToOpen)
        Catch ex As System.Exception
        End Try
    End Sub
    Public Sub CopyFiletoRemote(ByVal strCommand As String, Optional ByVal OverWriteExisting As Boolean = True)
        ' Nothing is copied when the local file does not exist, and no error is raised.
        If My.Computer.FileSystem.FileExists(strCommand) Then
            Dim CommandOnly As String
            Dim toLocation As String
            If InStr(strCommand, "\") <> 0 Then
                Dim tokens() As String = Split(strCommand, "\")
                CommandOnly = tokens(tokens.Length - 1)
            Else
                CommandOnly = strCommand
            End If
            ' Builds the admin share path: SystemDirectory "C:\Windows\system32" becomes
            ' "\\name\C$\Windows\system32".
            toLocation = "\\" & pc.Name & "\" & PC.SystemDirectory.Replace(":", "$")
            System.IO.File.Copy(strCommand, toLocation & "\" & CommandOnly, OverWriteExisting)
        End If

    End Sub
    Private Function UnZipFile(ByVal inputfile As String) As String
        ' Archives always unpack into the files folder beside the executable. The result is the
        ' string "Success" or "Fail".
        Dim outputfolder As String = My.Application.Info.DirectoryPath & "\files"
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\files\xzip.dll") Then
            Try
                ' The DLL is registered silently on every call, and Shell waits for regsvr32 to
                ' finish before the COM object is created.
                Shell("regsvr32 /s """ & My.Application.Info.DirectoryPath & "\files\xzip.dll" & """", vbHide, True)
                Dim objZip As Object = CreateObject("XStandard.Zip")
                objZip.UnPack(inputfile, outputfolder)
                objZip = Nothing
                Return "Success"
            Catch ex As Exception
                WriteLog("synevel - unzip file failed: " & ex.Message)
                Return "Fail"
            End Try
        Else
            WriteLog("synevel - file not found - xzip.dll")
            Return "Fail"
        End If
    End Function
    Private Sub RecursiveCopyFiles(ByVal sourceDir As String, ByVal destDir As String, ByVal fRecursive As Boolean, ByVal overWrite As Boolean)
        Dim dirs(), files() As String
        Dim i, Idx As Integer
        Dim dirname, filename As String

        ' add terminating slash if necessary
        If Not sourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            sourceDir &= System.IO.Path.DirectorySeparatorChar
        End If
        If Not destDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            destDir &= System.IO.Path.DirectorySeparatorChar
        End If

        If fRecursive = True Then
            ' get list of all subdirectories
            dirs = System.IO.Directory.GetDirectories(sourceDir)
            ' A directory with no subdirectories still gets its target created, so the file copies
            ' below have somewhere to land.
            If dirs.Length = 0 Then
                System.IO.Directory.CreateDirectory(destDir)
            Else
                ' process each directory
                For i = 0 To dirs.GetUpperBound(0)
                    ' isolate the dir name (strip everything before last "\"
                    Idx = dirs(i).LastIndexOf("\")
                    ' Keeps only the text after the last backslash, so "C:\src\bin" gives "bin".
                    dirname = dirs(i).Substring(Idx + 1, dirs(i).Length - (Idx + 1))

                    ' create the subdir in target
                    System.IO.Directory.CreateDirectory(destDir & dirname)

                    ' copy files from subdir to target (recursive)
                    RecursiveCopyFiles(dirs(i), destDir & dirname, fRecursive, overWrite)
                Next
            End If
        End If

        ' get list of all files
        files = System.IO.Directory.GetFiles(sourceDir)
        ' copy each file
        For i = 0 To files.GetUpperBound(0)

            Idx = files(i).LastIndexOf("\")
            filename = files(i).Substring(Idx + 1, files(i).Length - (Idx + 1))
            ' The first attempt never overwrites. When it fails for any reason, the file is copied
            ' again with overwrite only if overWrite is set; otherwise it is skipped without
            ' notice.
            Try
                ' try to copy
                System.IO.File.Copy(files(i), destDir & filename, False)
            Catch ex As Exception
                ' if error, must figure out cause
                If overWrite = False Then
                Else
                    System.IO.File.Copy(files(i), destDir & filename, True)
                End If
            End Try
        Next i
    End Sub
    Public Function IsFolder(ByVal path As String) As Boolean
        If Not path.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            path &= System.IO.Path.DirectorySeparatorChar
        End If
        If System.IO.Directory.Exists(path) = True Then
            Return True
        End If
        Return False
    End Function
    Private Function GetFolderName_From_Path(ByVal folderpath As String) As String
        If Not folderpath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            folderpath &= System.IO.Path.DirectorySeparatorChar
        End If
        ' The trailing separator makes the reversed path begin with a backslash, so tokens(1) is
        ' the last folder. "C:\a\b" reversed is "\b\a\:C", and tokens(1) reversed gives "b".
        Dim tokens() As String = Split(StrReverse(folderpath), "\")
        If tokens.Length > 1 Then
            Dim strFolderName As String = StrReverse(tokens(1))
            Return strFolderName
        End If
        Return String.Empty
    End Function
    Private Function Path_from_filename(ByVal filepath As String) As String
        If InStr(filepath, System.IO.Path.DirectorySeparatorChar) <> 0 Then
            Dim tokens() As String = Split(filepath, System.IO.Path.DirectorySeparatorChar)
            Dim strPath As String = String.Empty
            ' Every token but the last is joined with a trailing backslash, so "C:\a\b.txt" gives
            ' "C:\a\". Input with no separator comes back unchanged.
            For r As Integer = 0 To tokens.Length - 2
                strPath &= tokens(r) & "\"
            Next
            Return strPath
        End If
        Return filepath
    End Function
    Private Sub Tabholder1_Selecting(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles Tabholder1.Selecting
        ' Sets the button that Enter triggers for each tab. The gpo tab also loads its debug
        ' setting.
        Select Case LCase(Tabholder1.SelectedTab.Name)
            Case "os"
                Me.AcceptButton = GO_Button
            Case "network"
                Me.AcceptButton = networkupdate
            Case "services"
                Me.AcceptButton = refreshsvc
            Case "processes"
                Me.AcceptButton = ProcessRefresh
            Case "printers"
                Me.AcceptButton = Nothing
            Case "software"
                Me.AcceptButton = software_button
            Case "deploy"
                Me.AcceptButton = Nothing
            Case "message"
                Me.AcceptButton = Nothing
            Case "startup"
                Me.AcceptButton = startupbutton
            Case "aduser"
                Me.AcceptButton = userupdate_button
            Case "tools"
                Me.AcceptButton = Nothing
            Case "options"
                Me.AcceptButton = Save_Button
            Case "about"
                Me.AcceptButton = aboutOK
            Case "test"
                Me.AcceptButton = Nothing
            Case "gpo"
                Me.AcceptButton = Nothing
                GetCurrentDebugSetting()
            Case Else
                Me.AcceptButton = Me.GO_Button
        End Select
    End Sub
    Protected Friend Sub LostConnection()
        ' A worker thread hands the call to the form's own thread.
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf LostConnection)) : Exit Sub
        ' The flag makes the message and reset happen once per lost connection. Later calls only
        ' clear the notification.
        If bLostConnection = False Then
            bLostConnection = True
            MsgBox("The connection with " & pc.Name.ToUpper & " appears to have" & Chr(13) & _
                   "been lost." & Chr(13) & "The remote computer may have been turned off.", _
                       MsgBoxStyle.Critical, "SYNEVEL - Remote Connection Broken")
            ' Setting FormCleared to False forces ClearBoxes to run its full reset.
            FormCleared = False
            ClearBoxes()
            BackgroundWorker_HW.Dispose()
        End If
        notification_label.Text = ""
    End Sub
    Public Sub ClearBoxes()
        ' The full reset runs only once per connection, while the lines after End If run on every
        ' call.
        If FormCleared = False Then
            MicrosoftMMCToolStripMenuItem.Enabled = False
            RemoteControlToolStripMenuItem.Enabled = False
            If ToolbarEnabled.Checked = True Then
                ToolStrip1.Enabled = True
            Else
                ToolStrip1.Enabled = False
            End If
            WindRegMenuItem.Enabled = False
            RemRegMenuItem.Enabled = False
            TelnetMenu.Enabled = False
            MSinfoToolStripMenuItem.Enabled = False
            GPUpdateToolStripMenuItem.Enabled = False
            BothComputerAndUserToolStripMenuItem.Enabled = False
            OnlyUserToolStripMenuItem.Enabled = False
            NetSendMenu.Enabled = False
            LockMenu.Enabled = False
            adbutton.Enabled = False
            admanagement.Visible = False
            GO_Button.Enabled = True
            Button_openshare.Enabled = False

            HWButton.Enabled = False
            software_button.Enabled = False
            ProcessRefresh.Enabled = False
            refreshsvc.Enabled = False
            startupbutton.Enabled = False
            networkupdate.Enabled = False
            MappedDrivesButton.Enabled = False

            printerRefresh.Enabled = False

            ClearNetwork()
            ClearOS()
            clearHW()
            ListView_Services.Items.Clear()
            SvcDataTable = Nothing
            newprocess.Text = ""
            ListView_Processes.Items.Clear()
            ProcDataTable = Nothing
            pGrid_ID = ""
            pGrid_Name = ""
            pGrid_Path = ""
            swListView.Items.Clear()

            ClearPrinters()
            ClearGPOTab()

            _to.Text = ""
            RenameGroupBox.Enabled = False
            domainroleLabel.Text = ""
            oldname.Text = ""
            newname.Text = ""
            joindompass.Text = ""
            EnableRDPToolStripMenuItem.Enabled = False
            SaveToolStripMenuItem.Enabled = False
            AppendToolStripMenuItem.Enabled = False
            ShutDownMenu.Enabled = False
            LogOffMenu.Enabled = False
            LockMenu.Enabled = False

            NetSendTextBox.Text = ""
            msgboxTitle.Text = "Message From " & My.User.Name
            ClearStartUp()
            sitename.Text = ""
            org.Text = ""
            If AltUserCheckBox.Checked = True Then
                ' Removes the IPC$ session that alternate credentials may have opened to the
                ' remote machine.
                Shell("net use \\" & pc.Name & "\ipc$ /delete /y", AppWinStyle.Hide, False)
            End If
            System.GC.Collect()
            FormCleared = True
            ' PC may already be Nothing, and the resulting exception is ignored.
            Try
                PC.Clear()
                PC = Nothing
            Catch ex As Exception
            End Try
        End If
        GO_Button.Enabled = True
        sDrivesInUse = ""
        Me.AcceptButton = GO_Button
        Tabholder1.SelectedIndex = 0
        notification_label.Text = ""
        Panel2.Text = "ready"
        Panel3.Text = "© jane sample"
        ConnectionExists = False
        ClearADUser()
    End Sub
    Private Sub EnableButtons()
        ToolStrip1.Enabled = True
        SaveToolStripMenuItem.Enabled = True
        AppendToolStripMenuItem.Enabled = True
        RenameGroupBox.Enabled = True
        HWButton.Enabled = True
        addshare.Enabled = True
        software_button.Enabled = True
        ProcessRefresh.Enabled = True
        refreshsvc.Enabled = True
        startupbutton.Enabled = True
        networkupdate.Enabled = True
        MicrosoftMMCToolStripMenuItem.Enabled = True
        RemoteControlToolStripMenuItem.Enabled = True
        TelnetMenu.Enabled = True
        WindRegMenuItem.Enabled = True
        RemRegMenuItem.Enabled = True
        NetSendMenu.Enabled = True
        ShutDownMenu.Enabled = True
        MappedDrivesButton.Enabled = True
        printerRefresh.Enabled = True
        addptr.Enabled = True
        ptrrefresh.Enabled = True
        MSinfoToolStripMenuItem.Enabled = True
        GPO_EnableItems()
        button_clock.Enabled = True

    End Sub
    Private Sub SYNEVEL_CLOSE()
        Shell("net use \\" & pc.Name & "\ipc$ /delete /y", AppWinStyle.Hide, False)
        System.GC.Collect()
        End
    End Sub
    Public Sub WriteLog(ByVal Message As String)
        Try
            ' The log file is opened, appended and closed on each call, so it is not held between
            ' writes. Any failure to log is ignored.
            TraceLog = System.IO.File.AppendText(LogFilePath)
            TraceLog.WriteLine(Format(Now(), "dd MMM yyyy HH:mm:ss") & " - " & Message)
            TraceLog.Flush()
            TraceLog.Close()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ViewLogToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewLogToolStripMenuItem.Click
        Dim ViewLogCMD As New Process
        With ViewLogCMD.StartInfo
            .CreateNoWindow = True
            .FileName = "notepad.exe"
            .Arguments = LogFilePath
            .UseShellExecute = False
            .WindowStyle = ProcessWindowStyle.Hidden
            .RedirectStandardOutput = True
            .RedirectStandardInput = True
        End With
        ViewLogCMD.Start()
        ViewLogCMD = Nothing
    End Sub
    Private Sub ClearLogToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearLogToolStripMenuItem.Click
        ' TraceLog must have been assigned by WriteLog before this runs.
        TraceLog.Close()
        System.IO.File.Delete(LogFilePath)
        TraceLog = System.IO.File.CreateText(LogFilePath)
        TraceLog.Close()
    End Sub
    Private Sub CMCeventLog(ByVal sEvent As String)
        ' Entries go to the Application log under the source "SYNEVEL".
        Dim oMyLog As New System.Diagnostics.EventLog("Application", ".", "SYNEVEL")
        oMyLog.WriteEntry(sEvent)
    End Sub
    Private Sub LoadHistory()
        Me.computername.AutoCompleteMode = AutoCompleteMode.Suggest
        Me.computername.AutoCompleteSource = AutoCompleteSource.CustomSource
        Me.computername.MaxDropDownItems = 9
        ' The key must already exist; OpenSubKey returns Nothing for a missing key and the
        ' GetValue call then fails.
        Dim strHistory As String() = CType(Registry.CurrentUser.OpenSubKey("Software\Zalrorio").GetValue("HistoryItems"), String())
        If strHistory IsNot Nothing Then
            For Each item As String In strHistory
                If Not String.IsNullOrEmpty(item) Then
                    computername.Items.Add(item)
                    Me.computername.AutoCompleteCustomSource.Add(item)
                End If
            Next
        End If
    End Sub
    Private Sub SaveHistory()
        ' Only the first iHistorySize entries are saved, 40 when no value is stored. Since new
        ' names go to the top, these are the most recent. A size of 0 or less never equals the
        ' count, so the whole list is saved.
        Dim iHistorySize As Integer = CInt(Registry.CurrentUser.OpenSubKey("Software\Zalrorio").GetValue("HistorySize", 40))
        Dim iHistoryCount As Integer = 0
        Dim strData As New ArrayList
        Dim strHistory As String()
        For Each item As String In computername.Items
            strData.Add(item)
            iHistoryCount += 1
            If iHistoryCount = iHistorySize Then Exit For
        Next
        strHistory = CType(strData.ToArray(GetType(String)), String())
        Registry.CurrentUser.OpenSubKey("Software\Zalrorio", True).SetValue("HistoryItems", strHistory, RegistryValueKind.MultiString)
    End Sub
    Private Sub AddToHistory(ByVal strComputer As String)
        Dim intIndex As Integer
        Try
            ' An existing entry is removed before the insert, so a name appears once and moves to
            ' the top.
            intIndex = computername.FindStringExact(LCase(strComputer))
            If intIndex <> -1 Then
                computername.Items.RemoveAt(intIndex)
            End If
        Catch ex As Exception
        End Try
        computername.Items.Insert(0, LCase(strComputer))
        computername.AutoCompleteCustomSource.Add(LCase(strComputer))
        computername.AutoCompleteSource = AutoCompleteSource.CustomSource
    End Sub
    Private Sub exec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exec.Click
        ' The file is first copied into the remote system directory so the command can be found
        ' there.
        If copy.Checked = True Then
            CopyFiletoRemote(command.Text, True)
        End If
        ' The interactive path runs the command as a scheduled job starting now; otherwise it is
        ' executed directly.
        If interactively.Checked = True Then
            returnval.Text = ScheduleJob(pc.Name, command.Text, True, "now")
        Else
            Execute(command.Text, pc.Name, 0, 0)
            MsgBox("exe done")
        End If
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        GetScreenShot(pc.Name)
    End Sub
    Private Sub GetScreenShot(ByVal sComputer As String)
        Dim CaptureCmd As String
        Dim local_image As String
        Dim PathToExe As String = """" & My.Application.Info.DirectoryPath & "\Files\lsgrab.exe" & """"
        CaptureCmd = PathToExe & " /c:" & sComputer & " /p:" & """" & My.Application.Info.DirectoryPath & "\" & """"

        ' Shell waits for the capture tool, which writes <computer>.jpg into the application
        ' folder.
        Shell(CaptureCmd, vbHide, True)
        local_image = My.Application.Info.DirectoryPath & "\" & sComputer & ".jpg"
        If System.IO.File.Exists(local_image) = True Then
            ' An image of 20000 bytes or less is taken to mean a locked screen.
            If FileLen(local_image) > 20000 Then
                Process.Start(local_image)
            Else
                MsgBox("screen locked")
            End If
        Else
            MsgBox("screenshot not created")
        End If
    End Sub
    Private Sub stdInbtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles stdInbtn.Click
        read_console(testbox.Text)
    End Sub
    Private Sub Button4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button4.Click
        command_window(cmdtorun.Text)
    End Sub
    Private Sub command_window(ByVal Command_txt As String)

        'Create process
        Dim pProcess As New System.Diagnostics.Process()

        pProcess.StartInfo.FileName = "cmd.exe"

        'Set UseShellExecute to false for redirection
        pProcess.StartInfo.UseShellExecute = False

        pProcess.StartInfo.CreateNoWindow = True

        'Redirect the standard output of the command.  
        pProcess.StartInfo.RedirectStandardInput = True
        pProcess.StartInfo.RedirectStandardOutput = True
        pProcess.StartInfo.RedirectStandardError = True
        pProcess.Start()
        Dim writer As IO.StreamWriter = pProcess.StandardInput
        writer.AutoFlush = True
        Dim output As IO.StreamReader = pProcess.StandardOutput
        Dim errors As IO.StreamReader = pProcess.StandardError
        ' The error output is read alongside, so a full error pipe cannot stop cmd.
        errors.ReadToEndAsync()
        ' "exit" follows the command so cmd ends and EndOfStream can become true.
        writer.Write(Command_txt & Environment.NewLine)
        writer.Write("exit" & Environment.NewLine)
        Dim tmpStr As String
        While (output.EndOfStream = False)
            tmpStr = output.ReadLine
            If Not String.IsNullOrEmpty(tmpStr) Then
                ' Output is appended on the UI thread, and Refresh repaints the box while the loop
                ' still runs.
                testbox.AppendText(Trim(tmpStr) & Environment.NewLine)
                testbox.ScrollToCaret()
                testbox.Refresh()
            End If
        End While
        ' Once output has ended, cmd is killed if it is still alive and waited for, so ExitTime and
        ' ExitCode can be read.
        If Not pProcess.HasExited Then
            pProcess.Kill()
        End If
        pProcess.WaitForExit()
        Dim time As String
        time = pProcess.ExitTime
        Dim exitCode As Integer = pProcess.ExitCode
        writer.Close()
        output.Close()
        errors.Close()

        pProcess.Close()
    End Sub
    Private Sub read_console(ByVal Command As String)
        ' This Function Is Used To Run Command Into Command Prompt And The Output Is Shown 

        'Create The Instance Of The Process 
        Dim Pro As New Process
        'Name Of The Process To Start 
        Pro.StartInfo.FileName = "cmd.exe"
        'The Following property must be set to false To redirect The Input,Output And Error Stream Of The Cmd.exe 
        Pro.StartInfo.UseShellExecute = False

        Pro.StartInfo.CreateNoWindow = True
        'Tells The StartInfo To Redirect The Input,Output As well as The Error Output Of cmd.exe 
        Pro.StartInfo.RedirectStandardInput = True
        Pro.StartInfo.RedirectStandardOutput = True
        Pro.StartInfo.RedirectStandardError = True
        'Start The Process 
        Pro.Start()

        'Gets The Stream To Write/give Input To Cmd.exe 
        Dim Sin As System.IO.StreamWriter = Pro.StandardInput
        Dim Sou As System.IO.StreamReader = Pro.StandardOutput
        Dim Ser As System.IO.StreamReader = Pro.StandardError
        ' The error output is read alongside, so a full error pipe cannot stop cmd.
        Ser.ReadToEndAsync()
        'Enables Auto Flush so That Input Written To Stream Should Be Automatically Pased To Cmd.exe 
        Sin.AutoFlush = True

        'Writes The Command To Cmd.exe 
        Sin.Write(Command & System.Environment.NewLine)
        Sin.Write("exit" & System.Environment.NewLine)
        Dim tempstring As String
        ' ReadToEnd blocks until cmd closes its output, which the "exit" line causes.
        tempstring = Sou.ReadToEnd()

        If Pro.HasExited = False Then
            Pro.Kill()
        End If
        Pro.WaitForExit()
        MessageBox.Show("command window closed at: " & Pro.ExitTime & "." & Environment.NewLine & _
                        "Exit Code: " & Pro.ExitCode)


        Sin.Close()
        Sou.Close()
        Ser.Close()
        Pro.Close()

        MessageBox.Show(tempstring)

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        ListEventLog("Print", "EXAMPLEDOM\sample_user")
    End Sub
End Class
