' A stand-in for the WMI client (System.Management): the public classes the program uses, answering
' as the stand-in computers described in data files (format and state: StandIn.vb).
Namespace System.Management

    Public Enum ImpersonationLevel
        [Default] = 0
        Anonymous = 1
        Identify = 2
        Impersonate = 3
        [Delegate] = 4
    End Enum

    Public Class ConnectionOptions
        Public Property Username As String
        Public Property Password As String
        Public Property Impersonation As ImpersonationLevel = ImpersonationLevel.Impersonate
        Public Property EnablePrivileges As Boolean
    End Class

    Public Class ManagementException
        Inherits SystemException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementPath
        Friend ReadOnly Text As String
        Public Sub New(path As String)
            Text = path
        End Sub
    End Class

    Public Class ObjectQuery
        Public Property QueryString As String
        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    ''' <summary>
    ''' ObjectGetOptions is empty in this stub, unlike System.Management, where it carries settings
    ''' such as Timeout and UseAmendedQualifiers.
    ''' </summary>
    Public Class ObjectGetOptions
    End Class

    ''' <summary>
    ''' InvokeMethodOptions is empty here too, so no timeout or context can reach a method call,
    ''' unlike System.Management.
    ''' </summary>
    Public Class InvokeMethodOptions
    End Class

    ' \\COMPUTER\namespace. Every namespace of a computer reads the same data file; a path without a
    ' computer (or ".") means the local computer, the stand-in named localhost.
    Public Class ManagementScope
        Friend ReadOnly Host As String
        Friend ReadOnly Options As ConnectionOptions
        Private connected As Boolean

        Public Sub New(path As String)
            Me.New(path, Nothing)
        End Sub

        Public Sub New(path As String, options As ConnectionOptions)
            Me.Options = If(options, New ConnectionOptions)
            Host = If(path IsNot Nothing AndAlso path.StartsWith("\\"), path.Substring(2).Split("\"c)(0), ".")
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return connected
            End Get
        End Property

        Public Sub Connect()
            SyncLock StandIn.Gate
                Use()
            End SyncLock
        End Sub

        ' The computer, connecting first if needed. Call inside SyncLock StandIn.Gate.
        Friend Function Use() As StandIn
            Dim c = StandIn.Find(Host)
            If c Is Nothing OrElse c.Off Then Throw New COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", &H800706BA)
            If Not connected Then
                ' Credentials given for the local computer are checked against its accounts here,
                ' whereas WMI refuses any user credentials on a local connection with a
                ' ManagementException.
                If Not String.IsNullOrEmpty(Options.Username) AndAlso c.Account(Options.Username, Options.Password) Is Nothing Then
                    Throw New UnauthorizedAccessException("Access is denied.")
                End If
                connected = True
            End If
            Return c
        End Function

        ' {domain, user, sid} of the account this connection runs as, Nothing when unknown.
        Friend Function Owner(c As StandIn) As String()
            If String.IsNullOrEmpty(Options.Username) Then Return c.OperatorAcct
            Return c.Account(Options.Username, Options.Password)
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly scope As ManagementScope
        Private ReadOnly query As ObjectQuery

        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            Me.scope = If(scope, New ManagementScope(Nothing))
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection(scope, query.QueryString)
        End Function
    End Class

    ' The query runs at the first Count or enumeration, and its results are kept.
    Public Class ManagementObjectCollection
        Implements IEnumerable, IDisposable
        Private ReadOnly scope As ManagementScope
        Private ReadOnly wql As String
        Private items As List(Of ManagementObject)

        Friend Sub New(scope As ManagementScope, wql As String)
            Me.scope = scope
            Me.wql = wql
        End Sub

        Private Function Run() As List(Of ManagementObject)
            SyncLock StandIn.Gate
                If items Is Nothing Then items = scope.Use().Query(wql, scope)
                Return items
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Run().Count
            End Get
        End Property

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(Run())
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub, whereas the System.Management collection releases the
        ''' WMI objects behind it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Class ManagementObjectEnumerator
            Implements IEnumerator, IDisposable
            Private ReadOnly list As List(Of ManagementObject)
            Private pos As Integer = -1

            Friend Sub New(list As List(Of ManagementObject))
                Me.list = list
            End Sub

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If pos < list.Count Then pos += 1
                Return pos < list.Count
            End Function

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    If pos < 0 OrElse pos >= list.Count Then Throw New InvalidOperationException()
                    Return list(pos)
                End Get
            End Property

            Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public Sub Reset() Implements IEnumerator.Reset
                pos = -1
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    ' A set of named values: a query result (only the selected properties), or the in- or
    ' out-parameters of a method. Names are case-insensitive; an unknown one is "Not found".
    Public Class ManagementBaseObject
        Friend ReadOnly Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
        End Sub

        Default Public Property Item(propertyName As String) As Object
            Get
                Return Props(Key(propertyName))
            End Get
            Set(value As Object)
                Props(Key(propertyName)) = value
            End Set
        End Property

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return New PropertyDataCollection(Me)
            End Get
        End Property

        ' The name as the object spells it.
        Friend Function Key(name As String) As String
            For Each k In Props.Keys
                If String.Equals(k, name, StringComparison.OrdinalIgnoreCase) Then Return k
            Next
            Throw New ManagementException("Not found")
        End Function
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly owner As ManagementBaseObject

        Friend Sub New(owner As ManagementBaseObject)
            Me.owner = owner
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As PropertyData
            Get
                Return New PropertyData(owner, owner.Key(propertyName))
            End Get
        End Property
    End Class

    Public Class PropertyData
        Private ReadOnly owner As ManagementBaseObject
        Public ReadOnly Property Name As String

        Friend Sub New(owner As ManagementBaseObject, name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        Public Property Value As Object
            Get
                Return owner(Name)
            End Get
            Set(v As Object)
                owner(Name) = v
            End Set
        End Property
    End Class

    ' A WMI object: a query result (bound to its instance), or one made from a path such as
    ' Win32_Service.Name='x', bound to the instance with that key when first used.
    Public Class ManagementObject
        Inherits ManagementBaseObject
        Friend Scope As ManagementScope
        Friend Cls As String
        Friend Target As Inst
        Private keyProp As String
        Private keyVal As String

        Friend Sub New()
        End Sub

        Public Sub New(path As ManagementPath)
            SetPath(path.Text, Nothing)
        End Sub

        Friend Sub SetPath(p As String, s As ManagementScope)
            Dim m = Regex.Match(If(p, ""), "^\s*(?:\\\\([^\\]+)\\[^:]*:)?(\w+)(?:\.(\w+)\s*=\s*(.*?))?\s*$")
            If Not m.Success Then Throw New ManagementException("Invalid object path")
            Scope = If(s, New ManagementScope("\\" & If(m.Groups(1).Success, m.Groups(1).Value, ".") & "\root\cimv2"))
            Cls = m.Groups(2).Value
            If m.Groups(3).Success Then keyProp = m.Groups(3).Value : keyVal = StandIn.Unquote(m.Groups(4).Value)
        End Sub

        ' The computer, with Target found for a keyed path. Call inside SyncLock StandIn.Gate.
        Private Function Bind() As StandIn
            Dim c = Scope.Use()
            If keyProp IsNot Nothing AndAlso Target Is Nothing Then
                Target = c.Items.Find(Function(i) StandIn.Eq(i.Cls, Cls) AndAlso StandIn.Eq(i.G(keyProp), keyVal))
            End If
            If (keyProp IsNot Nothing OrElse Target IsNot Nothing) AndAlso Not c.Items.Contains(Target) Then
                Throw New ManagementException("Not found")
            End If
            Return c
        End Function

        Public Function GetMethodParameters(methodName As String) As ManagementBaseObject
            Dim s = StandIn.Sig(Cls, methodName)
            If s Is Nothing Then Throw New ManagementException("Not found")
            Dim p As New ManagementBaseObject
            For Each n In StandIn.Names(s(1))
                ' StdRegProv's hDefKey defaults to HKEY_LOCAL_MACHINE, as in WMI.
                p.Props(n) = If(n = "hDefKey", CObj(&H80000002UI), Nothing)
            Next
            Return p
        End Function

        ''' <summary>
        ''' options is ignored in this stub, while System.Management applies the timeout and context
        ''' it carries to the call.
        ''' </summary>
        Public Function InvokeMethod(methodName As String, inParams As ManagementBaseObject, options As InvokeMethodOptions) As ManagementBaseObject
            SyncLock StandIn.Gate
                Return Bind().Invoke(Me, methodName, inParams)
            End SyncLock
        End Function

        ' args fill the in-parameters in declared order; the out-parameters (not ReturnValue) are
        ' written into args at the positions after them, as far as args reaches.
        Public Function InvokeMethod(methodName As String, args As Object()) As Object
            Dim s = StandIn.Sig(Cls, methodName)
            If s Is Nothing Then Throw New ManagementException("Invalid method")
            Dim ins = StandIn.Names(s(1)), outs = StandIn.Names(s(2))
            Dim p = GetMethodParameters(methodName)
            Dim n = If(args Is Nothing, 0, args.Length)
            For i = 0 To Math.Min(ins.Length, n) - 1
                p.Props(ins(i)) = args(i)
            Next
            Dim r = InvokeMethod(methodName, p, Nothing)
            For j = 0 To Math.Min(outs.Length, n - ins.Length) - 1
                args(ins.Length + j) = r.Props(outs(j))
            Next
            Return r.Props("ReturnValue")
        End Function

        Public Sub Delete()
            SyncLock StandIn.Gate
                Bind().Delete(Me)
            End SyncLock
        End Sub
    End Class

    ' A WMI class, on which the static methods (Create, the StdRegProv methods) are invoked.
    Public Class ManagementClass
        Inherits ManagementObject

        Public Sub New(path As String)
            SetPath(path, Nothing)
        End Sub

        ''' <summary>
        ''' The options argument is ignored here, while System.Management uses it when it binds to
        ''' the class.
        ''' </summary>
        Public Sub New(scope As ManagementScope, path As ManagementPath, options As ObjectGetOptions)
            SetPath(path.Text, scope)
        End Sub
    End Class

    ' CIM datetime text: yyyymmddHHMMSS.mmmmmm+UUU, UUU the minutes east of UTC.
    Public NotInheritable Class ManagementDateTimeConverter
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A value with asterisks in place of digits, such as the time-only form
        ''' ********123000.000000+000 that Win32_ScheduledJob uses, fails the pattern and throws
        ''' ArgumentOutOfRangeException here, while the System.Management converter reads such
        ''' fields as unspecified.
        ''' </summary>
        Public Shared Function ToDateTime(dmtf As String) As DateTime
            Dim m = Regex.Match(If(dmtf, ""), "^(\d{4})(\d\d)(\d\d)(\d\d)(\d\d)(\d\d)\.(\d{6})([+-])(\d{3})$")
            If Not m.Success Then Throw New ArgumentOutOfRangeException(NameOf(dmtf))
            Dim g = Function(i As Integer) Integer.Parse(m.Groups(i).Value, CultureInfo.InvariantCulture)
            Dim t As New DateTime(g(1), g(2), g(3), g(4), g(5), g(6), DateTimeKind.Utc)
            t = t.AddTicks(g(7) * 10L).AddMinutes(If(m.Groups(8).Value = "-", g(9), -g(9)))
            Return t.ToLocalTime()
        End Function

        Public Shared Function ToDmtfDateTime(dt As DateTime) As String
            If dt.Kind = DateTimeKind.Utc Then dt = dt.ToLocalTime()
            Dim off = CInt(TimeZoneInfo.Local.GetUtcOffset(dt).TotalMinutes)
            Return dt.ToString("yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture) & If(off < 0, "-", "+") & Math.Abs(off).ToString("000")
        End Function
    End Class
End Namespace
