''' <summary>
''' The operator running the program: the account name and the DNS domain of this computer.
''' </summary>
Public Class synevelUser
    Public ReadOnly username As String = Environment.UserName
    Public ReadOnly DNSdomain As String = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
End Class
