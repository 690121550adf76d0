''' <summary>
''' The jobs of the command line, run as the program runs them.
''' </summary>
Public Class CommandLineTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own ServiceTable, whose
    ''' constructor points SCM_ROOT and the event log at a fresh temporary folder; service files and
    ''' events from one test never reach another.
    ''' </summary>
    Private ReadOnly moTable As New ServiceTable

    <Fact>
    Public Sub ProcessCommandArgs_MatchesUpperCasedPrefixes_KeepsValues_IgnoresUnknown()
        ' The switch names are expected to match without regard to case while the values keep
        ' theirs, a space after the colon is dropped (" MySvc" becomes "MySvc"), and "/INSTALL"
        ' inside the value of an unknown switch must not set the install flag.
        Assert.True(ProcessCommandArgs({"prog.exe", "/servicename: MySvc", "/PathExeName:C:\Svc\My.exe", "/unknown:/INSTALL", "/restartnow"}))
        Assert.Equal("MySvc", gl_sCommandServiceName)
        Assert.Equal("C:\Svc\My.exe", gl_sCommandPathExeName)
        Assert.True(gl_bCommandRestart)
        Assert.False(gl_bCommandInstall)
    End Sub

    <Fact>
    Public Sub CreatePath_CreatesNestedFolder_WithoutWindow()
        ' Path.Combine joins with "/" here, and the switch gets the path with backslashes, so the
        ' test passes only if the program turns them into the platform's separator. Run fails when
        ' the program is still open after a minute, which catches a window left open.
        Dim sPath As String = Path.Combine(moTable.Root, "a", "b", "c")
        moTable.Run("/SERVICENAME:x", "/CREATEPATH:" & sPath.Replace("/", "\"))
        Assert.True(Directory.Exists(sPath))
    End Sub

    <Fact>
    Public Sub CreateSystemDesktop_CreatesSystemProfileDesktop()
        ' Mono has no Windows folder, so the 64-bit system profile lands under the root.
        Dim sDesktop As String = "/SysWOW64/config/systemprofile/Desktop"
        ' Deleting the folder first makes the assertion show that this run created it.
        If Directory.Exists(sDesktop) Then Directory.Delete(sDesktop)
        moTable.Run("/SERVICENAME:x", "/CREATESYSTEMDESKTOP")
        Assert.True(Directory.Exists(sDesktop))
    End Sub

    <Fact>
    Public Sub Errors_ReachEventLog_UnderSourceThatServiceNameSelects()
        ' Stopping a service that is still starting logs an error.
        moTable.Add("ReportSvc", 2)
        moTable.Add("SQLSvc", 2)
        ' State 2 is StartPending, and ServiceController.Stop accepts only Running or Paused, so
        ' Change throws InvalidOperationException and the program is expected to log that error.
        moTable.Run("/SERVICENAME:ReportSvc", "/STOPSVC")
        moTable.Run("/SERVICENAME:SQLSvc", "/STOPSVC")
        Dim aoEvents() As EventLogEntry = moTable.Events()
        ' The two service names are expected to select different event sources: ReportSvc logs
        ' under AdvancedReportV2 and SQLSvc under AdvancedSQLV2.
        For Each sSource As String In {"AdvancedReportV2", "AdvancedSQLV2"}
            Assert.Contains(aoEvents, Function(o) o.Source = sSource AndAlso o.EntryType = EventLogEntryType.Error AndAlso o.Message.Contains("Could not Stop service"))
        Next
    End Sub

    <Fact>
    Public Sub Eventlog_DropsEntriesPastRate()
        ' With the rate at Events0Main (0), an Events1Middle entry (1) lies above it, so Eventlog
        ' returns before writing it.
        Dim oLog As New cls_LogEvents With {.ApplicationName = "RateTest", .EventlogRate = cls_LogEvents.EventPriority.Events0Main}
        oLog.Eventlog("proc", "kept", cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Warning, True)
        oLog.Eventlog("proc", "dropped", cls_LogEvents.EventPriority.Events1Middle, EventLogEntryType.Warning, True)
        ' Each message starts with the time and " - "; cutting after the first " - " leaves "proc
        ' - kept", so the comparison does not depend on the clock. The new event folder holds
        ' nothing else.
        Assert.Equal({"proc - kept"}, moTable.Events().Select(Function(o) o.Message.Substring(o.Message.IndexOf(" - ") + 3)))
    End Sub

    <Fact>
    Public Sub ShellAndWait_WaitsForCommand_AndWritesLogLine()
        Dim sDone As String = Path.Combine(moTable.Root, "done")
        ' The shell sleeps a second before touching the file, so the file exists afterwards only
        ' if ShellAndWait waits for the command to end.
        Dim tShell As New modShellAndWait.udtShellAndWait With {.sCommand = "sh", .sArguments = "-c ""sleep 1; touch '" & sDone & "'""",
                                                               .bLogFile = True, .sLogFile = Path.Combine(moTable.Root, "shell.log")}
        ShellAndWait(tShell)
        Assert.True(File.Exists(sDone))
        ' The log file is expected to hold exactly one line, ending in ", sh".
        Assert.EndsWith(", sh", File.ReadAllLines(tShell.sLogFile).Single())
    End Sub

    <Fact>
    Public Sub Install_WithPathAndAccount()
        Dim sExe As String = Path.Combine(moTable.Root, "my.exe")
        File.WriteAllText(sExe, "")
        moTable.Run("/SERVICENAME:MySvc", "/INSTALL", "/PATHEXENAME:" & sExe, "/USERNAME:.\svcuser", "/PASSWORT:secret")
        ' The table file's lines are the state (1, Stopped), display name, binary path and
        ' account.
        Assert.Equal({"1", "MySvc", sExe, ".\svcuser"}, moTable.Read("MySvc"))
    End Sub

    <Fact>
    Public Sub Install_Bare_UsesProgramFolderAndLocalSystem_AnInstalledOneIsOnlyStopped()
        moTable.Run("/SERVICENAME:MySvc", "/INSTALL")
        ' Without /PATHEXENAME the binary path is expected to be the program's folder plus
        ' "MySvc.exe", and without credentials the account LocalSystem.
        Assert.Equal({"1", "MySvc", Path.Combine(ServiceTable.ProgramDir, "MySvc.exe"), "LocalSystem"}, moTable.Read("MySvc"))
        moTable.Add("OtherSvc", 4)
        moTable.Run("/SERVICENAME:OtherSvc", "/INSTALL", "/USERNAME:.\svcuser")
        ' For a service already installed and running (4), the entry keeps the path and account
        ' that Add wrote, despite /USERNAME; only its state becomes 1.
        Assert.Equal({"1", "OtherSvc", "/bin/OtherSvc", "LocalSystem"}, moTable.Read("OtherSvc"))
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesService()
        moTable.Add("MySvc", 4)
        moTable.Run("/SERVICENAME:MySvc", "/UNINSTALL")
        Assert.Null(moTable.Read("MySvc"))
    End Sub

    <Theory>
    <InlineData("/STOPSVC", 4, 1)>
    <InlineData("/STARTSVC", 1, 4)>
    <InlineData("/RESTART", 4, 4)>
    Public Sub ControlSwitch_ChangesState(ByVal sSwitch As String, ByVal iBefore As Integer, ByVal iAfter As Integer)
        moTable.Add("MySvc", iBefore)
        ' The name is given in lower case; FindFile matches the file "MySvc" without regard to
        ' case. /RESTART is expected to end where it began, at 4.
        moTable.Run("/SERVICENAME:mysvc", sSwitch)
        Assert.Equal(iAfter, moTable.State("MySvc"))
    End Sub

    <Fact>
    Public Sub RemotePC_ActsOnThatMachineOnly_AnUnknownOneOnNone()
        moTable.Add("MySvc", 4)
        moTable.Add("MySvc", 4, "otherpc")
        moTable.Add("OnlyThereSvc", 4, "otherpc")
        ' "OtherPC" reaches the folder "otherpc" because MachineFolder lowers the machine name;
        ' the local MySvc must stay at 4.
        moTable.Run("/SERVICENAME:MySvc", "/STOPSVC", "/REMOTEPC:OtherPC")
        moTable.Run("/SERVICENAME:onlytheresvc", "/STOPSVC", "/REMOTEPC:OtherPC")
        Assert.Equal({4, 1, 1}, {moTable.State("MySvc"), moTable.State("MySvc", "otherpc"), moTable.State("OnlyThereSvc", "otherpc")})
        ' "nowhere" has no folder, so MachineFolder throws and no service anywhere changes; the
        ' program must not create that folder either.
        moTable.Run("/SERVICENAME:MySvc", "/STOPSVC", "/REMOTEPC:nowhere")
        Assert.Equal({4, 1}, {moTable.State("MySvc"), moTable.State("MySvc", "otherpc")})
        Assert.False(Directory.Exists(Path.Combine(moTable.Root, "nowhere")))
        moTable.Run("/SERVICENAME:MySvc", "/UNINSTALL", "/REMOTEPC:OtherPC")
        ' Install and uninstall with /REMOTEPC touch only the other machine's folder.
        moTable.Run("/SERVICENAME:NewSvc", "/INSTALL", "/REMOTEPC:OtherPC")
        Assert.Equal({True, False, False, True}, {moTable.Read("MySvc") IsNot Nothing, moTable.Read("MySvc", "otherpc") IsNot Nothing,
                                                   moTable.Read("NewSvc") IsNot Nothing, moTable.Read("NewSvc", "otherpc") IsNot Nothing})
    End Sub
End Class
