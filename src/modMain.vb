' Restarts the Windows service named by the first argument, logging under a folder taken from the
' optional second argument and pausing between stop and start for the optional third argument in
' seconds. Main exits at once if no argument is given or another copy of this executable is
' running. It notes which dependent services are running, stops the service and starts it again.
' Once the service reports Running, it starts those dependents. Every path returns 0, and failures
' are only logged.
Imports System.ServiceProcess


Module modMain
    Private userDir As String
    Private logger As AppLogger.Logger
    ''' <summary>
    ''' Seconds to pause between stop and start. It is capped at 60 and stays 0 when the third
    ''' argument is absent.
    ''' </summary>
    Private RestartDelay As Integer = 0

    Public Function Main(cmdargs() As String) As Integer

        Try
            Dim sc As ServiceController = Nothing
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.ModuleName)

            ' The count includes this process, so more than one means another instance is already
            ' running.
            If Process.GetProcessesByName(name).Length > 1 Then
                Return 0
            End If

            If cmdargs.Length = 0 Then Return 0

            If cmdargs.Length > 1 Then
                userDir = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), cmdargs(1))
            Else
                userDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
                    "\" & TORVODEX_Constants.Constants.COMPANY_NAME & "\" & TORVODEX_Constants.Constants.SUITE_NAME
            End If

            If cmdargs.Length > 2 Then
                ' A non-integer such as "abc" makes TryParse leave RestartDelay at 0, so there is
                ' no pause.
                Integer.TryParse(cmdargs(2), RestartDelay)
            End If
            ' "90" becomes 60. A negative value skips the pause, because only values above zero
            ' are checked later.
            If RestartDelay > 60 Then
                RestartDelay = 60
            End If

            logger = New AppLogger.Logger("ServiceRestarter", userDir)

            logger.Log("Requesting restart of " & cmdargs(0))
            sc = New ServiceController(cmdargs(0))

            If sc IsNot Nothing Then
                Dim span As TimeSpan = TimeSpan.FromMilliseconds(30000)

                Dim start As Integer = Environment.TickCount
                Dim dependents() As ServiceController = sc.DependentServices
                Dim i As Integer
                ' ServiceController.Stop also stops running dependents, so their state is captured
                ' first and only those are restarted afterwards.
                Dim running_dependents As New List(Of ServiceController)
                For i = 0 To dependents.Length - 1
                    If dependents(i).Status = ServiceControllerStatus.Running Then
                        running_dependents.Add(dependents(i))
                    End If
                Next i

                logger.Log("Stopping " & cmdargs(0) & "...")
                Try
                    sc.Stop()
                    ' On a timeout, WaitForStatus throws after 30 seconds. The catch logs it, and
                    ' the status check below picks the message.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, span)
                Catch ex As Exception
                    logger.Log("Error stopping " & cmdargs(0) & ": " & ex.Message)
                End Try
                If sc.Status = ServiceControllerStatus.Stopped Then
                    logger.Log(cmdargs(0) & " stopped")
                Else
                    logger.Log("timeout.")
                End If

                Dim finish As Integer = Environment.TickCount
                span = TimeSpan.FromMilliseconds(30000 - (finish - start))

                If RestartDelay > 0 Then
                    logger.Log("waiting " & cmdargs(2) & " seconds before starting " & cmdargs(0))
                    ' One-second sleeps repeated RestartDelay times give the whole pause.
                    For j As Integer = 0 To RestartDelay - 1
                        Threading.Thread.Sleep(1000)
                    Next
                End If

                logger.Log("Starting " & cmdargs(0) & "...")
                Try
                    sc.Start()
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMilliseconds(30000))
                Catch ex As Exception
                    logger.Log("Error starting " & cmdargs(0) & ": " & ex.Message)
                End Try

                If sc.Status = ServiceControllerStatus.Running Then
                    logger.Log(cmdargs(0) & " running")
                    ' Dependents start in DependentServices order, one second apart, without
                    ' waiting for Running. If one Start throws, the outer catch skips the rest.
                    For i = 0 To running_dependents.Count - 1
                        logger.Log("Restarting dependent service " & running_dependents(i).ServiceName)
                        running_dependents(i).Start()
                        Threading.Thread.Sleep(1000)
                    Next
                Else
                    logger.Log("timeout.")
                End If
            Else
                logger.Log(cmdargs(0) & " not found")
            End If
        Catch ex As Exception
            ' The logger is still Nothing if the failure came before it was created, for example
            ' while reading the process name.
            If logger IsNot Nothing Then logger.Log(ex.Message)
        End Try

        Return 0
    End Function

End Module
