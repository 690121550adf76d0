' Stand-in for Windows' System.ServiceProcess.ServiceController (the Service Control Manager),
' which Mono does not implement off Windows. Its service table lies in the folder SCM_ROOT, else
' scm in the temp folder: one folder a machine (lower case), one file a service, whose lines are
' the state number, display name, binary path and account. stubs/advapi32.c shares that table.
Imports System.IO
Imports System.Net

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

    Public Class ServiceController
        Private ReadOnly msName As String
        Private ReadOnly msMachine As String

        Public Sub New(ByVal name As String, ByVal machineName As String)
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("Invalid service name.", "name")
            If String.IsNullOrEmpty(machineName) Then Throw New ArgumentException("Invalid machine name.", "machineName")
            msName = name
            msMachine = machineName
        End Sub

        Public ReadOnly Property ServiceName() As String
            Get
                Return msName
            End Get
        End Property

        ''' <summary>
        ''' Read from the table on every call, so Refresh has nothing to reload.
        ''' </summary>
        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Return CType(CInt(File.ReadAllLines(FindFile())(0)), ServiceControllerStatus)
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Sub Start()
            Change(ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
        End Sub

        Public Sub [Stop]()
            Change(ServiceControllerStatus.Stopped, ServiceControllerStatus.Running, ServiceControllerStatus.Paused)
        End Sub

        Public Sub Pause()
            Change(ServiceControllerStatus.Paused, ServiceControllerStatus.Running)
        End Sub

        Public Sub [Continue]()
            Change(ServiceControllerStatus.Running, ServiceControllerStatus.Paused)
        End Sub

        Public Shared Function GetServices(ByVal machineName As String) As ServiceController()
            If String.IsNullOrEmpty(machineName) Then Throw New ArgumentException("Invalid machine name.", "machineName")
            Dim sFolder As String = MachineFolder(machineName)
            If Not Directory.Exists(sFolder) Then Return New ServiceController() {}
            Return Directory.GetFiles(sFolder).Select(Function(s) New ServiceController(Path.GetFileName(s), machineName)).ToArray()
        End Function

        ''' <summary>
        ''' Sets the new state when the current one is among those given; in any other state, a
        ''' pending one among them, the service cannot accept the request.
        ''' </summary>
        Private Sub Change(ByVal eNew As ServiceControllerStatus, ByVal ParamArray aeFrom() As ServiceControllerStatus)
            Dim sFile As String = FindFile()
            Dim asLines() As String = File.ReadAllLines(sFile)
            Dim eState As ServiceControllerStatus = CType(CInt(asLines(0)), ServiceControllerStatus)
            If Not aeFrom.Contains(eState) Then
                Throw New InvalidOperationException("Cannot change service " & msName & " on computer '" & msMachine & "' from state " & eState.ToString & ".")
            End If
            asLines(0) = CInt(eNew).ToString
            File.WriteAllLines(sFile, asLines)
        End Sub

        ''' <summary>
        ''' The service's file, matched without regard to case.
        ''' </summary>
        Private Function FindFile() As String
            Dim sFolder As String = MachineFolder(msMachine)
            Dim sFile As String = Nothing
            If Directory.Exists(sFolder) Then
                sFile = Directory.GetFiles(sFolder).FirstOrDefault(Function(s) String.Compare(Path.GetFileName(s), msName, True) = 0)
            End If
            If sFile Is Nothing Then
                Throw New InvalidOperationException("Service " & msName & " was not found on computer '" & msMachine & "'.")
            End If
            Return sFile
        End Function

        ''' <summary>
        ''' This machine's folder for ".", its own name and its addresses; another machine's folder
        ''' only where it exists.
        ''' </summary>
        Private Shared Function MachineFolder(ByVal sMachine As String) As String
            Dim sRoot As String = Environment.GetEnvironmentVariable("SCM_ROOT")
            If String.IsNullOrEmpty(sRoot) Then sRoot = Path.Combine(Path.GetTempPath(), "scm")
            Dim sLocal As String = Environment.MachineName
            Dim oAddress As IPAddress = Nothing
            If sMachine = "." OrElse String.Compare(sMachine, sLocal, True) = 0 OrElse _
               (IPAddress.TryParse(sMachine, oAddress) AndAlso _
                (IPAddress.IsLoopback(oAddress) OrElse Dns.GetHostAddresses(sLocal).Contains(oAddress))) Then
                Return Path.Combine(sRoot, sLocal.ToLowerInvariant())
            End If
            Dim sFolder As String = Path.Combine(sRoot, sMachine.ToLowerInvariant())
            If Not Directory.Exists(sFolder) Then
                Throw New InvalidOperationException("Cannot open Service Control Manager on computer '" & sMachine & "'.")
            End If
            Return sFolder
        End Function

    End Class

End Namespace
