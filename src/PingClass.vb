' Checks whether a computer answers an ICMP ping and resolves its address by name. TryPing pings
' the host, writes the reply address into Form1.Label_IP and reports success. When the reply
' address is IPv6, TryPing shows an IPv4 address from GetIP4Address instead. GetIPfromName returns
' the reply address, or an empty string.
#Region "Imports"

Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation


#End Region

Public Class PingClass
#Region "=== PING ==="
    Shared Function TryPing(strComputer As String) As Boolean

        ' An empty name returns False at once and leaves the label unchanged.
        If strComputer = "" Then Return False

        Dim pingSender As New Ping

        Dim reply As PingReply
        Dim rstatus As String

        Try

            reply = pingSender.Send(strComputer)
            rstatus = reply.Status.ToString

            If rstatus = "Success" Then
                Dim Temp_IP As String = reply.Address.ToString
                ' A colon marks an IPv6 reply; the label should show IPv4, so GetIP4Address
                ' looks up the computer's IPv4 address instead.
                If Temp_IP.Contains(":") = True Then
                    Form1.Label_IP.Text = GetIP4Address(strComputer)
                Else
                    Form1.Label_IP.Text = Temp_IP
                End If
            Else
                Form1.Label_IP.Text = ""
            End If

        Catch ex As PingException
            ' A PingException returns False before the label is set, so it keeps its earlier text;
            ' Finally still disposes the Ping.
            Return False
        Finally
            pingSender.Dispose()
        End Try

        ' The status enum name is compared as text, so only IPStatus.Success counts.
        If rstatus = "Success" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function GetIPfromName(strComputer As String) As String


        If String.IsNullOrEmpty(strComputer) Then
            Return ""
        End If

        Dim IP As String = ""

        ' Any exception, such as an unresolvable name, falls through to return the empty string.
        Try

            Using pingSender As New Ping

                Dim reply = pingSender.Send(strComputer)
                Dim rstatus = reply.Status.ToString

                If rstatus = "Success" Then
                    IP = reply.Address.ToString
                End If
            End Using

        Catch ex As System.Exception
            'do nothing with it
        End Try

        Return IP

    End Function

    Public Shared Function GetIP4Address(ByVal strComputer As String) As String

        Dim IP4Address As String = String.Empty

        ' The first IPv4 ("InterNetwork") address that DNS lists for the name is kept.
        For Each IPA As IPAddress In Dns.GetHostAddresses(strComputer)

            If IPA.AddressFamily.ToString() = "InterNetwork" Then
                IP4Address = IPA.ToString()
                Exit For
            End If

        Next

        If IP4Address <> String.Empty Then
            Return IP4Address
        End If

        ' With no IPv4 address for the name, the local machine's first IPv4 address is returned,
        ' or empty if it has none.
        For Each IPA As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())

            If IPA.AddressFamily.ToString() = "InterNetwork" Then
                IP4Address = IPA.ToString()
                Exit For
            End If

        Next

        Return IP4Address

    End Function

#End Region
End Class
