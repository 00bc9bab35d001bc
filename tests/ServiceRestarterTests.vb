' Runs the built program as its user does, with the stand-in's services in a new folder.
Public Class ServiceRestarterTests
    ''' <summary>
    ''' The program gets this folder as SERVICES_DIR, so the stub acts only on service files this
    ''' test wrote; the default log folder lies inside it.
    ''' </summary>
    Private ReadOnly services As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly logFolder As String = Path.Combine(services, "log")

    ''' <summary>
    ''' The first given line becomes the service's status and each further line names a dependent,
    ''' the layout the stub reads.
    ''' </summary>
    Private Sub Service(name As String, ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(services, name), lines)
    End Sub

    ''' <summary>
    ''' Only the first line is read, the status the stub rewrites on each Stop or Start.
    ''' </summary>
    Private Function Status(name As String) As String
        Return File.ReadLines(Path.Combine(services, name)).First()
    End Function

    Private Function Start(ParamArray args() As String) As Process
        ' The program is expected beside the test assembly.
        Dim info As New ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "ServiceRestarter"), args)
        info.Environment("SERVICES_DIR") = services
        Return Process.Start(info)
    End Function

    ' Runs the program to its end and gives the log in the folder of its second argument, without the times.
    Private Function Run(ParamArray args() As String) As String()
        Dim program As Process = Start(args)
        program.WaitForExit()
        ' The program must exit with code 0 even when the restart fails, as LogsErrorsAndExitsZero
        ' checks.
        Assert.Equal(0, program.ExitCode)
        Return LogOf(args(1))
    End Function

    Private Function LogOf(folder As String) As String()
        Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "ServiceRestarter.log"))
        Assert.All(lines, Sub(line) Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d ", line))
        ' Every line must start with the stamp, and the 20 characters cut here are that
        ' 19-character stamp plus its space.
        Return lines.Select(Function(line) line.Substring(20)).ToArray()
    End Function

    <Fact>
    Public Sub RestartsService()
        Service("Spooler", "Running")
        Assert.Equal({"Requesting restart of Spooler", "Stopping Spooler...", "Spooler stopped", "Starting Spooler...", "Spooler running"}, Run("Spooler", logFolder))
        Assert.Equal("Running", Status("Spooler"))
    End Sub

    <Fact>
    Public Sub RestartsOnlyDependentsThatWereRunning()
        ' Stopping Spooler stops only its running dependent, so PrintHelper alone is restarted,
        ' and FaxAgent stays stopped.
        Service("Spooler", "Running", "PrintHelper", "FaxAgent")
        Service("PrintHelper", "Running")
        Service("FaxAgent", "Stopped")
        Assert.Equal("Restarting dependent service PrintHelper", Run("Spooler", logFolder).Last())
        Assert.Equal("Running", Status("PrintHelper"))
        Assert.Equal("Stopped", Status("FaxAgent"))
    End Sub

    <Fact>
    Public Sub LogsToChosenFolderElseDefaultFolder()
        Dim name As String = Guid.NewGuid().ToString("N")
        Service(name, "Running")
        Assert.Contains("Requesting restart of " & name, Run(name, logFolder))
        ' With no folder argument the program logs in its default folder, a log that other runs
        ' can share, so the random name marks this run's lines.
        Start(name).WaitForExit()
        Start().WaitForExit() ' with no arguments it logs nothing
        Dim defaultFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\TORVODEX\Suite"
        ' The no-argument run in between must have left no line after this one.
        Assert.Equal(name & " running", LogOf(defaultFolder).Last())
    End Sub

    <Fact>
    Public Sub WaitsDelayUnlessItIsNotANumber()
        Service("Spooler", "Running")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Contains("waiting 2 seconds before starting Spooler", Run("Spooler", logFolder, "2"))
        ' The watch starts before the program, so a run with a delay of 2 must take at least 2
        ' seconds.
        Assert.True(watch.Elapsed.TotalSeconds >= 2)
        ' A non-numeric delay gives no waiting line, and a fresh log folder keeps the first run's
        ' lines out of this check.
        Assert.DoesNotContain(Run("Spooler", Path.Combine(services, "x"), "x"), Function(line) line.StartsWith("waiting"))
    End Sub

    <Fact>
    Public Sub SecondCopyExitsWhileFirstRuns()
        Service("Spooler", "Running")
        Dim first As Process = Start("Spooler", logFolder, "3")
        ' The 3-second delay keeps the first copy running, and the log file appearing shows that
        ' it has started work.
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Path.Combine(logFolder, "ServiceRestarter.log")), 10000))
        Start("Spooler", Path.Combine(services, "second")).WaitForExit()
        ' The second copy never created its log folder, so it exited before logging anything.
        Assert.False(Directory.Exists(Path.Combine(services, "second")))
        first.WaitForExit()
    End Sub

    <Fact>
    Public Sub LogsErrorsAndExitsZero()
        Service("Idle", "Stopped")
        Assert.Equal({"Requesting restart of Nope", "Service Nope was not found."}, Run("Nope", logFolder))
        ' Stopping a stopped service fails, yet the program logs the error, carries on and still
        ' starts Idle.
        Assert.Equal({"Requesting restart of Idle", "Stopping Idle...", "Error stopping Idle: Idle is not running.", "Idle stopped", "Starting Idle...", "Idle running"}, Run("Idle", Path.Combine(services, "idle")))
    End Sub
End Class
