''' <summary>
''' Collects facts about the running program once at construction and exposes them through read-only
''' properties: the folder of the executing assembly, its file name, the name before the first dot,
''' the machine name and the assembly version. On any failure it writes an error entry to the
''' Windows event log and leaves the fields not yet set as Nothing.
''' </summary>
Public Class clsThisApp
    'Komponentenvariablen
    Private mAppPath As String
    Private mExeName As String
    Private mExeVersion As String
    Private mLocalPCName As String
    Private mPrgName As String

    Public ReadOnly Property LocalPCName() As String
        Get
            Return mLocalPCName
        End Get
    End Property
    Public ReadOnly Property ExeVersion() As String
        Get
            Return Me.mExeVersion
        End Get
    End Property
    Public ReadOnly Property AppPath() As String
        Get
            Return Me.mAppPath
        End Get
    End Property
    Public ReadOnly Property ExeName() As String
        Get
            Return Me.mExeName
        End Get
    End Property
    Public ReadOnly Property PrgName() As String
        Get
            Return Me.mPrgName
        End Get
    End Property

    Public Sub New()
        Try
            Dim sa() As String

            mAppPath = System.Reflection.Assembly.GetExecutingAssembly().Location
            ' Dir returns only the file name of the assembly path, and the Split below keeps the
            ' part before the first dot, so Report.Tool.exe gives Report.
            mExeName = Dir(mAppPath, vbNormal)
            sa = Split(mExeName, ".", -1)
            mPrgName = sa(0)
            ' Cutting the file name off leaves the folder with its trailing separator, e.g.
            ' C:\Apps\Tool.exe becomes C:\Apps\.
            mAppPath = System.IO.Path.GetFullPath(Left(mAppPath, Len(mAppPath) - Len(mExeName)))

            mLocalPCName = System.Environment.MachineName

            mExeVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        Catch
            Dim sFName As String
            sFName = "ClsThisApp.New()"
            dy_sErrorMessage = Err.Number & " - " & Err.Source & " - " & Err.Description
            EventLog.WriteEntry("AdvancedReportV2", _
                                String.Format("{0} - {1} - {2}", DateTime.Now.ToString, sFName, dy_sErrorMessage), _
                                EventLogEntryType.Error)
        End Try


    End Sub
End Class
