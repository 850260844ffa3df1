' A stand-in for the WMI client: loads the stand-in computers described in data files, keeps their
' state and answers WQL queries as they would.
'
' FILES: one UTF-8 text file per computer, <computername>.txt (name matched case-insensitively), in
' the folder named by the environment variable SYNEVEL_STANDINS, else the folder "computers" beside
' System.Management.dll. No file: the computer does not answer. "." or no computer means localhost.
' All WMI namespaces of a computer read the same file. A file is read once; its state then lives in
' memory for the whole process (keyed by the file's full path), so a method's change is seen by
' later queries and connections.
'
' FORMAT
'   # comment                      a line starting with #; blank lines are ignored too
'   [computer]                     stand-in settings:
'     account=DOMAIN\user password [SID]  credentials a connection may give (repeatable; the user
'                                  after the last \ compared case-insensitively, the password
'                                  exactly, no spaces). A connection without a username (the
'                                  operator's own logon) is always accepted.
'     operator=DOMAIN\user [SID]   owner of the processes a connection without a username starts
'     power=off                    the computer starts switched off
'   [ClassName]                    one WMI instance; repeat the header for each instance. A header
'                                  with no property lines only declares the class (no instances).
'     Property=value               a string (the rest of the line, trimmed)
'     Property:type=value          uint8 uint16 uint32 uint64 sint8 sint16 sint32 sint64 real32
'                                  real64 boolean datetime string
'     Property:type[]=a,b,c        an array, comma-separated; empty value = empty array
'     datetime values              yyyymmddHHMMSS.mmmmmm+UUU; now, now+N, now-N: the local time N
'                                  seconds off, read at every query (a live clock); loaded,
'                                  loaded-N: fixed when the file is read
'     @Name=value                  a stand-in fact, never a property (a process's @User, @Domain,
'                                  @Sid for GetOwner and GetOwnerSID)
'   [HKLM\Some\Key]                a registry key for StdRegProv (hives HKCR HKCU HKLM HKU); it and
'                                  its parents exist even without value lines. Values:
'     Name=text (REG_SZ)  Name:dword=1 or 0x1  Name:qword=1  Name:multi=a,b  Name:binary=00 ff 10
'     @=text              the key's default value
'   Names cannot contain "="; all names are case-insensitive. A property one instance has and
'   another lacks reads as Nothing there; one no instance has is "Not found" unless selected.
Namespace System.Management

    ' One WMI instance: its class and its values, @facts included.
    Friend Class Inst
        Public ReadOnly Cls As String
        Public ReadOnly P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(cls As String)
            Me.Cls = cls
        End Sub

        ' The value as WMI hands it out: Nothing when unset, a copy of an array, a live clock read
        ' now.
        Public Function G(name As String) As Object
            Dim v As Object = Nothing
            P.TryGetValue(name, v)
            If TypeOf v Is LiveTime Then Return ManagementDateTimeConverter.ToDmtfDateTime(Date.Now.AddSeconds(DirectCast(v, LiveTime).Secs))
            If TypeOf v Is Array Then Return DirectCast(v, Array).Clone()
            Return v
        End Function
    End Class

    Friend Class LiveTime
        Public Secs As Double
    End Class

    Friend Class RegKey
        Public ReadOnly Subs As New Dictionary(Of String, RegKey)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' The key at path below this one ("" is this one). create makes the missing keys; otherwise
        ' a missing key gives Nothing.
        Public Function Walk(path As String, create As Boolean) As RegKey
            Dim k = Me
            For Each part In If(path, "").Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim n As RegKey = Nothing
                If Not k.Subs.TryGetValue(part, n) Then
                    If Not create Then Return Nothing
                    n = New RegKey
                    k.Subs(part) = n
                End If
                k = n
            Next
            Return k
        End Function
    End Class

    ' One stand-in computer. All state is read and changed inside SyncLock Gate.
    Partial Friend Class StandIn
        Friend Shared ReadOnly Gate As New Object
        Private Shared ReadOnly Loaded As New Dictionary(Of String, StandIn)
        Friend Shared ReadOnly Hives As String() = {"HKCR", "HKCU", "HKLM", "HKU"}
        Private Shared ReadOnly TypeMap As New Dictionary(Of String, Type) From {
            {"uint8", GetType(Byte)}, {"uint16", GetType(UShort)}, {"uint32", GetType(UInteger)}, {"uint64", GetType(ULong)},
            {"sint8", GetType(SByte)}, {"sint16", GetType(Short)}, {"sint32", GetType(Integer)}, {"sint64", GetType(Long)},
            {"real32", GetType(Single)}, {"real64", GetType(Double)}, {"boolean", GetType(Boolean)},
            {"datetime", GetType(String)}, {"string", GetType(String)}}

        Public ReadOnly Name As String
        Public ReadOnly Items As New List(Of Inst)
        ' class -> the property names its instances have had
        Public ReadOnly Classes As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        ' children HKCR, HKCU, HKLM, HKU
        Public ReadOnly Reg As New RegKey
        Private ReadOnly Accounts As New List(Of String())
        Public OperatorAcct As String()
        Public Off As Boolean
        Public NewName As String
        Private LastPid As UInteger

        ' The stand-in named name, Nothing when it has no data file.
        Friend Shared Function Find(name As String) As StandIn
            If String.IsNullOrEmpty(name) OrElse name = "." Then name = "localhost"
            Dim dir = Environment.GetEnvironmentVariable("SYNEVEL_STANDINS")
            If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Path.GetDirectoryName(GetType(StandIn).Assembly.Location), "computers")
            If Not Directory.Exists(dir) Then Return Nothing
            For Each f In Directory.GetFiles(dir, "*.txt")
                If Not Eq(Path.GetFileNameWithoutExtension(f), name) Then Continue For
                f = Path.GetFullPath(f)
                Dim c As StandIn = Nothing
                If Not Loaded.TryGetValue(f, c) Then
                    c = New StandIn(f)
                    Loaded(f) = c
                End If
                Return c
            Next
            Return Nothing
        End Function

        Private Sub New(file As String)
            Name = Path.GetFileNameWithoutExtension(file)
            For Each h In Hives
                Reg.Walk(h, True)
            Next
            Dim cur As Inst = Nothing, key As RegKey = Nothing, settings = False, n = 0
            For Each raw In IO.File.ReadAllLines(file, Text.Encoding.UTF8)
                n += 1
                Dim line = raw.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim sec = line.Substring(1, line.Length - 2).Trim()
                    cur = Nothing
                    key = Nothing
                    settings = Eq(sec, "computer")
                    If settings Then Continue For
                    If Hives.Contains(sec.Split("\"c)(0).ToUpperInvariant()) Then
                        key = Reg.Walk(sec, True)
                    Else
                        cur = New Inst(sec)
                        Schema(sec)
                    End If
                    Continue For
                End If
                Dim eqAt = line.IndexOf("="c)
                If eqAt <= 0 OrElse Not (settings OrElse key IsNot Nothing OrElse cur IsNot Nothing) Then
                    Throw New FormatException(file & " line " & n & ": expected Name=value inside a [section]")
                End If
                Dim pn = line.Substring(0, eqAt).Trim(), v = line.Substring(eqAt + 1).Trim(), t = ""
                Dim colon = pn.LastIndexOf(":"c)
                If colon > 0 Then
                    t = pn.Substring(colon + 1).Trim().ToLowerInvariant()
                    If TypeMap.ContainsKey(t.Replace("[]", "")) OrElse {"dword", "qword", "multi", "binary"}.Contains(t) Then
                        pn = pn.Substring(0, colon).Trim()
                    Else
                        t = ""
                    End If
                End If
                Try
                    If settings Then
                        Setting(pn, v)
                    ElseIf key IsNot Nothing Then
                        key.Vals(If(pn = "@", "", pn)) = RegValue(t, v)
                    Else
                        If Not Items.Contains(cur) Then Items.Add(cur)
                        Put(cur, pn, WmiValue(t, v))
                    End If
                Catch ex As Exception
                    Throw New FormatException(file & " line " & n & ": " & ex.Message)
                End Try
            Next
        End Sub

        Private Sub Setting(k As String, v As String)
            Dim t = v.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Select Case k.ToLowerInvariant()
                Case "account" : Accounts.Add(New String() {t(0), If(t.Length > 1, t(1), ""), If(t.Length > 2, t(2), Nothing)})
                Case "operator" : OperatorAcct = Owner(t(0), If(t.Length > 1, t(1), Nothing))
                Case "power" : Off = Eq(v, "off")
            End Select
        End Sub

        ' {domain, user, sid} from DOMAIN\user.
        Friend Shared Function Owner(acct As String, sid As String) As String()
            Dim b = acct.LastIndexOf("\"c)
            Return New String() {If(b < 0, "", acct.Substring(0, b)), acct.Substring(b + 1), sid}
        End Function

        ' The account line these credentials match, as {domain, user, sid}; Nothing when none.
        Friend Function Account(user As String, password As String) As String()
            Dim u = user.Substring(user.LastIndexOf("\"c) + 1)
            For Each a In Accounts
                Dim o = Owner(a(0), a(2))
                If Eq(o(1), u) AndAlso a(1) = If(password, "") Then Return o
            Next
            Return Nothing
        End Function

        Private Shared Function WmiValue(t As String, v As String) As Object
            If t = "" Then Return v
            If t.EndsWith("[]") Then
                Dim et = t.Substring(0, t.Length - 2)
                Dim parts = If(v = "", New String() {}, v.Split(","c))
                Dim a = Array.CreateInstance(TypeMap(et), parts.Length)
                For i = 0 To parts.Length - 1
                    a.SetValue(WmiValue(et, parts(i).Trim()), i)
                Next
                Return a
            End If
            If t = "datetime" Then
                Dim m = Regex.Match(v, "^(now|loaded)\s*([+-]\s*\d+)?$", RegexOptions.IgnoreCase)
                If Not m.Success Then Return v
                Dim s = If(m.Groups(2).Success, Double.Parse(m.Groups(2).Value.Replace(" ", ""), CultureInfo.InvariantCulture), 0)
                If Eq(m.Groups(1).Value, "now") Then Return New LiveTime With {.Secs = s}
                Return ManagementDateTimeConverter.ToDmtfDateTime(Date.Now.AddSeconds(s))
            End If
            Return Convert.ChangeType(v, TypeMap(t), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function RegValue(t As String, v As String) As Object
            Dim num = Function() If(v.StartsWith("0x", StringComparison.OrdinalIgnoreCase), Convert.ToUInt64(v.Substring(2), 16), ULong.Parse(v, CultureInfo.InvariantCulture))
            Select Case t
                Case "dword" : Return CUInt(num())
                Case "qword" : Return num()
                Case "multi" : Return If(v = "", New String() {}, v.Split(","c))
                Case "binary" : Return v.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Convert.ToByte(x, 16)).ToArray()
                Case Else : Return v
            End Select
        End Function

        Friend Shared Function Eq(a As Object, b As String) As Boolean
            Return String.Equals(If(a Is Nothing, Nothing, a.ToString()), b, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function Unquote(s As String) As String
            s = s.Trim()
            If s.Length >= 2 AndAlso (s(0) = "'"c OrElse s(0) = """"c) AndAlso s(s.Length - 1) = s(0) Then
                s = Regex.Replace(s.Substring(1, s.Length - 2), "\\(.)", "$1")
            End If
            Return s
        End Function

        Friend Function Schema(cls As String) As List(Of String)
            Dim l As List(Of String) = Nothing
            If Not Classes.TryGetValue(cls, l) Then
                l = New List(Of String)
                Classes(cls) = l
            End If
            Return l
        End Function

        ' Sets a value (keeping the name's first spelling) and adds it to its class's properties.
        Friend Sub Put(i As Inst, n As String, v As Object)
            i.P(n) = v
            If n.StartsWith("@") Then Return
            Dim l = Schema(i.Cls)
            If Not l.Exists(Function(x) Eq(x, n)) Then l.Add(n)
        End Sub

        ' A new instance from name, value pairs.
        Friend Function Add(cls As String, ParamArray kv As Object()) As Inst
            Dim i As New Inst(If(Classes.Keys.FirstOrDefault(Function(x) Eq(x, cls)), cls))
            For k = 0 To kv.Length - 2 Step 2
                Put(i, CStr(kv(k)), kv(k + 1))
            Next
            Items.Add(i)
            Return i
        End Function

        Friend Function OfClass(cls As String) As List(Of Inst)
            Return Items.FindAll(Function(i) Eq(i.Cls, cls))
        End Function

        ' SELECT *|prop, prop... FROM class [WHERE prop op value [AND ...]], op one of = <> !=
        ' < > <= >=, value a 'string' (\\ and \' escapes), a number or True/False.
        ' Strings compare case-insensitively, numbers numerically (a quoted '2' equals a uint32 2);
        ' a null or array property matches nothing.
        Friend Function Query(wql As String, scope As ManagementScope) As List(Of ManagementObject)
            Dim m = Regex.Match(If(wql, ""), "^\s*select\s+(.+?)\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New ManagementException("Invalid query")
            Dim cls = m.Groups(2).Value
            If Not Classes.ContainsKey(cls) Then Throw New ManagementException("Invalid class")
            Dim schema = Classes(cls), sel As New List(Of String)
            If m.Groups(1).Value.Trim() = "*" Then
                sel.AddRange(schema)
            Else
                For Each s In m.Groups(1).Value.Split(","c)
                    Dim n = s.Trim()
                    If Not Regex.IsMatch(n, "^\w+$") Then Throw New ManagementException("Invalid query")
                    sel.Add(If(schema.Find(Function(x) Eq(x, n)), n))
                Next
            End If
            Dim conds As New List(Of String())
            If m.Groups(3).Success Then
                Dim toks = Regex.Matches(m.Groups(3).Value, "'(?:[^'\\]|\\.)*'|""(?:[^""\\]|\\.)*""|<>|!=|<=|>=|[=<>]|[^\s=<>!'""]+").Cast(Of Match)().Select(Function(x) x.Value).ToList()
                For k = 0 To toks.Count - 1 Step 4
                    If k + 2 >= toks.Count OrElse Not {"=", "<>", "!=", "<", ">", "<=", ">="}.Contains(toks(k + 1)) OrElse
                        (k + 3 < toks.Count AndAlso (Not Eq(toks(k + 3), "and") OrElse k + 4 >= toks.Count)) Then
                        Throw New ManagementException("Invalid query")
                    End If
                    conds.Add(New String() {toks(k), toks(k + 1), toks(k + 2)})
                Next
            End If
            Dim r As New List(Of ManagementObject)
            For Each i In Items
                If Not Eq(i.Cls, cls) OrElse Not conds.TrueForAll(Function(c) Test(i.G(c(0)), c(1), c(2))) Then Continue For
                Dim o As New ManagementObject With {.Scope = scope, .Cls = i.Cls, .Target = i}
                For Each n In sel
                    o.Props(n) = i.G(n)
                Next
                r.Add(o)
            Next
            Return r
        End Function

        Private Shared Function Test(v As Object, op As String, lit As String) As Boolean
            Dim quoted = lit.StartsWith("'") OrElse lit.StartsWith("""")
            Dim s = If(quoted, Unquote(lit), lit), d As Double, b As Boolean
            Dim num = Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d)
            If Not quoted AndAlso Not num AndAlso Not Boolean.TryParse(s, b) Then Throw New ManagementException("Invalid query")
            If v Is Nothing OrElse TypeOf v Is Array Then Return False
            Dim c As Integer
            If TypeOf v Is String Then
                c = String.Compare(CStr(v), s, StringComparison.OrdinalIgnoreCase)
            ElseIf TypeOf v Is Boolean Then
                If num Then
                    b = d <> 0
                ElseIf Not Boolean.TryParse(s, b) Then
                    Return False
                End If
                c = CBool(v).CompareTo(b)
            Else
                If Not num Then Return False
                c = Convert.ToDouble(v, CultureInfo.InvariantCulture).CompareTo(d)
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>", "!=" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        ' The local file for a path on this computer, through its admin share: C:\x\y is
        ' /NAME/c$/x/y, NAME the data file's name, every part matched case-insensitively. Nothing
        ' when a part is missing.
        Friend Function MapPath(win As String) As String
            Dim m = Regex.Match(If(win, "").Trim(), "^([A-Za-z]):\\?(.*)$")
            If Not m.Success Then Return Nothing
            Dim p = FindIn(FindIn("/", Name), m.Groups(1).Value & "$")
            For Each part In m.Groups(2).Value.Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries)
                p = FindIn(p, part)
            Next
            Return p
        End Function

        Private Shared Function FindIn(dir As String, entry As String) As String
            If dir Is Nothing OrElse Not Directory.Exists(dir) Then Return Nothing
            Return Directory.GetFileSystemEntries(dir).FirstOrDefault(Function(e) Eq(Path.GetFileName(e), entry))
        End Function
    End Class
End Namespace
