' Entry point that reads settings and processes the command-line arguments. When a service name is
' given, it performs at most one service action on the local or a remote machine: install,
' uninstall, stop, start or restart, chosen in that order of precedence. It can then create the
' system profile Desktop folder and any other requested folder. Every action clears bCanStart, and
' the main form is shown modally only when none ran. The numbered labels let the Catch block
' report, through Erl, the last label reached before an exception.
Imports System.Text
Imports System.ServiceProcess

Module mod_main

    <STAThread()> Sub main()

10:
        Dim sbLog As New StringBuilder
20:
        sbLog.Append("mod_main.main").AppendLine()
30:
        Try
40:
50:
            fkt_MainRead()
60:
            Dim bCanStart As Boolean = True
70:
            ' Service handling runs only when ProcessCommandArgs returns True; otherwise execution
            ' goes straight to the folder options.
            If ProcessCommandArgs(System.Environment.GetCommandLineArgs) Then
80:
                If Not gl_sCommandServiceName.Length = 0 Then
90:
                    gl_sServiceName = gl_sCommandServiceName
100:
                    sbLog.Append("Servicename: " & gl_sServiceName).AppendLine()
110:
                    Dim sPCName As String = gl_sLocalPCName
120:
                    ' A remote PC name, when given, replaces the local name as the target of every
                    ' service call below.
                    If Not gl_sCommandRemotePC.Length = 0 Then
                        sPCName = gl_sCommandRemotePC
                    End If
130:
                    ' InStr returns a position, so any match counts as True; the match is
                    ' case-sensitive, and a name containing both words ends with AdvancedSQLV2
                    ' because that test runs second.
                    If InStr(gl_sCommandServiceName, "Report") Then
                        clsLog.ApplicationName = "AdvancedReportV2"
                    End If
140:
                    If InStr(gl_sCommandServiceName, "SQL") Then
                        clsLog.ApplicationName = "AdvancedSQLV2"
                    End If
150:
                    gl_bDebug = gl_bCommandDebug
160:
170:
                    Dim svcServiceCommand As New ClsServiceCheck(sPCName)
180:
                    If gl_bCommandInstall Then
190:
                        ' Calls StopService with no delay or limit until it reports True, so
                        ' install blocks until the service is stopped.
                        Do Until svcServiceCommand.StopService(gl_sServiceName)
200:
                            'Do until the service is stopped
                        Loop
210:
                        ' An already installed service is left as it is; the path and account are
                        ' applied only to a fresh installation.
                        If Not svcServiceCommand.ServiceInstalled(gl_sServiceName) Then
220:
                            svcServiceCommand.InstallService(gl_sServiceName, gl_sServiceName, _
                                                   gl_sCommandPathExeName, _
                                                   gl_sCommandUsername, gl_sCommandPasswort)
230:
                        End If
240:
                        bCanStart = False
250:
                    ElseIf gl_bCommandUnInstall Then
260:
                        Do Until svcServiceCommand.StopService(gl_sServiceName)
270:
                            'Do until the service is stopped
                        Loop
280:
                        If svcServiceCommand.ServiceInstalled(gl_sServiceName) Then
290:
                            svcServiceCommand.UninstallService(gl_sServiceName)
300:
                        End If
310:
                        bCanStart = False
320:
                    ElseIf gl_bCommandSTOP Then
330:
                        ' Stop, start and restart check gl_bAdmin and only log an error when it is
                        ' False; install and uninstall do no such check here.
                        If gl_bAdmin Then
340:
                            svcServiceCommand.StopService(gl_sServiceName)
350:
                        Else
360:
                            sbLog.Append("STOP no possible! The user have no administative right!!").AppendLine()
370:
                            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
380:
                        End If
390:
                        bCanStart = False
400:
                    ElseIf gl_bCommandSTARTSVC Then
410:
                        If gl_bAdmin Then
420:
                            svcServiceCommand.StartService(gl_sServiceName)
430:
                        Else
440:
                            sbLog.Append("START no possible! The user have no administative right!!").AppendLine()
450:
                            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
460:
                        End If
470:
                        bCanStart = False
480:
                    ElseIf gl_bCommandRestart Then
490:
                        If gl_bAdmin Then
500:
                            fkt_RestartService(sPCName)
510:
                        Else
520:
                            sbLog.Append("Restart no possible! The user have no administative right!!").AppendLine()
530:
                            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
540:
                        End If
550:
                        bCanStart = False
560:
                    Else
570:
                        'no Command...
                    End If
580:
                Else
590:
                    ' bCanStart stays True here, so the main form is still shown after the
                    ' message.
                    MsgBox("No Service Name as Command.")
600:
                End If
610:
            End If
620:
            ' Runs regardless of the service branch above, so a service command and this option
            ' can be combined.
            If gl_bCommandCreateSystemDesktop = True Then
                Dim sPathWindow As String
                Dim sPathDesktopSys32 As String
                Dim sPathDesktopWOW64 As String
                Dim sPathDesktop As String
630:
                sPathWindow = clsFU.GetSpecialFolder(Environment.SpecialFolder.Windows)
640:
                sPathDesktopSys32 = sPathWindow & "\System32\config\systemprofile\Desktop"
650:
                sPathDesktopWOW64 = sPathWindow & "\SysWOW64\config\systemprofile\Desktop"
660:
                sPathDesktop = sPathWindow & "\SysWOW64\config\systemprofile\Desktop"
670:
                ' On a 64-bit system the SysWOW64 path is chosen; for example, a Windows folder of
                ' C:\Windows gives C:\Windows\SysWOW64\config\systemprofile\Desktop.
                If clsOS.Is64BitOS Then
680:
                    sPathDesktop = sPathDesktopWOW64
690:
                Else
700:
                    sPathDesktop = sPathDesktopSys32
710:
                End If
720:
                If Not clsFU.FolderExists(sPathDesktop) Then
730:
                    If Not clsFU.CreatePath(sPathDesktop) = True Then
740:
                        sbLog.Append("Could not create folder: " & sPathDesktop).AppendLine()
                        clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                    End If
750:
                End If
760:
                ' Set even if the folder already existed or could not be created, so this option
                ' never opens the main form.
                bCanStart = False
770:
            End If
780:
            If Not gl_sCommandCreatePath.Length = 0 Then
790:
                Dim sPath As String = gl_sCommandCreatePath
800:
                If Not clsFU.FolderExists(sPath) Then
810:
                    If Not clsFU.CreatePath(sPath) = True Then
820:
                        sbLog.Append("Could not create folder: " & sPath).AppendLine()
                        clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                    End If
830:
                End If
840:
                ' As with the Desktop folder, requesting a path suppresses the form whether or not
                ' creation succeeded.
                bCanStart = False
850:
            End If
860:
            If bCanStart Then
870:
                frm_main.ShowDialog()
880:
            End If
890:

        Catch ex As Exception
900:
            ' Erl gives the last numbered label passed before the exception, which locates the
            ' failing statement.
            sbLog.Append("Error line: " & Err.Erl()).AppendLine()
910:
            sbLog.Append(ex.ToString()).AppendLine()
920:
            clsLog.Eventlog(sbLog, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
930:
        End Try

    End Sub

End Module
