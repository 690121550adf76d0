' Restarts the named service on a given host in two timed phases. The stop phase calls StopService
' repeatedly; once the 20-second timer has fired, it also runs wmic on every pass to delete
' processes named after the service. After a five-second pause, the start phase starts the service
' and polls its state until it is Running or until the 30-second timer fires, which triggers one
' last start attempt. Returns 1 on completion and 0 after a logged exception.
Imports System.ServiceProcess
Imports System.Text
Imports System.Timers

Module mod_restart

    ''' <summary>
    ''' 20 s for the stop phase and 30 s for the start phase; fkt_RestartService sets each before
    ''' its phase.
    ''' </summary>
    Private WithEvents tm_restarttime As New Timers.Timer(20000)

    ''' <summary>
    ''' Set by the timer's Elapsed handler and read by the polling loops; it is cleared only after
    ''' each loop ends, so once set it stays set for the rest of that phase.
    ''' </summary>
    Private dy_bTimerElapsed As Boolean = False

    Function fkt_RestartService(ByVal sHostName As String) As Integer

10:
        Dim sbLog As New StringBuilder
20:
        sbLog.Append("mod_restart.fkt_RestartService").AppendLine()
30:
        sbLog.Append(gl_sServiceName).AppendLine()
40:
50:
        Try
60:
70:
            Dim svcService As New ClsServiceCheck(sHostName)
            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Information, True)
80:
            tm_restarttime.Interval = 20000
            tm_restarttime.Enabled = True
90:
            Do Until svcService.StopService(gl_sServiceName)
100:
                If dy_bTimerElapsed = True Then
110:
                    ' WMIC experimental
                    Dim sCOMMAND1 As String = "wmic"
                    ' Quotes are removed so the name cannot close the single-quoted WQL string;
                    ' for example, My'Svc becomes name='MySvc.exe'.
                    Dim sCOMMAND As String = "process where name='" & Replace(Replace(gl_sServiceName, "'", ""), """", "") & ".exe' delete"
120:
                    dy_sErrorMessage = "KILL Service... " & vbNewLine & gl_sPathApplication & vbNewLine & sCOMMAND
130:
                    clsLog.Eventlog("fkt_RestartService", dy_sErrorMessage, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Warning, True)
140:
150:
                    ' No log file is written; with bNoTerminate False, the wait loop polls at
                    ' lMilliseconds, which becomes 1000 on the first call if it is still 0.
                    mtShellAndWait.bNoTerminate = False
160:
                    mtShellAndWait.bLogFile = False
170:
                    mtShellAndWait.sCommand = sCOMMAND1
180:
                    mtShellAndWait.sArguments = sCOMMAND
190:
200:
                    ShellAndWait(mtShellAndWait)
210:
                End If
220:
            Loop
230:
            tm_restarttime.Enabled = False
240:
            dy_bTimerElapsed = False
250:
            svcService = Nothing
260:
            Wait(5000) 'Pause 5 seconds
270:
            svcService = New ClsServiceCheck(sHostName)
280:
            tm_restarttime.Interval = 30000
290:
            tm_restarttime.Enabled = True
            svcService.StartService(gl_sServiceName)
300:
            Do While Not svcService.GetServiceState(gl_sServiceName) = ServiceControllerStatus.Running
310:
                If dy_bTimerElapsed = True Then
                    svcService.StartService(gl_sServiceName)
320:
                    ' Leaves after the extra start attempt without checking the state again, and
                    ' the function still returns 1.
                    Exit Do
                End If
340:
            Loop
350:
            tm_restarttime.Enabled = False
360:
            dy_bTimerElapsed = False
370:
            svcService = Nothing
380:
            Return 1

        Catch ex As Exception
            tm_restarttime.Enabled = False
            dy_bTimerElapsed = False
400:
            sbLog.Append("Error line: " & Err.Erl()).AppendLine()
410:
            sbLog.Append(ex.ToString()).AppendLine()
420:
            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
430:
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' System.Timers.Timer raises this on a thread-pool thread, so it runs alongside the polling
    ''' loops; re-enabling the timer keeps it firing every interval until fkt_RestartService
    ''' disables it.
    ''' </summary>
    Private Sub tm_restarttime_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tm_restarttime.Elapsed

        tm_restarttime.Enabled = False
        dy_bTimerElapsed = True
        tm_restarttime.Enabled = True

    End Sub

End Module
