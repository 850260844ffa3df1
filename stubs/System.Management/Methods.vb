' A stand-in for the WMI client: the WMI methods of the stand-in computers described in data files,
' changing their state the way Windows would, so that later queries show the change.
Namespace System.Management

    Partial Friend Class StandIn
        ' Class.Method|in-parameters|out-parameters, both in declared order (ReturnValue, a uint32,
        ' is always added to the out-parameters); * marks a static method, invoked on the class.
        Private Shared ReadOnly Sigs As String() = {
            "Win32_Service.StartService||", "Win32_Service.StopService||", "Win32_Service.PauseService||",
            "Win32_Service.ResumeService||", "Win32_Service.ChangeStartMode|StartMode|", "Win32_Service.Delete||",
            "*Win32_Service.Create|Name,DisplayName,PathName,ServiceType,ErrorControl,StartMode,DesktopInteract,StartName,StartPassword,LoadOrderGroup,LoadOrderGroupDependencies,ServiceDependencies|",
            "*Win32_Process.Create|CommandLine,CurrentDirectory,ProcessStartupInformation|ProcessId",
            "Win32_Process.Terminate|Reason|", "Win32_Process.GetOwner||User,Domain", "Win32_Process.GetOwnerSID||Sid",
            "*Win32_ScheduledJob.Create|Command,StartTime,RunRepeatedly,DaysOfWeek,DaysOfMonth,InteractWithDesktop|JobId",
            "Win32_ScheduledJob.Delete||",
            "*Win32_Share.Create|Path,Name,Type,MaximumAllowed,Description,Password,Access|", "Win32_Share.Delete||",
            "*Win32_Printer.AddPrinterConnection|Name|",
            "Win32_NetworkAdapterConfiguration.EnableDHCP||", "Win32_NetworkAdapterConfiguration.EnableStatic|IPAddress,SubnetMask|",
            "Win32_NetworkAdapterConfiguration.SetDNSServerSearchOrder|DNSServerSearchOrder|",
            "Win32_NetworkAdapterConfiguration.SetGateways|DefaultIPGateway,GatewayCostMetric|",
            "Win32_OperatingSystem.Win32Shutdown|Flags,Reserved|",
            "Win32_TerminalServiceSetting.SetAllowTSConnections|AllowTSConnections,ModifyFirewallException|",
            "Win32_ComputerSystem.Rename|Name,Password,UserName|",
            "*StdRegProv.GetStringValue|hDefKey,sSubKeyName,sValueName|sValue",
            "*StdRegProv.SetStringValue|hDefKey,sSubKeyName,sValueName,sValue|",
            "*StdRegProv.GetDWORDValue|hDefKey,sSubKeyName,sValueName|uValue",
            "*StdRegProv.SetDWORDValue|hDefKey,sSubKeyName,sValueName,uValue|",
            "*StdRegProv.EnumKey|hDefKey,sSubKeyName|sNames", "*StdRegProv.CreateKey|hDefKey,sSubKeyName|",
            "*StdRegProv.DeleteKey|hDefKey,sSubKeyName|"}

        ' {"[*]Class.Method", in-parameters, out-parameters}, or Nothing for an unknown method.
        Friend Shared Function Sig(cls As String, method As String) As String()
            For Each s In Sigs
                Dim p = s.Split("|"c)
                If Eq(p(0).TrimStart("*"c), cls & "." & method) Then Return p
            Next
            Return Nothing
        End Function

        Friend Shared Function Names(list As String) As String()
            Return If(list = "", New String() {}, list.Split(","c))
        End Function

        Private Shared Function U32(v As Object) As Object
            Return If(v Is Nothing, Nothing, CObj(CUInt(Convert.ToInt64(v) And &HFFFFFFFFL)))
        End Function

        Private Shared Function Strs(v As Object) As String()
            If v Is Nothing Then Return Nothing
            If TypeOf v Is String Then Return New String() {CStr(v)}
            Return DirectCast(v, IEnumerable).Cast(Of Object)().Select(Function(x) CStr(x)).ToArray()
        End Function

        Private Shared Function IsIP(s As String) As Boolean
            Return Regex.IsMatch(If(s, ""), "^((25[0-5]|2[0-4]\d|1?\d?\d)\.){3}(25[0-5]|2[0-4]\d|1?\d?\d)$")
        End Function

        Private Function Has(cls As String, name As Object) As Boolean
            Return OfClass(cls).Exists(Function(x) Eq(x.G("Name"), name))
        End Function

        Private Shared Function Pid(i As Inst) As Long
            Return Convert.ToInt64(If(i.G("ProcessId"), 0))
        End Function

        Friend Function Invoke(o As ManagementObject, method As String, inp As ManagementBaseObject) As ManagementBaseObject
            Dim s = Sig(o.Cls, method), t = o.Target, rv As UInteger = 0
            If s Is Nothing OrElse (t Is Nothing AndAlso Not s(0).StartsWith("*")) Then Throw New ManagementException("Invalid method")
            Dim a As Func(Of String, Object) = Function(n) If(inp IsNot Nothing AndAlso inp.Props.ContainsKey(n), inp.Props(n), Nothing)
            Dim r As New ManagementBaseObject
            For Each n In Names(s(2))
                r.Props(n) = Nothing
            Next
            Dim key = s(0).TrimStart("*"c).ToLowerInvariant(), m = key.Substring(key.IndexOf("."c) + 1)
            Select Case key
                Case "win32_service.create"
                    Dim dn = If(a("DisplayName"), a("Name"))
                    If String.IsNullOrEmpty(a("Name")) OrElse String.IsNullOrEmpty(a("PathName")) OrElse Mode(If(a("StartMode"), "Manual")) Is Nothing Then
                        rv = 21
                    ElseIf Has("Win32_Service", a("Name")) Then
                        rv = 23
                    Else
                        ' Only the name, display name, path, service type, start mode, desktop
                        ' interaction and start account are kept; ErrorControl, StartPassword, the
                        ' load order group and the dependencies are ignored here, while Windows
                        ' stores them with the new service.
                        Add("Win32_Service", "Name", a("Name"), "DisplayName", dn, "Caption", dn, "PathName", a("PathName"),
                            "StartName", If(a("StartName"), "LocalSystem"), "State", "Stopped", "Started", False, "StartMode", Mode(If(a("StartMode"), "Manual")),
                            "ServiceType", If(Convert.ToInt32(If(a("ServiceType"), 16)) = 32, "Share Process", "Own Process"),
                            "DesktopInteract", CBool(If(a("DesktopInteract"), False)), "AcceptPause", False, "AcceptStop", True, "ProcessId", 0UI)
                    End If
                Case "win32_process.create"
                    ' CurrentDirectory and ProcessStartupInformation are ignored in this stub,
                    ' while Windows starts the process in that directory with those startup
                    ' settings.
                    If String.IsNullOrWhiteSpace(a("CommandLine")) Then rv = 21 Else r.Props("ProcessId") = Run(a("CommandLine"), o.Scope.Owner(Me))
                ' Reason is ignored here; on Windows it becomes the exit code of the ended
                ' process.
                Case "win32_process.terminate"
                    If {"system idle process", "system", "csrss.exe"}.Contains(If(CStr(t.G("Name")), "").ToLowerInvariant()) Then
                        rv = 2
                    Else
                        Items.Remove(t)
                        For Each x In OfClass("Win32_Service").FindAll(Function(y) Pid(y) = Pid(t))
                            StopService(x)
                        Next
                    End If
                Case "win32_process.getowner", "win32_process.getownersid"
                    If t.G("@User") Is Nothing Then rv = 2
                    For Each n In Names(s(2))
                        r.Props(n) = t.G("@" & n)
                    Next
                Case "win32_scheduledjob.create"
                    If String.IsNullOrEmpty(a("Command")) OrElse Not Regex.IsMatch(If(CStr(a("StartTime")), ""), "^\*{8}([01]\d|2[0-3])[0-5]\d{3}\.\d{6}[+-]\d{3}$") Then
                        rv = 21
                    Else
                        Dim id = CUInt(OfClass("Win32_ScheduledJob").Select(Function(x) Convert.ToInt64(If(x.G("JobId"), 0))).DefaultIfEmpty(0).Max() + 1)
                        Add("Win32_ScheduledJob", "JobId", id, "Name", "At" & id, "Command", a("Command"), "StartTime", a("StartTime"),
                            "RunRepeatedly", CBool(If(a("RunRepeatedly"), False)), "DaysOfWeek", U32(a("DaysOfWeek")), "DaysOfMonth", U32(a("DaysOfMonth")),
                            "InteractWithDesktop", CBool(If(a("InteractWithDesktop"), False)))
                        r.Props("JobId") = id
                    End If
                Case "win32_share.create"
                    If String.IsNullOrEmpty(a("Name")) OrElse String.IsNullOrEmpty(a("Path")) Then
                        rv = 21
                    ElseIf Has("Win32_Share", a("Name")) Then
                        rv = 22
                    Else
                        Add("Win32_Share", "Name", a("Name"), "Path", a("Path"), "Type", U32(If(a("Type"), 0)), "Description", a("Description"),
                            "MaximumAllowed", U32(a("MaximumAllowed")), "AllowMaximum", a("MaximumAllowed") Is Nothing)
                    End If
                Case "win32_printer.addprinterconnection"
                    ' Any name starting with \\ is added as a connection without reaching that
                    ' server, whereas Windows connects to the print server first and fails when
                    ' the printer cannot be found there.
                    If Not If(CStr(a("Name")), "").StartsWith("\\") Then
                        rv = 1801
                    ElseIf Not Has("Win32_Printer", a("Name")) Then
                        Add("Win32_Printer", "Name", a("Name"), "Attributes", 528UI, "Local", False, "Network", True)
                    End If
                Case "win32_operatingsystem.win32shutdown"
                    ' 0 log off, 1 shut down, 2 reboot, 8 power off; +4 forces.
                    Dim f = CInt(Convert.ToInt64(If(a("Flags"), 0))) And Not 4
                    If f = 0 Then
                        LogOff()
                    ElseIf (f And 2) <> 0 Then
                        Reboot()
                    ElseIf (f And 9) <> 0 Then
                        Off = True
                    Else
                        rv = 21
                    End If
                Case "win32_terminalservicesetting.setallowtsconnections"
                    ' ModifyFirewallException is ignored in this stub, while Windows also changes
                    ' the Remote Desktop firewall exception when it is 1.
                    Put(t, "AllowTSConnections", U32(If(a("AllowTSConnections"), 0)))
                ' Password and UserName are ignored here, while Windows uses them to rename a
                ' computer in a domain.
                Case "win32_computersystem.rename"
                    ' Windows applies a new name at the next restart.
                    If String.IsNullOrWhiteSpace(a("Name")) Then rv = 87 Else NewName = CStr(a("Name")).Trim()
                Case "win32_scheduledjob.delete", "win32_share.delete"
                    Items.Remove(t)
                Case Else
                    If key.StartsWith("win32_service.") Then
                        rv = Service(m, t, a("StartMode"))
                    ElseIf key.StartsWith("stdregprov.") Then
                        rv = Registry(m, a, r)
                    ElseIf Not True.Equals(t.G("IPEnabled")) Then
                        rv = 84
                    Else
                        Dim ins = Names(s(1))
                        rv = Nic(m, t, Strs(If(ins.Length > 0, a(ins(0)), Nothing)), Strs(If(ins.Length > 1, a(ins(1)), Nothing)))
                    End If
            End Select
            r.Props("ReturnValue") = rv
            Return r
        End Function

        ' ManagementObject.Delete: the class's Delete method where it has one (an error fails), else
        ' the instance (a printer, say) is removed.
        Friend Sub Delete(o As ManagementObject)
            If o.Target Is Nothing Then Throw New ManagementException("Invalid operation")
            If Sig(o.Cls, "Delete") Is Nothing Then
                Items.Remove(o.Target)
            ElseIf CUInt(Invoke(o, "Delete", Nothing).Props("ReturnValue")) <> 0 Then
                Throw New ManagementException("Generic failure")
            End If
        End Sub

        Private Shared Function Mode(v As Object) As String
            If Eq(v, "Automatic") Then Return "Auto"
            If Eq(v, "Manual") OrElse Eq(v, "Disabled") Then Return StrConv(CStr(v), VbStrConv.ProperCase)
            Return Nothing
        End Function

        ' A running service that is deleted is marked for deletion, as Windows does: it stays until
        ' it stops (or the computer restarts), and every other method on it gives 16.
        Private Function Service(m As String, s As Inst, startMode As Object) As UInteger
            Dim st = CStr(s.G("State"))
            If s.P.ContainsKey("@Deleted") AndAlso m <> "stopservice" Then Return 16
            Select Case m
                Case "startservice"
                    If Eq(s.G("StartMode"), "Disabled") Then Return 14
                    If Not Eq(st, "Stopped") Then Return 10
                    ' A service shares the process of a running service with the same command (svchost -k group).
                    Dim path = CStr(s.G("PathName")), acct = CStr(If(s.G("StartName"), "LocalSystem"))
                    Dim host = OfClass("Win32_Service").Find(Function(x) x IsNot s AndAlso Pid(x) <> 0 AndAlso Eq(x.G("PathName"), path))
                    Put(s, "ProcessId", If(host IsNot Nothing, CUInt(Pid(host)),
                        Run(If(path, s.G("Name") & ".exe"), If(Eq(acct, "LocalSystem"), New String() {"NT AUTHORITY", "SYSTEM", "S-1-5-18"}, Owner(acct, Nothing)))))
                    Put(s, "State", "Running")
                    Put(s, "Started", True)
                    If Eq(s.G("Name"), "Spooler") Then LoadPrinters()
                    ' The controls it accepted when it last ran (a stopped one accepts none); stop at least.
                    Put(s, "AcceptStop", If(s.G("@AcceptStop"), True))
                    Put(s, "AcceptPause", If(s.G("@AcceptPause"), False))
                Case "stopservice"
                    ' Dependent services are not checked: a service that running services depend
                    ' on is stopped here, where Windows refuses with 3.
                    If Eq(st, "Stopped") OrElse False.Equals(s.G("AcceptStop")) Then Return 5
                    StopService(s)
                Case "pauseservice"
                    If Not Eq(st, "Running") Then Return 5
                    If Not True.Equals(s.G("AcceptPause")) Then Return 1
                    Put(s, "State", "Paused")
                Case "resumeservice"
                    If Not Eq(st, "Paused") Then Return 5
                    Put(s, "State", "Running")
                Case "changestartmode"
                    If Mode(startMode) Is Nothing Then Return 21
                    Put(s, "StartMode", Mode(startMode))
                Case "delete"
                    If Eq(st, "Stopped") Then Items.Remove(s) Else s.P("@Deleted") = True
            End Select
            Return 0
        End Function

        ' A starting spooler reads the local printers (Attributes bit 64) from the registry: one
        ' whose key under Print\Printers is gone is gone from Win32_Printer too.
        Private Sub LoadPrinters()
            Dim keys = Reg.Walk("HKLM\SYSTEM\CurrentControlSet\Control\Print\Printers", False)
            If keys IsNot Nothing Then Items.RemoveAll(Function(i) Eq(i.Cls, "Win32_Printer") AndAlso
                (Convert.ToInt64(If(i.G("Attributes"), 0)) And 64) <> 0 AndAlso Not keys.Subs.ContainsKey(CStr(i.G("Name"))))
        End Sub

        ' Stops a service, which then accepts no controls; its process ends when no other service runs in it.
        Private Sub StopService(s As Inst)
            Dim p = Pid(s)
            Put(s, "@AcceptStop", s.G("AcceptStop"))
            Put(s, "@AcceptPause", s.G("AcceptPause"))
            Put(s, "AcceptStop", False)
            Put(s, "AcceptPause", False)
            Put(s, "State", "Stopped")
            Put(s, "Started", False)
            Put(s, "ProcessId", 0UI)
            If p <> 0 AndAlso Not OfClass("Win32_Service").Exists(Function(x) Pid(x) = p) Then
                Items.RemoveAll(Function(x) Eq(x.Cls, "Win32_Process") AndAlso Pid(x) = p)
            End If
            If s.P.ContainsKey("@Deleted") Then Items.Remove(s)
        End Sub

        ' Win32_Process.Create: adds the process, gives its id; owner {domain, user, sid}. A script
        ' run by wscript or cscript is run at once instead (RunScript) and not listed.
        Friend Function Run(cmd As String, owner As String()) As UInteger
            cmd = cmd.Trim()
            Dim q = If(cmd.StartsWith(""""), cmd.IndexOf(""""c, 1), cmd.IndexOf(" "c))
            If q < 0 Then q = cmd.Length
            Dim exe = cmd.Substring(0, q).Trim(""""c), rest = cmd.Substring(Math.Min(q + 1, cmd.Length)).Trim()
            Dim nm = exe.Substring(exe.LastIndexOf("\"c) + 1)
            If Not nm.Contains(".") Then nm &= ".exe" : exe &= ".exe"
            LastPid = CUInt(Math.Max(LastPid, OfClass("Win32_Process").Select(AddressOf Pid).DefaultIfEmpty(0).Max()) + 4)
            If Regex.IsMatch(nm, "^[wc]script\.exe$", RegexOptions.IgnoreCase) Then
                Dim f = MapPath(Unquote(Regex.Replace(rest, "//\S+\s*", "")))
                If f IsNot Nothing AndAlso IO.File.Exists(f) Then RunScript(f)
                Return LastPid
            End If
            Dim sys = If(OfClass("Win32_OperatingSystem").Select(Function(o) CStr(o.G("SystemDirectory"))).FirstOrDefault(), "C:\Windows\system32")
            Add("Win32_Process", "Name", nm, "Caption", nm, "ProcessId", LastPid, "Handle", LastPid.ToString(), "CommandLine", cmd,
                "ExecutablePath", If(exe.Contains("\"), exe, sys & "\" & nm), "WorkingSetSize", 4194304UL, "KernelModeTime", 0UL, "UserModeTime", 0UL,
                "CreationDate", ManagementDateTimeConverter.ToDmtfDateTime(Date.Now), "@Domain", owner?(0), "@User", owner?(1), "@Sid", owner?(2))
            Return LastPid
        End Function

        ' Runs the static-address part of a VBScript file, as the program's static-address script
        ' uses it: an .ExecQuery("...") of Win32_NetworkAdapterConfiguration, name = Array("...", ...)
        ' lines, then .EnableStatic(ips, masks) and .SetGateways(gateways, metrics) calls applied to
        ' the adapters the query found, and .DeleteFile("C:\...") on this computer. Nothing else in
        ' the script is interpreted.
        Private Sub RunScript(file As String)
            Dim vars As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            Dim nics As New List(Of Inst)
            For Each l In IO.File.ReadAllLines(file)
                Dim q = Regex.Match(l, "\.ExecQuery\(\s*""([^""]*)""", RegexOptions.IgnoreCase)
                If q.Success Then
                    nics = Query(q.Groups(1).Value, Nothing).Select(Function(o) o.Target).ToList()
                    Continue For
                End If
                Dim m = Regex.Match(l, "^\s*(\w+)\s*=\s*Array\((.*)\)\s*$", RegexOptions.IgnoreCase)
                If m.Success Then
                    vars(m.Groups(1).Value) = Regex.Matches(m.Groups(2).Value, """((?:[^""]|"""")*)""|([^,\s]+)").Cast(Of Match)().
                        Select(Function(x) If(x.Groups(1).Success, x.Groups(1).Value.Replace("""""", """"), x.Groups(2).Value)).ToArray()
                    Continue For
                End If
                m = Regex.Match(l, "\.(EnableStatic|SetGateways)\(\s*(\w+)\s*,\s*(\w+)\s*\)", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim x As String() = Nothing, y As String() = Nothing
                    vars.TryGetValue(m.Groups(2).Value, x)
                    vars.TryGetValue(m.Groups(3).Value, y)
                    For Each n In nics
                        Nic(m.Groups(1).Value.ToLowerInvariant(), n, x, y)
                    Next
                    Continue For
                End If
                m = Regex.Match(l, "\.DeleteFile\(\s*""([^""]*)""", RegexOptions.IgnoreCase)
                Dim p = If(m.Success, MapPath(m.Groups(1).Value), Nothing)
                If p IsNot Nothing Then IO.File.Delete(p)
            Next
        End Sub

        ' The Win32_NetworkAdapterConfiguration methods; x and y are the two in-parameters.
        Private Function Nic(m As String, t As Inst, x As String(), y As String()) As UInteger
            If x IsNot Nothing Then x = x.Select(Function(v) If(v, "").Trim()).Where(Function(v) v <> "").ToArray()
            If x IsNot Nothing AndAlso x.Length = 0 Then x = Nothing
            Select Case m
                Case "enabledhcp"
                    Put(t, "DHCPEnabled", True)
                Case "enablestatic"
                    If x Is Nothing OrElse Not x.All(AddressOf IsIP) Then Return 70
                    If y Is Nothing OrElse y.Length <> x.Length OrElse Not y.All(AddressOf IsIP) Then Return 66
                    Put(t, "IPAddress", x)
                    Put(t, "IPSubnet", y)
                    Put(t, "DHCPEnabled", False)
                Case "setdnsserversearchorder"
                    If x IsNot Nothing AndAlso Not x.All(AddressOf IsIP) Then Return 70
                    Put(t, "DNSServerSearchOrder", x)
                Case "setgateways"
                    If x IsNot Nothing AndAlso Not x.All(AddressOf IsIP) Then Return 67
                    Put(t, "DefaultIPGateway", x)
                    Put(t, "GatewayCostMetric", If(x Is Nothing, Nothing, Enumerable.Range(0, x.Length).Select(
                        Function(k) If(y IsNot Nothing AndAlso k < y.Length, UShort.Parse(y(k), CultureInfo.InvariantCulture), 1US)).ToArray()))
            End Select
            Return 0
        End Function

        ' Logging off ends explorer.exe and the other processes of its owner.
        Private Sub LogOff()
            For Each e In OfClass("Win32_Process").FindAll(Function(p) Eq(p.G("Name"), "explorer.exe"))
                Dim u = e.G("@User"), d = e.G("@Domain")
                Items.RemoveAll(Function(p) p Is e OrElse (u IsNot Nothing AndAlso Eq(p.Cls, "Win32_Process") AndAlso Eq(p.G("@User"), u) AndAlso Eq(p.G("@Domain"), d)))
            Next
        End Sub

        Private Sub Reboot()
            ' Only the logged-on users' processes and the services marked for deletion go, and the
            ' computer answers again at once; other processes and services stay as they were,
            ' unlike Windows, where a restart ends every process and starts the automatic services
            ' again.
            LogOff()
            Items.RemoveAll(Function(i) i.P.ContainsKey("@Deleted"))
            For Each i In OfClass("Win32_OperatingSystem")
                Put(i, "LastBootUpTime", ManagementDateTimeConverter.ToDmtfDateTime(Date.Now))
                If NewName IsNot Nothing Then Put(i, "CSName", NewName)
            Next
            If NewName IsNot Nothing Then
                For Each i In OfClass("Win32_ComputerSystem")
                    Put(i, "Name", NewName)
                Next
            End If
            NewName = Nothing
        End Sub

        ' StdRegProv on the file's registry. Codes as Windows gives them: 1 value missing, 2 key
        ' missing, 5 key has subkeys, 6 bad hive, 2147749893 value of another type.
        Private Function Registry(m As String, a As Func(Of String, Object), r As ManagementBaseObject) As UInteger
            Dim h = (Convert.ToInt64(If(a("hDefKey"), &H80000002UI)) And &HFFFFFFFFL) - &H80000000L
            ' Only the hives from HKEY_CLASSES_ROOT (h 0) to HKEY_USERS (h 3) are kept, so
            ' HKEY_CURRENT_CONFIG, 0x80000005 and thus h 5, gives 6 here, though StdRegProv on
            ' Windows accepts it.
            If h < 0 OrElse h > 3 Then Return 6
            Dim root = Reg.Walk(Hives(CInt(h)), False)
            Dim kp = If(CStr(a("sSubKeyName")), ""), vn = If(CStr(a("sValueName")), "")
            Dim k = root.Walk(kp, m = "createkey"), v As Object = Nothing
            If k Is Nothing Then Return 2
            Select Case m
                Case "getstringvalue", "getdwordvalue"
                    If Not k.Vals.TryGetValue(vn, v) Then Return 1
                    If v.GetType() IsNot If(m = "getstringvalue", GetType(String), GetType(UInteger)) Then Return 2147749893UI
                    r.Props(If(m = "getstringvalue", "sValue", "uValue")) = v
                Case "setstringvalue"
                    k.Vals(vn) = If(CStr(a("sValue")), "")
                    ' Windows reports the SearchList of Tcpip\Parameters as every adapter's suffix search order.
                    If h = 2 AndAlso Eq(kp.Trim("\"c), "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters") AndAlso Eq(vn, "SearchList") Then
                        For Each n In OfClass("Win32_NetworkAdapterConfiguration").FindAll(Function(i) True.Equals(i.G("IPEnabled")))
                            Put(n, "DNSDomainSuffixSearchOrder", CStr(k.Vals(vn)).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
                        Next
                    End If
                Case "setdwordvalue"
                    k.Vals(vn) = U32(If(a("uValue"), 0))
                Case "enumkey"
                    If k.Subs.Count > 0 Then r.Props("sNames") = k.Subs.Keys.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToArray()
                Case "deletekey"
                    If k Is root OrElse k.Subs.Count > 0 Then Return 5
                    Dim parts = kp.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
                    root.Walk(String.Join("\", parts, 0, parts.Length - 1), False).Subs.Remove(parts.Last())
            End Select
            Return 0
        End Function
    End Class
End Namespace
