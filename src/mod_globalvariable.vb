' Shared process-wide state: executable and machine identifiers, application paths, last error
' text, the option values that mod_main.main tests to choose an action, and the helper objects
' used across modules.
Imports System.ServiceProcess
Module mod_globalvariable

    Public gl_sExeName As String = ""
    Public gl_sExeVersion As String = ""
    Public gl_sLocalPCName As String = ""

    Public gl_bAdmin As Boolean
    Public gl_bChangeSettings As Boolean

    Public gl_sPathApplication As String = ""
    Public gl_sPathAllUserApplication As String = ""

    Public dy_sErrorMessage As String = ""
    Public dy_sErrorProzedure As String = ""

    Public gl_bCommandAutostart As Boolean = False
    Public gl_bCommandNoSplash As Boolean = False
    Public gl_bCommandConfig As Boolean = False
    ''' <summary>
    ''' String options count as absent when empty, which is how main tests them, with Length = 0.
    ''' </summary>
    Public gl_sCommandSourceFile As String = ""
    Public gl_sCommandSubfolder As String = ""
    Public gl_sCommandTargetFile As String = ""
    Public gl_bCommandDebug As Boolean = False
    Public gl_bCommandHelp As Boolean = False
    Public gl_bCommandStartsFromService As Boolean = False
    Public gl_sCommandProject As String = ""
    Public gl_sCommandServiceName As String = ""
    Public gl_bCommandUnInstall As Boolean = False
    Public gl_bCommandInstall As Boolean = False
    Public gl_sCommandUsername As String = Nothing
    Public gl_sCommandPasswort As String = Nothing
    Public gl_sCommandPathExeName As String = ""
    Public gl_bCommandSTOP As Boolean = False
    Public gl_sFormUsername As String = Nothing
    Public gl_sFormPasswort As String = Nothing
    Public gl_sCommandRemotePC As String = ""

    Public gl_bCommandRestart As Boolean = False

    Public gl_bDebug As Boolean = False

    ''' <summary>
    ''' Created once when the module is first used and shared by every caller, so a setting such as
    ''' clsLog.ApplicationName made in main applies everywhere.
    ''' </summary>
    Public clsFU As New cls_FileUtilities
    Public clsLog As New cls_LogEvents
    Public gl_iPopupdelaytime As Integer = 10

    Public gl_sCommandCreatePath As String = ""
    Public gl_bCommandCreateSystemDesktop As Boolean
    Public gl_bCommandSTARTSVC As Boolean

    Public clsOS As New cls_os
    ''' <summary>
    ''' Reused by fkt_RestartService for each wmic call it runs.
    ''' </summary>
    Public mtShellAndWait As modShellAndWait.udtShellAndWait

End Module
