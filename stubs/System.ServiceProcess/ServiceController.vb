' A stand-in for System.ServiceProcess.ServiceController: it reads and changes the services of the
' stand-in computers through the WMI stand-in (Win32_Service: State, StartService, StopService).
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class TimeoutException
        Inherits Global.System.SystemException
        Public Sub New()
            MyBase.New("Time out has expired and the operation has not been completed.")
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ServiceController
        Inherits Global.System.ComponentModel.Component

        Public Property MachineName As String = "."
        Public Property ServiceName As String = ""

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Unlike the .NET ServiceController, whose constructors throw ArgumentException for an
        ''' invalid service or machine name, this stub's constructors store any name without a
        ''' check, so a bad name fails only later, when Find queries WMI and throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Sub New(name As String)
            ServiceName = name
        End Sub
        Public Sub New(name As String, machineName As String)
            ServiceName = name
            Me.MachineName = machineName
        End Sub

        ' Read live from the computer each time.
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Select Case CStr(Find()("State")).Replace(" ", "").ToLowerInvariant()
                    Case "running" : Return ServiceControllerStatus.Running
                    Case "startpending" : Return ServiceControllerStatus.StartPending
                    Case "stoppending" : Return ServiceControllerStatus.StopPending
                    Case "continuepending" : Return ServiceControllerStatus.ContinuePending
                    Case "pausepending" : Return ServiceControllerStatus.PausePending
                    Case "paused" : Return ServiceControllerStatus.Paused
                    Case Else : Return ServiceControllerStatus.Stopped
                End Select
            End Get
        End Property

        Public Sub Start()
            Invoke("StartService", "start")
        End Sub

        Public Sub [Stop]()
            Invoke("StopService", "stop")
        End Sub

        ' Status is always live, so there is nothing to refresh or release.
        Public Sub Refresh()
        End Sub
        Public Sub Close()
        End Sub

        Public Sub WaitForStatus(desired As ServiceControllerStatus)
            While Status <> desired
                Global.System.Threading.Thread.Sleep(250)
            End While
        End Sub

        Public Sub WaitForStatus(desired As ServiceControllerStatus, timeout As Global.System.TimeSpan)
            Dim limit As Global.System.DateTime = Global.System.DateTime.UtcNow + timeout
            While Status <> desired
                If Global.System.DateTime.UtcNow >= limit Then Throw New TimeoutException()
                Global.System.Threading.Thread.Sleep(250)
            End While
        End Sub

        Private Sub Invoke(method As String, verb As String)
            Dim result = Find().InvokeMethod(method, Nothing, Nothing)
            Dim code As Integer = If(result Is Nothing, 0, CInt(result("ReturnValue")))
            If code <> 0 Then Throw New Global.System.InvalidOperationException(
                "Cannot " & verb & " service " & ServiceName & " on computer '" & MachineName & "'.")
        End Sub

        Private Function Find() As Global.System.Management.ManagementObject
            Dim scope As New Global.System.Management.ManagementScope("\\" & MachineName & "\root\cimv2")
            Try
                scope.Connect()
            Catch ex As Global.System.Exception
                Throw New Global.System.InvalidOperationException("Cannot open Service Control Manager on computer '" &
                    MachineName & "'. This operation might require other privileges.", ex)
            End Try
            Dim wql As String = "SELECT Name, State FROM Win32_Service WHERE Name = '" &
                ServiceName.Replace("\", "\\").Replace("'", "\'") & "'"
            Dim searcher As New Global.System.Management.ManagementObjectSearcher(scope, New Global.System.Management.ObjectQuery(wql))
            For Each mo As Global.System.Management.ManagementObject In searcher.Get()
                Return mo
            Next
            Throw New Global.System.InvalidOperationException(
                "Service " & ServiceName & " was not found on computer '" & MachineName & "'.")
        End Function

    End Class

End Namespace
