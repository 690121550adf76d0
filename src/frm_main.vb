' Main window for controlling one Windows service on the local machine, named by gl_sServiceName.
' Load checks whether the current user is an administrator and enables the install and control
' buttons only in that case, while a timer keeps the status label updated. The start, stop, pause
' and continue buttons all go through fkt_SetServiceStatus and show lbl_serviceerror when it
' returns False. Install and uninstall each create their own ClsServiceCheck for the local PC name
' and release it when done.
Imports System.Security.Principal
Imports System.Net.Dns
Imports System.ServiceProcess

Public Class frm_main

    Private gl_bCbx_prglockChanged As Boolean = True
    Private gl_bFormInit As Boolean = True

    ''' <summary>
    ''' Returns True only when the connection succeeds and the chosen ClsServiceCheck action reports
    ''' success. The target machine is always gl_sLocalPCName; sHosts is used only in the error
    ''' text.
    ''' </summary>
    Public Function fkt_SetServiceStatus(ByVal sServiceName As String, _
                                         ByVal sHosts As String, _
                                         ByVal sStatus As ClsServiceCheck.EServiceStatus) As Boolean

30:     Dim sIP As String = gl_sLocalPCName
10:     Dim sServiceStatus As Boolean

        ' Any exception is written to the event log with the host, status and Err details, and the
        ' function then returns False, so callers treat it like a connection failure. The numeric
        ' statement labels give Err.Erl a value to report in that text.
        Try
20:         Dim ObjService As ClsServiceCheck
65:
70:
160:        ObjService = New ClsServiceCheck(sIP)
170:        If ObjService.ConnError = False Then

                'StartService
180:            Select Case sStatus
                    ' There is no Case Else, so a status other than these four leaves
                    ' sServiceStatus at its default of False.
                    Case ClsServiceCheck.EServiceStatus.SStart
                        sServiceStatus = ObjService.StartService(sServiceName)
                    Case ClsServiceCheck.EServiceStatus.SStop
                        sServiceStatus = ObjService.StopService(sServiceName)
                    Case ClsServiceCheck.EServiceStatus.SPause
                        sServiceStatus = ObjService.PauseService(sServiceName)
                    Case ClsServiceCheck.EServiceStatus.SContinuose
                        sServiceStatus = ObjService.ContinueService(sServiceName)
                End Select

                'Destroy Object
250:            ObjService = Nothing
260:
            Else
270:            sServiceStatus = False
280:
            End If

            'Return
290:        Return sServiceStatus

        Catch ex As Exception
310:        dy_sErrorMessage = vbCrLf _
                                & " - sHosts: " _
                                & sHosts _
                                & " - sIP: " & sIP _
                                & " - sStatus: " & sStatus.ToString _
                                & vbCrLf & " - Line: " _
                                & CStr(Err.Erl) _
                                & vbCrLf & " - Number:" _
                                & CStr(Err.Number) _
                                & vbCrLf & " - Source:" _
                                & Err.Source _
                                & vbCrLf & " - Description:" _
                                & Err.Description
320:        clsLog.Eventlog("modMain.fkt_SetServiceStatus", _
                            dy_sErrorMessage & vbCrLf & ex.ToString, _
                            cls_LogEvents.EventPriority.Events0Main, _
                            EventLogEntryType.Error, _
                            True)
325:        Return False
        End Try

    End Function

    Private Sub cmd_installservice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_installservice.Click

        Dim objService As New ClsServiceCheck(gl_sLocalPCName)
        Dim sUsername As String = Nothing
        Dim sPasswort As String = Nothing

        ' Credentials are read from the globals only when the dialog returns OK. Otherwise both
        ' stay Nothing, and the install below still runs with them.
        If frm_username.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sUsername = gl_sFormUsername
            sPasswort = gl_sFormPasswort
        End If

        objService.InstallService(gl_sServiceName, gl_sServiceName, "", sUsername, sPasswort)
        objService = Nothing

    End Sub

    Private Sub tm_service_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tm_service.Tick
        ' The timer is enabled in Load, so this refreshes the status on every tick for as long as
        ' the form is open.
        lbl_StatusService.Text = fkt_getServiceStatus(gl_sServiceName, gl_sLocalPCName, "")
    End Sub

    Private Sub cmd_svcstart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_svcstart.Click
        ' The error label is shown when the call returns False and hidden again by the next
        ' successful action. The stop, pause and continue handlers follow the same pattern.
        lbl_serviceerror.Visible = Not fkt_SetServiceStatus(gl_sServiceName, gl_sLocalPCName, ClsServiceCheck.EServiceStatus.SStart)
    End Sub

    Private Sub cmd_svcstop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
           Handles cmd_svcstop.Click
        lbl_serviceerror.Visible = Not fkt_SetServiceStatus(gl_sServiceName, gl_sLocalPCName, ClsServiceCheck.EServiceStatus.SStop)

    End Sub

    Private Sub cmd_svcpause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_svcpause.Click
        lbl_serviceerror.Visible = Not fkt_SetServiceStatus(gl_sServiceName, gl_sLocalPCName, ClsServiceCheck.EServiceStatus.SPause)

    End Sub

    Private Sub cmd_svccont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_svccont.Click
        lbl_serviceerror.Visible = Not fkt_SetServiceStatus(gl_sServiceName, gl_sLocalPCName, ClsServiceCheck.EServiceStatus.SContinuose)

    End Sub

    Private Sub cmd_showservices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_showservices.Click
        ' Opens the Windows Services console through OpenDocument with no extra argument.
        OpenDocument("services.msc", "")

    End Sub

  
    Private Sub frm_main_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate

    End Sub

    Private Sub frm_main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        tslbl_Service.Text = gl_sServiceName
        lbl_thisPC.Text = gl_sLocalPCName
        tm_service.Enabled = True

        tslbl_Version.Text = gl_sExeVersion

        'Check is Admin
        Dim objIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim objPrincipal As New WindowsPrincipal(objIdentity)
        ' Only members of the built-in Administrators role get the install and service control
        ' buttons, and gl_bAdmin records the result. lbl_Admin is cleared only in this branch, so
        ' for other users it keeps whatever text it already has.
        If objPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then
            lbl_Admin.Text = ""
            gl_bAdmin = True
            cmd_installservice.Enabled = True
            cmd_svcstart.Enabled = True
            cmd_svcstop.Enabled = True
            cmd_svcpause.Enabled = True
            cmd_svccont.Enabled = True

        Else
            gl_bAdmin = False
            cmd_installservice.Enabled = False
            cmd_svcstart.Enabled = False
            cmd_svcstop.Enabled = False
            cmd_svcpause.Enabled = False
            cmd_svccont.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' StopService is called repeatedly until it returns True, so this handler goes no further
    ''' while stopping keeps failing. Only after the stop succeeds does it check that the service is
    ''' installed and then uninstall it.
    ''' </summary>
    Private Sub cmd_uninstallservice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_uninstallservice.Click

        Dim objService As New ClsServiceCheck(gl_sLocalPCName)

        'Stop Service
        Do Until objService.StopService(gl_sServiceName) = True
        Loop

        If objService.ServiceInstalled(gl_sServiceName) = True Then
            objService.UninstallService(gl_sServiceName)
        End If
        objService = Nothing

    End Sub

    Private Sub cmd_exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_exit.Click
        Me.Close()
    End Sub
End Class
