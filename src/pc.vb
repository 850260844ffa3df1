''' <summary>
''' The facts read from the connected computer. They are Shared, like the computer they describe:
''' Form1 keeps reading PC.Name after ClearBoxes has set its PC field to Nothing.
''' </summary>
Public Class pc
    Public Shared Name As String
    Public Shared Hostname As String
    Public Shared IPAddress As String
    Public Shared OperatingSystem As String
    Public Shared OSVersion As String
    Public Shared ServicePack As String
    Public Shared SystemDirectory As String
    Public Shared SystemType As String
    Public Shared TimeOffsetSecs As Long
    Public Shared TSEnabled As Boolean
    Public Shared DomainRole As Integer
    Public Shared DomainName As String
    Public Shared PhysicalMemory As ULong
    Public Shared CurrentUser As String
    Public Shared CurrentUserDomain As String
    Public Shared CurrentUserSID As String
    Public Shared CurrentUsers As ArrayList
    Public Shared LastLogon As String
    Public Shared ScreenSaverActive As Boolean
    Public Shared IEVersion As String
    Public Shared IEProxy As String
    Public Shared ExistingVNC As Boolean
    Public Shared Manufacturer As String
    Public Shared Model As String
    Public Shared CPU As String
    Public Shared SerialNumber As String
    Public Shared ChassisType As String
    Public Shared LogicalDrives As DataTable
    Public Shared MacAddress As String
    Public Shared NetworkAdaptorID As String
    Public Shared SubnetMask As String
    Public Shared DefaultGateway As String
    Public Shared IsDHCP As Boolean
    Public Shared DHCPServer As String
    Public Shared DNSServers As ArrayList
    Public Shared DNSDomainSuffixSearchOrder As ArrayList
    Public Shared PrimaryDNSSuffix As String
    Private Shared lastBoot As String

    Public Sub New(ByVal computerName As String)
        Clear()
        Name = computerName
    End Sub

    ''' <summary>
    ''' Set from the CIM datetime WMI gives (yyyymmddHHMMSS.ffffff+UUU); read as a local date-time.
    ''' </summary>
    Public Shared Property LastBootTime As String
        Get
            Return lastBoot
        End Get
        Set(ByVal value As String)
            Try
                lastBoot = ManagementDateTimeConverter.ToDateTime(value).ToString()
            Catch ex As Exception
                lastBoot = value
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The major version: 5 for 2000/XP/2003, 6 for Vista and 7.
    ''' </summary>
    Public Shared ReadOnly Property OSVersionNumeric As Integer
        Get
            If String.IsNullOrEmpty(OSVersion) OrElse Not IsNumeric(OSVersion.Split("."c)(0)) Then Return 0
            Return CInt(OSVersion.Split("."c)(0))
        End Get
    End Property

    ''' <summary>
    ''' The short name inside the caption: "Microsoft Windows XP Professional" gives "Windows XP",
    ''' "Microsoft Windows Server 2003 Standard" gives "Windows Server 2003".
    ''' </summary>
    Public Shared ReadOnly Property OS As String
        Get
            If String.IsNullOrEmpty(OperatingSystem) Then Return String.Empty
            Dim words As String() = OperatingSystem.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = Array.FindIndex(words, Function(w) w.ToLower.StartsWith("windows"))
            If i < 0 OrElse i = words.Length - 1 Then Return OperatingSystem.Trim
            If words(i + 1).ToLower = "server" AndAlso i + 2 < words.Length Then Return "Windows Server " & words(i + 2)
            Return "Windows " & words(i + 1)
        End Get
    End Property

    Public Shared ReadOnly Property x64 As Boolean
        Get
            Return Not String.IsNullOrEmpty(SystemType) AndAlso SystemType.ToLower.Contains("x64")
        End Get
    End Property

    ''' <summary>
    ''' Win32_ComputerSystem.DomainRole: 0 and 2 stand alone, 1 and 3 are members, 4 and 5 are
    ''' domain controllers.
    ''' </summary>
    Public Shared ReadOnly Property DomainMember As Boolean
        Get
            Return DomainRole <> 0 AndAlso DomainRole <> 2
        End Get
    End Property

    Public Shared Sub Clear()
        Hostname = "" : IPAddress = "" : OperatingSystem = "" : OSVersion = "" : ServicePack = ""
        SystemDirectory = "" : SystemType = "" : TimeOffsetSecs = 0 : TSEnabled = False
        DomainRole = 0 : DomainName = "" : PhysicalMemory = 0 : lastBoot = ""
        CurrentUser = "" : CurrentUserDomain = "" : CurrentUserSID = "" : CurrentUsers = New ArrayList
        LastLogon = "" : ScreenSaverActive = False : IEVersion = "" : IEProxy = "" : ExistingVNC = False
        Manufacturer = "" : Model = "" : CPU = "" : SerialNumber = "" : ChassisType = "" : LogicalDrives = Nothing
        MacAddress = "" : NetworkAdaptorID = "" : SubnetMask = "" : DefaultGateway = "" : IsDHCP = False
        DHCPServer = "" : DNSServers = New ArrayList : DNSDomainSuffixSearchOrder = New ArrayList : PrimaryDNSSuffix = ""
    End Sub
End Class
