' J10 AD user (the slapd directory of stubs/ldap), J36 message, J38 rename, J39 deploy.
Public Class AdMessageRenameDeployTests
    ''' <summary>
    ''' xUnit makes a new instance of the test class for each Fact, so Reset runs before every test
    ''' in this class.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' The text is read again on each call, so the two calls in one assertion line below see the
    ''' box after the clicks that came before it.
    ''' </summary>
    Private Shared Function Info() As String
        Return Ui(Function() Main.aduserinfo.Text)
    End Function

    <Fact>
    Public Sub J10_AdButtonShowsTheLoggedOnUsersAccountAdManagementStartsAdmgmtAndClearEmptiesIt()
        Connect()
        Ui(Sub() Main.adbutton.PerformClick())
        Assert.Equal("aduser", Ui(Function() Find(Of TabControl)("Tabholder1").SelectedTab.Name))
        Assert.Equal("jdoe", Ui(Function() Main.aduserName.Text))
        Assert.Contains("displayName: John Doe", Info())
        Assert.Contains("memberOf: cn=Helpdesk,cn=Users,dc=example,dc=local", Info())
        ' The expected value is built in code from a UTC time, converted with ToLocalTime and
        ' formatted with the default ToString, so it matches in any time zone and culture as long
        ' as the form shows the local time the same way.
        Assert.Contains("lastLogon: " & New Date(2025, 6, 2, 8, 15, 0, DateTimeKind.Utc).ToLocalTime().ToString, Info())
        Assert.Contains("account: enabled", Info())
        Assert.True(Ui(Function() Main.admanagement.Visible))
        Ui(Sub() Main.admanagement.PerformClick())
        ' This is polled rather than asserted once, because the admgmt command line may appear
        ' only some time after the click.
        WaitUntil(Function() Calls().Contains("admgmt.exe /d:CORP /u:jdoe"))
        Ui(Sub() Main.ButtonClear.PerformClick())
        ' Joining both texts lets one assertion check that the info box and the name box are both
        ' empty, since the result is "" only when each part is.
        Assert.Equal("", Info() & Ui(Function() Main.aduserName.Text))
        Assert.False(Ui(Function() Main.admanagement.Visible))
    End Sub

    <Fact>
    Public Sub J10_LookUpTakesTheTypedUserShowsDisabledAccountsEscapesTheFilterAndFallsBackToTheCurrentUser()
        Connect()
        Ui(Sub() Main.ADUserToolStripMenuItem.PerformClick())
        ' Typing the name, clicking update and reading the info text all happen in one call, so
        ' the text returned belongs to that lookup.
        Dim lookUp = Function(user As String) Ui(Function()
                                                     Main.aduserName.Text = user
                                                     Main.userupdate_button.PerformClick()
                                                     Return Main.aduserinfo.Text
                                                 End Function)
        Dim bob As String = lookUp("bjones")
        Assert.Contains("displayName: Bob Jones", bob)
        Assert.Contains("account: disabled", bob)
        ' A disabled account with no groups gets no memberOf line at all, not an empty one.
        Assert.DoesNotContain("memberOf", bob)
        ' An unescaped * in an LDAP filter would match jdoe as a wildcard, so "not found" here
        ' shows that the asterisk reaches the directory as a literal character.
        Assert.Equal("jdo* was not found in the directory", lookUp("jdo*"))
        ' A blank name (one space) falls back to the logged-on user: the lookup returns jdoe's
        ' entry and rewrites the name box to jdoe.
        Assert.Contains("sAMAccountName: jdoe", lookUp(" "))
        Assert.Equal("jdoe", Ui(Function() Main.aduserName.Text))
    End Sub

    <Fact>
    Public Sub J36_SendMessageRunsAMessageBoxScriptInteractivelyForTheLoggedOnUser()
        Connect()
        Ui(Sub() Main.NetSendMenu.PerformClick())
        Assert.Equal("message", Ui(Function() Find(Of TabControl)("Tabholder1").SelectedTab.Name))
        Assert.Equal("jdoe", Ui(Function() Main._to.Text))
        Ui(Sub()
               Main.msgboxTitle.Text = "IT ""desk"""
               Main.NetSendTextBox.Text = "Save your work" & vbCrLf & "now"
               Main.sendmessage.PerformClick()
           End Sub)
        Dim script As String() = File.ReadAllLines("/localhost/c$/message.vbs")
        ' 64 is the MsgBox information icon, and the VB literal doubles every quote again, so IT
        ' """"desk"""" here is IT ""desk"" in the script.
        Assert.Equal("MsgBox ""Save your work"" & vbCrLf & ""now"", 64, ""IT """"desk""""""", script(0))
        Assert.Equal("CreateObject(""Scripting.FileSystemObject"").DeleteFile(""C:\message.vbs"")", script(1))
        ' Only scheduled jobs with InteractWithDesktop True are counted, so a job made without
        ' that flag would leave this array empty; exactly one job must run wscript on the script.
        Dim jobs As String() = Ui(Function() Main.wmi.wmiQuery("SELECT Command FROM Win32_ScheduledJob WHERE InteractWithDesktop = True").Cast(Of Object).Select(Function(j) CStr(j("Command"))).ToArray())
        Assert.Equal({"wscript.exe c:\message.vbs"}, jobs)
        Assert.Equal("message sent to jdoe", Ui(Function() Main.Panel2.Text))
    End Sub

    <Fact>
    Public Sub J38_RenameTellsTheResultAndTheComputerHasTheNewNameAfterARestart()
        Connect()
        Assert.Equal("WS-LAB01", Ui(Function() Main.oldname.Text))
        Assert.Equal("Member Workstation", Ui(Function() Main.domainroleLabel.Text))
        Ui(Sub()
               Main.ToolsToolStripMenuItem1.PerformClick()
               ' The new name has spaces around it, but the expected message names WS-LAB99
               ' without them, so the name has to be trimmed before the rename.
               Main.newname.Text = " WS-LAB99 "
               Main.renamebutton.PerformClick()
           End Sub)
        ' Comparing against a one-element array requires exactly one message: the result of the
        ' rename and nothing else.
        Assert.Equal({"Rename: localhost will be WS-LAB99 after a restart."}, Messages.ToArray())
        Ui(Sub() Main.ForceRebootToolStripMenuItem.PerformClick())
        Connect()
        Assert.Equal("WS-LAB99", Ui(Function() Main.oldname.Text))
    End Sub

    ''' <summary>
    ''' CopyFileEx (kernel32) fails here after the remote folder is made; its progress callback, which
    ''' no control starts, is called as CopyFileEx would: 400 of 1000 bytes is 40 %.
    ''' </summary>
    <Fact>
    Public Sub J39_DeployMakesTheRemoteFolderCountsTheFolderOnceAndShowsProgress()
        ' Unique names (32 hex digits from the "N" format) keep repeated or parallel runs from
        ' sharing a source or target folder.
        Dim source As String = Path.Combine(Path.GetTempPath(), "synevel-deploy-" & Guid.NewGuid.ToString("N"))
        Dim target As String = "deploy-" & Guid.NewGuid.ToString("N")
        Directory.CreateDirectory(Path.Combine(source, "x", "y"))
        ' A VB array bound is its upper index, so Byte(299) is 300 bytes and Byte(699) is 700,
        ' 1000 bytes in all under x/y.
        File.WriteAllBytes(Path.Combine(source, "x", "y", "a.bin"), New Byte(299) {})
        File.WriteAllBytes(Path.Combine(source, "x", "y", "b.bin"), New Byte(699) {})
        Connect()
        Ui(Sub()
               Main.DeployToolStripMenuItem.PerformClick()
               Main.deployfolder.Text = source & "-missing"
               Main.deploybutton.PerformClick()
               Main.deployfolder.Text = source
               Main.deploytarget.Text = "c:\" & target
               Main.deploybutton.PerformClick()
               Main.deploybutton.PerformClick()
           End Sub)
        Assert.True(Directory.Exists("/localhost/c$/" & target & "/x/y"))
        Assert.EndsWith(": folder not found: " & source & "-missing", Messages(0))
        Assert.Equal(2, Messages.Where(Function(m) m.Contains("copy failed: ")).Count)
        Dim progress = GetType(Form1).GetMethod("CopyFolderProgress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal(40, Ui(Function()
                                ' The arguments follow CopyFileEx's progress routine: total size,
                                ' bytes transferred, stream size, stream bytes, stream number,
                                ' reason, two handles, data. 400 bytes out of the 1000 of a.bin
                                ' and b.bin gives 40; had the two deploys added the folder twice,
                                ' 400 of 2000 would give 20.
                                progress.Invoke(Main, New Object() {300L, 400L, 300L, 400L, 1, 0, 0, 0, 0})
                                Return Main.ProgressBar1.Value
                            End Function))
        Directory.Delete("/localhost/c$/" & target, True)
        Directory.Delete(source, True)
    End Sub

End Class
