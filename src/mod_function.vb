' Shared helpers and global state for the program. fkt_MainRead fills the path, name and version
' globals through fkt_ReadVersion, hands them to clsLog, and records whether the current Windows
' user is an administrator. ProcessCommandArgs turns command-line switches into gl_bCommand and
' gl_sCommand globals. fkt_getServiceStatus resolves a host and asks ClsServiceCheck for a
' service's state as text. The remaining routines open documents, wait while pumping window
' messages, and edit a window's system menu through user32.
Imports System.Security.Principal
Imports System.Net
Imports System.ServiceProcess
Imports System.Runtime.InteropServices

Module mod_function
    '++++++++++++++++++++++++++++++++++++++++++
    '+++ Declarations
    Public gl_sPrgName As String
    ''' <summary>
    ''' Flag values for RemoveMenu; MF_BYPOSITION makes the position argument a zero-based item
    ''' index instead of a command ID.
    ''' </summary>
    Const MF_BYPOSITION As Integer = 1024
    Const MF_REMOVE As Integer = 4096
    Const MF_DISABLED As Integer = 2

    Private Declare Function RemoveMenu Lib "user32" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As IntPtr
    Private Declare Function GetSystemMenu Lib "user32" (ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    Private Declare Function GetMenuItemCount Lib "user32" (ByVal hMenu As IntPtr) As Integer
    Private Declare Function DrawMenuBar Lib "user32" (ByVal hwnd As IntPtr) As Boolean

    Public gl_sPasswordTmp As String
    Public gl_sPassword As String
    Public gl_sServiceName As String = "AdvancedReportSVC"
    Public gl_sServiceDescription As String = "Welbetor AdvancedReport Service Program"
    Public gl_bPasswordLock As String = False
    ''' <summary>
    ''' Default logging level that fkt_MainRead copies into clsLog.EventlogRate.
    ''' </summary>
    Public gl_iEventlogRate As Integer = cls_LogEvents.EventPriority.Events9All

    ''' <summary>
    ''' Returns True once the process has been started, or shows the exception text in a message box
    ''' and returns False.
    ''' </summary>
    Public Function OpenDocument(ByVal DocumentFile As String, Optional ByVal ProgramFile As String = "") As Boolean
        Try
            ' VB compares a string with Nothing as if Nothing were an empty string, so the default
            ' "" also takes this branch and the document opens with its associated program.
            If ProgramFile = Nothing Then
                System.Diagnostics.Process.Start(DocumentFile)
            Else
                Dim processstartinfo1 As New System.Diagnostics.ProcessStartInfo
                With processstartinfo1
                    ' Setzen des Programms
                    If Not ProgramFile = Nothing Then
                        .FileName = ProgramFile
                    End If
                    ' Dokument zu Öffnen
                    .Arguments = """" & DocumentFile & """"
                    .Verb = "open"
                End With
                System.Diagnostics.Process.Start(processstartinfo1)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loops until the clock passes the start time plus PMillseconds, calling DoEvents on each pass
    ''' so the UI keeps handling events. Handlers can therefore run during the wait, and the thread
    ''' stays busy the whole time. A negative value ends on the first pass.
    ''' </summary>
    Public Sub Wait(ByVal PMillseconds As Integer)
        Dim Finished As Boolean
        Dim WaitTime As DateTime

        WaitTime = Now
        WaitTime = WaitTime.AddMilliseconds(PMillseconds)
        Finished = False

        Do Until Finished
            If Now > WaitTime Then
                Finished = True
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop
        WaitTime = Nothing
        Finished = Nothing
    End Sub

    ''' <summary>
    ''' fkt_ReadVersion must run first, because gl_sPrgName and gl_sPathAllUserApplication, which
    ''' the logger is given below, are set there. The return value is that call's result, and the
    ''' admin check does not change it.
    ''' </summary>
    Public Function fkt_MainRead() As Boolean
        Dim bValueReturn As Boolean = True

        bValueReturn = fkt_ReadVersion()

        '******************************
        '*** Param for LogEvent übergeben
        clsLog.ApplicationName = gl_sPrgName
        clsLog.PathAllUserApplication = gl_sPathAllUserApplication
        clsLog.EventlogRate = gl_iEventlogRate

        ' Prüfen Admin des App aktiven Users
        Dim currentuser As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim windowsprincipal As WindowsPrincipal = New WindowsPrincipal(currentuser)
        ' True only when the process token carries the built-in Administrators role.
        gl_bAdmin = windowsprincipal.IsInRole(WindowsBuiltInRole.Administrator)

        Return bValueReturn
Ende:
    End Function

    ''' <summary>
    ''' Copies the application's path, exe name, program name, version and PC name from clsThisApp
    ''' into globals, then builds the shared data folder path. An exception is logged through
    ''' clsLog.
    ''' </summary>
    Public Function fkt_ReadVersion() As Boolean
        Dim iErrNo As Integer = 10
        Dim bValueReturn As Boolean
        Dim clsApp As clsThisApp

        Try
            iErrNo = 20
            bValueReturn = True

            iErrNo = 30
            clsApp = New clsThisApp

            iErrNo = 40
            gl_sPathApplication = clsApp.AppPath
            iErrNo = 50
            gl_sExeName = clsApp.ExeName
            iErrNo = 60
            gl_sPrgName = clsApp.PrgName
            iErrNo = 70
            gl_sExeVersion = clsApp.ExeVersion
            iErrNo = 80
            gl_sLocalPCName = clsApp.LocalPCName

            iErrNo = 90
            gl_sPathAllUserApplication = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            iErrNo = 100
            ' With a program name of Report, this gives the common application data folder
            ' followed by \Report\, always ending in a backslash.
            gl_sPathAllUserApplication = gl_sPathAllUserApplication & "\" & gl_sPrgName & "\"

            iErrNo = 140

        Catch ex As Exception
            iErrNo = 150
            dy_sErrorMessage = "Error line: " & Err.Erl
            iErrNo = 160
            clsLog.Eventlog("AdvancedReportV2.mod_function.fkt_ReadVersion", dy_sErrorMessage & vbNewLine & ex.ToString, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
            iErrNo = 170
        End Try

        Return bValueReturn
    End Function

    ''' <summary>
    ''' Removes the last two items of the window's system menu, in a standard menu the Close item
    ''' and the separator above it, which also disables the title-bar close button. The last item is
    ''' removed first, so the index of the second item is still valid. With 7 items, index 6 is
    ''' removed and then index 5.
    ''' </summary>
    Public Sub DisableCloseButton(ByVal hwnd As IntPtr)
        Dim Menu As IntPtr
        Dim MenuItemCount As Integer
        Menu = GetSystemMenu(hwnd, False)
        MenuItemCount = GetMenuItemCount(Menu)
        RemoveMenu(Menu, MenuItemCount - 1, MF_BYPOSITION Or MF_DISABLED)
        RemoveMenu(Menu, MenuItemCount - 2, MF_BYPOSITION Or MF_DISABLED)
        ' Redraws the title bar so the change shows at once.
        DrawMenuBar(hwnd)
    End Sub

    Public Sub EnableCloseButton(ByVal hwnd As IntPtr)
        Dim Menu As IntPtr
        Dim MenuItemCount As Integer
        ' Passing True resets the window menu to its default items, which brings Close back.
        Menu = GetSystemMenu(hwnd, True)
        MenuItemCount = GetMenuItemCount(Menu)
        RemoveMenu(Menu, MenuItemCount - 1, MF_BYPOSITION)
        DrawMenuBar(hwnd)
    End Sub

    ''' <summary>
    ''' Returns one of four texts: the service's state text, "Status unkown" for a negative state
    ''' code, the host name followed by " not available" when no connection was made, or the error
    ''' description after logging an exception. sMoreInfos only appears in the log text.
    ''' </summary>
    Public Function fkt_getServiceStatus(ByVal sServiceName As String, ByVal sHosts As String, Optional ByVal sMoreInfos As String = "") As String
        Dim iErrNo As Integer = 30
        Dim sIP As String = ""
        Dim oServCollection As ClsServiceCheck
        Dim iWER As Integer

        iErrNo = 10
        Try
            iErrNo = 20

            iErrNo = 50
            iErrNo = 60
            iErrNo = 70

            iErrNo = 120
            sIP = sHosts
            iErrNo = 140
            ' The host name is resolved through DNS, an IP address is taken as it is, and the first
            ' IPv4 address is used, else the first one. A failed lookup throws and falls into the
            ' Catch block.
            sIP = Dns.GetHostAddresses(sIP).OrderBy(Function(a) a.AddressFamily <> Sockets.AddressFamily.InterNetwork).First.ToString
            iErrNo = 160
            oServCollection = New ClsServiceCheck(sIP)
            iErrNo = 170
            ' ConnError is False when ClsServiceCheck reached the resolved address.
            If oServCollection.ConnError = False Then
                iErrNo = 180
                iErrNo = 190
                iWER = oServCollection.GetServiceState(sServiceName)
                iErrNo = 200
                ' A negative code from GetServiceState is not passed to GetStateText.
                If iWER >= 0 Then
                    iErrNo = 210
                    fkt_getServiceStatus = oServCollection.GetStateText(iWER)
                    iErrNo = 220
                Else
                    iErrNo = 230
                    fkt_getServiceStatus = "Status unkown"
                    iErrNo = 240
                End If
                iErrNo = 250
                oServCollection = Nothing
                iErrNo = 260
            Else
                iErrNo = 270
                fkt_getServiceStatus = sHosts & " not available"
                iErrNo = 280
            End If

            iErrNo = 290
            Return fkt_getServiceStatus
        Catch ex As Exception
            iErrNo = 310
            dy_sErrorMessage = vbNewLine & " - sHosts: " & sHosts & " - sIP: " & sIP & " - sMoreInfos: " & sMoreInfos
            dy_sErrorMessage = dy_sErrorMessage & vbNewLine & " - Line: " & Err.Erl
            dy_sErrorMessage = dy_sErrorMessage & vbNewLine & " - Number:" & Err.Number
            dy_sErrorMessage = dy_sErrorMessage & vbNewLine & " - Source:" & Err.Source
            dy_sErrorMessage = dy_sErrorMessage & vbNewLine & " - Description:" & Err.Description
            iErrNo = 320
            clsLog.Eventlog("YZebra.mod_multiThread.fkt_getServiceStatus", dy_sErrorMessage & vbNewLine & ex.ToString, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
            ' The exception's description is returned in place of a status, so callers get text in
            ' every case and must compare strings to tell failures apart.
            fkt_getServiceStatus = Err.Description
            iErrNo = 330
            Exit Function
        End Try
Ende:
    End Function

    ''' <summary>
    ''' Returns False when cmdArgs is Nothing, True after all switches have been read, and False
    ''' after logging an exception. Element 0 is never read, because the loop starts at 1, and an
    ''' array with one element sets nothing.
    ''' </summary>
    Friend Function ProcessCommandArgs(ByVal cmdArgs() As String) As Boolean
        Dim iErrNo As Integer = 10

        iErrNo = 20
        If IsNothing(cmdArgs) = True Then iErrNo = 30 : Return False
        iErrNo = 50
        Try
            iErrNo = 60
            For i As Integer = 1 To UBound(cmdArgs)
                iErrNo = 70
                Dim bProcessEventArg As Boolean = True
                ' Each test compares a trimmed, upper-cased prefix, so switches match in any case
                ' and longer words match too: /debugmode sets gl_bCommandDebug. Unknown arguments
                ' are ignored, and a repeated switch overwrites the earlier value.
                If Mid(Trim(cmdArgs(i).ToUpper), 1, 6) = "/DEBUG" Then
                    gl_bCommandDebug = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 8) = "/RESTART" Then
                    gl_bCommandRestart = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 13) = "/PATHEXENAME:" Then
                    ' The value keeps its own case and starts right after the 13-character prefix,
                    ' so /PathExeName:C:\x.exe gives C:\x.exe.
                    gl_sCommandPathExeName = Trim(Mid(cmdArgs(i), 14))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 10) = "/USERNAME:" Then
                    gl_sCommandUsername = Trim(Mid(cmdArgs(i), 11))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 10) = "/PASSWORT:" Then
                    gl_sCommandPasswort = Trim(Mid(cmdArgs(i), 11))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 10) = "/UNINSTALL" Then
                    gl_bCommandUnInstall = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 8) = "/INSTALL" Then
                    gl_bCommandInstall = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 8) = "/STOPSVC" Then
                    gl_bCommandSTOP = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 13) = "/SERVICENAME:" Then
                    gl_sCommandServiceName = Trim(Mid(cmdArgs(i), 14))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 9) = "/STARTSVC" Then
                    gl_bCommandSTARTSVC = True

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 10) = "/REMOTEPC:" Then
                    gl_sCommandRemotePC = Trim(Mid(cmdArgs(i), 11))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 12) = "/CREATEPATH:" Then
                    gl_sCommandCreatePath = Trim(Mid(cmdArgs(i), 13))

                ElseIf Mid(Trim(cmdArgs(i).ToUpper), 1, 20) = "/CREATESYSTEMDESKTOP" Then
                    gl_bCommandCreateSystemDesktop = True
                    iErrNo = 90
                Else
                    iErrNo = 100
                End If

                iErrNo = 110
            Next
            iErrNo = 120
            Return True
        Catch ex As Exception
            dy_sErrorMessage = "Error line: " & Err.Erl
            clsLog.Eventlog("AdvancedReportV2.mod_function.ProcessCommandArgs", dy_sErrorMessage & vbNewLine & ex.ToString, cls_LogEvents.EventPriority.Events0Main, EventLogEntryType.Error, True)
            iErrNo = 150
            Return False
        End Try
    End Function
End Module
