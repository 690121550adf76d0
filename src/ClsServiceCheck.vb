' Queries, starts, stops, pauses, continues, installs and removes Windows services on one host
' through ServiceController, and uses advapi32 calls to create and delete services. Most
' operations first pass the caller's name through RealServiceName, which matches it without regard
' to case against a fresh service list of the host, so each call enumerates the host's services
' again. GetServiceState yields a raw ServiceControllerStatus value, or -1 on failure, and
' GetStateText and GetStateColor turn that into a label and a color. Failures in the control and
' install methods are written to the event log through clsLog and returned as False, and start,
' pause and continue also show a blocking message box.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Wraps service queries, control, installation and removal for the host given to the
''' constructor. Every call goes to that host.
''' </summary>
Public Class ClsServiceCheck
    Private mvar_sHost As String                                                'lokal variable to hold HostName or IPadress
    ''' <summary>
    ''' Service list captured once by the constructor; ServiceInstalled and RealServiceName
    ''' enumerate the host again instead of reading this array.
    ''' </summary>
    Private ma_svc() As ServiceController                                       'lokal variable to hold Services object
    ''' <summary>
    ''' True when the constructor's first enumeration of the host threw; nothing in the class
    ''' changes it afterwards, so it reflects reachability only at construction time.
    ''' </summary>
    Private mvar_ConnError As Boolean
    ' constantes
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Private Const SC_MANAGER_CONNECT As Integer = &H1
    Private Const SC_MANAGER_CREATE_SERVICE As Integer = &H2
    Private Const SC_MANAGER_ENUMERATE_SERVICE As Integer = &H4
    Private Const SC_MANAGER_LOCK As Integer = &H8
    Private Const SC_MANAGER_QUERY_LOCK_STATUS As Integer = &H10
    Private Const SC_MANAGER_MODIFY_BOOT_CONFIG As Integer = &H20
    ''' <summary>
    ''' Evaluates to &amp;HF003F, that is &amp;HF0000 plus the six bits &amp;H1 to &amp;H20, which
    ''' sum to &amp;H3F; InstallService and UninstallService open the manager with it.
    ''' </summary>
    Private Const SC_MANAGER_ALL_ACCESS As Integer = _
        (STANDARD_RIGHTS_REQUIRED Or SC_MANAGER_CONNECT Or _
         SC_MANAGER_CREATE_SERVICE Or SC_MANAGER_ENUMERATE_SERVICE Or _
         SC_MANAGER_LOCK Or SC_MANAGER_QUERY_LOCK_STATUS Or _
         SC_MANAGER_MODIFY_BOOT_CONFIG)
    Private Const SERVICE_QUERY_CONFIG As Integer = &H1
    Private Const SERVICE_CHANGE_CONFIG As Integer = &H2
    Private Const SERVICE_QUERY_STATUS As Integer = &H4
    Private Const SERVICE_ENUMERATE_DEPENDENTS As Integer = &H8
    Private Const SERVICE_START As Integer = &H10
    Private Const SERVICE_STOP As Integer = &H20
    Private Const SERVICE_PAUSE_CONTINUE As Integer = &H40
    Private Const SERVICE_INTERROGATE As Integer = &H80
    Private Const SERVICE_USER_DEFINED_CONTROL As Integer = &H100
    ''' <summary>
    ''' Evaluates to &amp;HF01FF, that is &amp;HF0000 plus the nine bits &amp;H1 to &amp;H100, which
    ''' sum to &amp;H1FF; passed to CreateService and OpenService.
    ''' </summary>
    Private Const SERVICE_ALL_ACCESS As Integer = _
        (STANDARD_RIGHTS_REQUIRED Or SERVICE_QUERY_CONFIG Or _
         SERVICE_CHANGE_CONFIG Or SERVICE_QUERY_STATUS Or _
         SERVICE_ENUMERATE_DEPENDENTS Or SERVICE_START Or _
         SERVICE_STOP Or SERVICE_PAUSE_CONTINUE Or _
         SERVICE_INTERROGATE Or SERVICE_USER_DEFINED_CONTROL)
    ''' <summary>
    ''' Service type, start type and error-control values handed to CreateService: a service in its
    ''' own process, started automatically by the manager, with normal error severity.
    ''' </summary>
    Private Const SERVICE_WIN32_OWN_PROCESS As Integer = &H10
    Private Const SERVICE_AUTO_START As Integer = &H2
    Private Const SERVICE_ERROR_NORMAL As Integer = &H1
    'Declares
    Public Declare Auto Function OpenSCManager Lib "advapi32.dll" ( _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sMachName As String, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sDbName As String, _
                ByVal iAccess As Integer _
                ) As Integer
    Public Declare Auto Function CloseServiceHandle Lib "advapi32.dll" ( _
                ByVal sHandle As Integer _
                ) As Integer
    ''' <summary>
    ''' Returns a service handle, or zero when creation fails; Nothing passed for group,
    ''' dependencies, user or password is marshalled as a null pointer.
    ''' </summary>
    Public Declare Auto Function CreateService Lib "advapi32.dll" ( _
                ByVal hSCM As Integer, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sName As String, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sDisplay As String, _
                ByVal iAccess As Integer, _
                ByVal iSvcType As Integer, _
                ByVal iStartType As Integer, _
                ByVal iError As Integer, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sPath As String, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sGroup As String, _
                ByVal iTag As Integer, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sDepends As String, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sUser As String, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal sPass As String _
                ) As Integer
    Public Declare Auto Function OpenService Lib "advapi32.dll" ( _
                ByVal hSCManager As Integer, _
                <MarshalAs(UnmanagedType.LPTStr)> ByVal lpServiceName As String, _
                ByVal dwDesiredAccess As Integer _
                ) As Integer
    Public Declare Auto Function DeleteService Lib "advapi32.dll" ( _
                ByVal hSvc As Integer _
                ) As Boolean
    Public Declare Auto Function GetLastError Lib "KERNEL32" () As Integer
    Public Enum EServiceStatus
        SStart
        SStop
        SPause
        SContinuose
    End Enum

    ''' <summary>
    ''' Reports the flag set by the constructor; the other methods do not consult it, so callers
    ''' must test it themselves before relying on them.
    ''' </summary>
    Public Function ConnError() As Boolean
        ConnError = mvar_ConnError
    End Function


    ''' <summary>
    ''' Records the host and tries one enumeration of its services; any exception, such as an
    ''' unreachable host, is swallowed and only recorded in the connection-error flag.
    ''' </summary>
    Public Sub New(ByVal sHost As String)
        mvar_sHost = sHost
        Try
            ma_svc = ServiceController.GetServices(sHost)
            mvar_ConnError = False
        Catch
            mvar_ConnError = True
        End Try
    End Sub


    ''' <summary>
    ''' Returns the ServiceControllerStatus value as an integer, e.g. 4 for Running or 1 for
    ''' Stopped, and -1 when anything throws; -1 falls to the Case Else branches of GetStateText and
    ''' GetStateColor.
    ''' </summary>
    Public Function GetServiceState(ByVal sServiceName As String) As Integer              'returns the status of given Service

        Try
            ' Swaps in the exact spelling registered on the host before the controller is created.
            sServiceName = RealServiceName(sServiceName)
            Dim mySC As New ServiceController(sServiceName, mvar_sHost)
            GetServiceState = mySC.Status
        Catch
            GetServiceState = -1
        End Try
    End Function


    ''' <summary>
    ''' Maps the integer from GetServiceState to a lowercase label; the cast accepts any integer, so
    ''' -1 or any other undefined value reads as error.
    ''' </summary>
    Public Function GetStateText(ByVal lState As Integer) As String                   'return State as Text represented

        Select Case CType(lState, ServiceControllerStatus)
            Case ServiceControllerStatus.Running
                GetStateText = "running"
            Case ServiceControllerStatus.StartPending
                GetStateText = "start pending"
            Case ServiceControllerStatus.Stopped
                GetStateText = "stopped"
            Case ServiceControllerStatus.StopPending
                GetStateText = "stop pending"
            Case ServiceControllerStatus.Paused
                GetStateText = "paused"
            Case ServiceControllerStatus.ContinuePending
                GetStateText = "continue pending"
            Case ServiceControllerStatus.PausePending
                GetStateText = "pause pending"
            Case Else
                GetStateText = "error"
        End Select
    End Function


    ''' <summary>
    ''' Same mapping as GetStateText but to a display color, with DarkRed for -1 and any other
    ''' undefined value.
    ''' </summary>
    Public Function GetStateColor(ByVal lState As Integer) As Color
        Select Case CType(lState, ServiceControllerStatus)
            Case ServiceControllerStatus.Running
                GetStateColor = Color.Green
            Case ServiceControllerStatus.StartPending
                GetStateColor = Color.DarkGreen
            Case ServiceControllerStatus.Stopped
                GetStateColor = Color.Tomato
            Case ServiceControllerStatus.StopPending
                GetStateColor = Color.Tan
            Case ServiceControllerStatus.Paused
                GetStateColor = Color.Snow
            Case ServiceControllerStatus.ContinuePending
                GetStateColor = Color.LightGreen
            Case ServiceControllerStatus.PausePending
                GetStateColor = Color.LightSalmon
            Case Else
                GetStateColor = Color.DarkRed
        End Select
    End Function


    ''' <summary>
    ''' Blocks the calling thread, polling once a second. Returns True when the service is not
    ''' installed or is already stopped, and False on timeout or when the stop request fails.
    ''' </summary>
    Public Function StopService(ByVal ServiceName As String) As Boolean
        'try to stop a service immediate with 120 seconds timeout

        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.StopService").AppendLine()
        sbError.Append(ServiceName).AppendLine()

        ' Counts one-second polls; the loop gives up once the count passes 120, that is after the
        ' 121st sleep, so the wait lasts about 121 seconds plus query time.
        Dim iServiceTimer As Integer = 0
        Dim blnServiceTimeout As Boolean = False

        Try
            ' Resolved before the installed check so the controller is opened with the host's own
            ' spelling.
            ServiceName = RealServiceName(ServiceName)

            If Not ServiceInstalled(ServiceName) Then
                ' Service is not installed
                Return True
            End If
            Dim sc As New ServiceController(ServiceName, mvar_sHost)

            If sc.Status = ServiceControllerStatus.Stopped Then
                ' Already stopped
                Return True
            End If

            ' try to stop the service
            sc.Stop()

            'if Service not stopped after 120 seconds timeout 
            iServiceTimer = 0
            ' Stop only issues the request, so this loop waits for the Stopped state; a Stop that
            ' fails throws and the catch returns False.
            While sc.Status <> ServiceControllerStatus.Stopped
                Thread.Sleep(1000)
                iServiceTimer += 1
                If iServiceTimer > 120 Then
                    blnServiceTimeout = True
                    Exit While
                End If
                ' The controller caches Status, so without Refresh the loop would keep reading the
                ' old value and always run into the timeout.
                sc.Refresh()
            End While


            ' True only when the loop saw Stopped before the counter passed 120.
            StopService = Not blnServiceTimeout
        Catch ex As Exception
            ' Only logged, with no message box, unlike the start, pause and continue methods, so
            ' this method never waits on user input.
            sbError.Append("Could not Stop service.  Ensure it is not disabled or check User Rights!").AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Issues the start request and returns True at once without waiting for the Running state;
    ''' poll GetServiceState to confirm it. Any exception, including one from an unresolved name, is
    ''' logged and shown in a blocking message box before False is returned.
    ''' </summary>
    Public Function StartService(ByVal ServiceName As String) As Boolean

        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.StartService").AppendLine()
        sbError.Append(ServiceName).AppendLine()

        Try
            ServiceName = RealServiceName(ServiceName)

            Dim sc As New ServiceController(ServiceName, mvar_sHost)

            ' try to start the service
            sc.Start()
            sc = Nothing
            Return True

        Catch ex As Exception

            sbError.Append("Could not start service.  Ensure it is not disabled or check User Rights!").AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)

            ' ServiceNotification shows the box on the active desktop even when the process has no
            ' window of its own, and Show blocks until it is dismissed.
            MessageBox.Show("Could not start service.  Ensure it is not disabled" & vbCrLf & ServiceName, "Fatal Error: " & ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Issues the pause request and returns True without waiting for the Paused state; a service
    ''' that cannot be paused makes Pause throw, which ends in the log entry, the message box and
    ''' False.
    ''' </summary>
    Public Function PauseService(ByVal ServiceName As String) As Boolean

        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.PauseService").AppendLine()
        sbError.Append(ServiceName).AppendLine()

        Try
            ServiceName = RealServiceName(ServiceName)

            Dim sc As New ServiceController(ServiceName, mvar_sHost)
            sc.Pause()
            sc = Nothing
            Return True

        Catch ex As Exception
            sbError.Append("Error line: " & Err.Erl).AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)

            MessageBox.Show("Could not Pause service.  Ensure it is not disabled" & vbCrLf & ServiceName, "Fatal Error: " & ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Issues the continue request and returns True without waiting for Running; a service that is
    ''' not paused or does not accept pause and continue makes the call throw, which ends in the log
    ''' entry, the message box and False.
    ''' </summary>
    Public Function ContinueService(ByVal ServiceName As String) As Boolean

        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.ContinueService").AppendLine()
        sbError.Append(ServiceName).AppendLine()

        Try
            ServiceName = RealServiceName(ServiceName)

            Dim sc As New ServiceController(ServiceName, mvar_sHost)

            ' try to Continue the service
            sc.Continue()
            sc = Nothing
            Return True
        Catch ex As Exception

            sbError.Append("Could not Continue service.  Ensure it is not disabled or check User Rights!").AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)

            MessageBox.Show("Could not Continue service. Ensure it is not disabled" & vbCrLf & ServiceName, "Fatal Error: " & ex.Source, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates an auto-start service in its own process on the host and returns True only when
    ''' CreateService yields a handle. It returns False without logging when the name already
    ''' exists, so False alone does not tell an existing service from a failure.
    ''' </summary>
    Public Function InstallService(ByVal ServiceName As String, ByVal DisplayName As String, Optional ByVal PathExeName As String = "", Optional ByVal sUserName As String = Nothing, Optional ByVal sPasswort As String = Nothing) As Boolean
        Dim hSCManager As Integer
        Dim hSvc As Integer

        Dim Path As String
        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.InstallService").AppendLine()

        Try
            If (ServiceInstalled(ServiceName)) Then
                ' Service already installed
                Return False
            End If


            ' Opens the manager on the host with full manager rights, which needs administrative
            ' rights; a zero handle means the open failed.
            hSCManager = OpenSCManager(mvar_sHost, Nothing, SC_MANAGER_ALL_ACCESS)

            If (hSCManager = 0) Then
                sbError.Append("InstallService: Unable to open Service Control Manager." & _
                                "Error: " & GetLastError().ToString() & _
                                vbCrLf & "Start Program as User with administrative Rights (Administrator User).").AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            Else
                ' Default executable path: the application path with the service name and .exe
                ' appended, e.g. C:\App\ and Foo give C:\App\Foo.exe.
                Path = gl_sPathApplication & ServiceName & ".exe"
            End If

            ' An explicit PathExeName replaces the default only when it is non-empty and
            ' clsFU.FileExists accepts it; And evaluates both sides, so FileExists is called even
            ' for an empty string.
            If PathExeName.Length > 0 And clsFU.FileExists(PathExeName) Then Path = PathExeName

            ' Nothing for user and password makes the service run under LocalSystem, with no
            ' load-order group, tag 0 and no dependencies; the new handle only confirms creation
            ' and is closed right after.
            hSvc = CreateService(hSCManager, ServiceName, DisplayName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, _
                                 SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, Path, Nothing, 0, Nothing, sUserName, sPasswort)
            If (hSvc = 0) Then
                ' Manager handle released before returning so the failure path does not leak it.
                CloseServiceHandle(hSCManager)
                sbError.Append("Unable to install service, could not create service handle. Error: " & GetLastError().ToString()).AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            End If

            ' Service handle closed before the manager handle it was opened from.
            CloseServiceHandle(hSvc)
            CloseServiceHandle(hSCManager)
            Return True

        Catch ex As Exception
            sbError.Append("Error line: " & Err.Erl).AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the name, stops the service, which can block for about two minutes, then deletes it
    ''' through the manager. Returns False when the service is not installed or cannot be stopped,
    ''' opened or deleted; each failure after the manager is open closes the handles it holds before
    ''' returning.
    ''' </summary>
    Public Function UninstallService(ByVal ServiceName As String) As Boolean

        Dim hSCManager As Integer
        Dim hSvc As Integer
        Dim sbError As New StringBuilder
        sbError.Append("ClsServiceCheck.UninstallService").AppendLine()

        Try
            ServiceName = RealServiceName(ServiceName)

            If Not ServiceInstalled(ServiceName) Then
                ' Service is not installed
                Return False
            End If

            ' DeleteService on a running service only marks it for deletion, so the stop comes
            ' first; a stop timeout aborts the removal with the service still installed.
            If Not StopService(ServiceName) Then
                sbError.Append("UninstallService: Could not stop service. Error: " & GetLastError().ToString()).AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            End If

            hSCManager = OpenSCManager(mvar_sHost, Nothing, SC_MANAGER_ALL_ACCESS)

            If hSCManager = 0 Then
                sbError.Append("UninstallService: Unable to open Service Control Manager. Error: " & GetLastError().ToString()).AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            End If

            ' Opened with all service rights, which include the DELETE standard right carried in
            ' &HF0000 and needed by DeleteService.
            hSvc = OpenService(hSCManager, ServiceName, SERVICE_ALL_ACCESS)

            If hSvc = 0 Then
                CloseServiceHandle(hSCManager)
                sbError.Append("UninstallService: Unable to open service: " & GetLastError().ToString()).AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            End If

            If Not DeleteService(hSvc) Then
                CloseServiceHandle(hSvc)
                CloseServiceHandle(hSCManager)
                sbError.Append("UninstallService: Unable to delete service: " & GetLastError().ToString()).AppendLine()
                clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
                Return False
            End If

            CloseServiceHandle(hSvc)
            CloseServiceHandle(hSCManager)
            Return True

        Catch ex As Exception
            sbError.Append("Error line: " & Err.Erl).AppendLine()
            sbError.Append(ex.ToString()).AppendLine()
            clsLog.Eventlog(sbError, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares names without regard to case against the service list of the host.
    ''' </summary>
    Public Function ServiceInstalled(ByVal ServiceName As String) As Boolean
        ' Enumerates the host afresh on each call, so it sees services installed or removed since
        ' construction; GetServices failures are not caught here and propagate to the caller.
        Dim sc() As ServiceController
        Dim scTemp As ServiceController
        ' get list of Windows services
        sc = ServiceController.GetServices(mvar_sHost)
        ' try to find the service
        For Each scTemp In sc
            ' True as the third argument makes the comparison ignore case, so MySvc and mysvc
            ' match.
            If String.Compare(scTemp.ServiceName, ServiceName, True) = 0 Then
                ' found the service !
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the host's own spelling of a name matched without regard to case, e.g. myservice
    ''' yields MyService when that is installed, or an empty string when nothing matches. The
    ''' control methods call it first so ServiceController and OpenService receive the registered
    ''' name.
    ''' </summary>
    Public Function RealServiceName(ByVal ServiceName As String) As String

        Dim sc() As ServiceController
        Dim scTemp As ServiceController
        ' get list of Windows services
        sc = ServiceController.GetServices(mvar_sHost)
        ' try to find the service
        For Each scTemp In sc
            If String.Compare(scTemp.ServiceName, ServiceName, True) = 0 Then
                ' change Service-Namen
                Return scTemp.ServiceName
            End If
        Next

        Return ""

    End Function

End Class
