Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A service table of the Service Control Manager stand-in in a new temporary folder, which this
''' process and the programs that Run starts use, with an event log folder beside it.
''' </summary>
Public Class ServiceTable
    Public Shared ReadOnly ProgramDir As String = Path.GetDirectoryName(GetType(ClsServiceCheck).Assembly.Location)
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "svctest-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("SCM_ROOT", Root)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Root & "-events")
    End Sub

    ''' <summary>
    ''' The folder of the machine, this one when none is given.
    ''' </summary>
    Private Function MachineFolder(ByVal sMachine As String) As String
        Return Path.Combine(Root, If(sMachine, Environment.MachineName.ToLowerInvariant()))
    End Function

    Public Sub Add(ByVal sName As String, ByVal iState As Integer, Optional ByVal sMachine As String = Nothing)
        Dim sFolder As String = MachineFolder(sMachine)
        Directory.CreateDirectory(sFolder)
        File.WriteAllLines(Path.Combine(sFolder, sName), {iState.ToString, sName, "/bin/" & sName, "LocalSystem"})
    End Sub

    ''' <summary>
    ''' The lines of the service's file, Nothing when it isn't there.
    ''' </summary>
    Public Function Read(ByVal sName As String, Optional ByVal sMachine As String = Nothing) As String()
        Dim sFile As String = Path.Combine(MachineFolder(sMachine), sName)
        Return If(File.Exists(sFile), File.ReadAllLines(sFile), Nothing)
    End Function

    Public Function State(ByVal sName As String, Optional ByVal sMachine As String = Nothing) As Integer
        Return CInt(Read(sName, sMachine)(0))
    End Function

    Public Function Events() As EventLogEntry()
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry).ToArray()
    End Function

    ''' <summary>
    ''' Runs the built program with these switches, as the README starts it, and fails when it
    ''' hasn't ended within a minute (a window or a message box is open).
    ''' </summary>
    Public Sub Run(ByVal ParamArray asArgs() As String)
        Dim oInfo As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(ProgramDir, "AdvancedSVCCtrl.exe")}.Concat(asArgs).Select(Function(s) """" & s & """")))
        oInfo.UseShellExecute = False
        Using oProcess As Process = Process.Start(oInfo)
            If Not oProcess.WaitForExit(60000) Then oProcess.Kill()
            Assert.True(oProcess.HasExited AndAlso oProcess.ExitCode = 0, "the program did not end by itself")
        End Using
    End Sub

    ''' <summary>
    ''' The folder of the repository's stubs.
    ''' </summary>
    Public Shared Function StubsDir(<CallerFilePath> Optional ByVal sFile As String = "") As String
        Return Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(sFile)), "stubs")
    End Function
End Class
