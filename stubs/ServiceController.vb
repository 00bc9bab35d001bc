' Stand-in for the Windows service control manager, built on other systems in place of the package. Each service is a
' file named after it in the folder SERVICES_DIR names: its status on the first line, a dependent on each further line.
Namespace Global.System.ServiceProcess
    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Public ReadOnly Property ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        Private Function FilePath() As String
            Return IO.Path.Combine(If(Environment.GetEnvironmentVariable("SERVICES_DIR"), ""), ServiceName)
        End Function

        Private Function Lines() As String()
            If Not IO.File.Exists(FilePath()) Then Throw New InvalidOperationException("Service " & ServiceName & " was not found.")
            Return IO.File.ReadAllLines(FilePath())
        End Function

        Private Sub WriteStatus(newStatus As ServiceControllerStatus)
            Dim text() As String = Lines()
            text(0) = newStatus.ToString()
            IO.File.WriteAllLines(FilePath(), text)
        End Sub

        ''' <summary>
        ''' The status is read anew from the file on each access, unlike the public class, which
        ''' keeps it until Refresh is called.
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return [Enum].Parse(GetType(ServiceControllerStatus), Lines()(0))
            End Get
        End Property

        Public ReadOnly Property DependentServices As ServiceController()
            Get
                Return Lines().Skip(1).Select(Function(name) New ServiceController(name)).ToArray()
            End Get
        End Property

        Public Sub [Stop]()
            If Status <> ServiceControllerStatus.Running Then Throw New InvalidOperationException(ServiceName & " is not running.")
            For Each dependent As ServiceController In DependentServices
                If dependent.Status = ServiceControllerStatus.Running Then dependent.Stop()
            Next
            ' The status changes at once here, while the public Stop and Start can return with the
            ' service still pending.
            WriteStatus(ServiceControllerStatus.Stopped)
        End Sub

        Public Sub Start()
            If Status = ServiceControllerStatus.Running Then Throw New InvalidOperationException(ServiceName & " is already running.")
            WriteStatus(ServiceControllerStatus.Running)
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Do Until Status = desiredStatus
                If watch.Elapsed > timeout Then Throw New TimeoutException("Timed out waiting for " & ServiceName & ".")
                Threading.Thread.Sleep(250)
            Loop
        End Sub
    End Class
End Namespace
