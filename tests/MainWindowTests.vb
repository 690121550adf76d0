Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The main window, created as mod_main creates it and driven through its buttons (under Xvfb).
''' </summary>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so SCM_ROOT and the event log are set
    ''' before fkt_MainRead and the form start.
    ''' </summary>
    Private ReadOnly moTable As New ServiceTable
    Private ReadOnly moForm As frm_main

    Public Sub New()
        fkt_MainRead()
        ' The service name is set before frm_main is created; all tests below expect the window to
        ' act on GuiSvc.
        gl_sServiceName = "GuiSvc"
        moForm = New frm_main
        moForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moForm.Dispose()
    End Sub

    ''' <summary>
    ''' Pumps the window's messages until the condition holds, five seconds at most.
    ''' </summary>
    Private Function WaitFor(ByVal fCondition As Func(Of Boolean)) As Boolean
        Dim dEnd As DateTime = Now.AddSeconds(5)
        ' Application.DoEvents handles the window's pending messages on this thread, so its timers
        ' and handlers run while the test waits; Sleep keeps the loop from spinning.
        Do Until fCondition() OrElse Now > dEnd
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' The condition is checked once more, so one met right at the deadline still counts.
        Return fCondition()
    End Function

    ''' <summary>
    ''' Hands the next modal box that opens (a dialog or a message box) to the action that closes it.
    ''' </summary>
    Private Sub WhenModalOpens(ByVal aClose As Action(Of Form))
        ' A Windows Forms timer ticks on the UI thread whenever messages are pumped, which a modal
        ' box's own loop does, so the tick fires while PerformClick is still blocked inside it.
        Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oModal As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                                    If oModal IsNot Nothing Then
                                        ' The timer is disposed before the action runs, so the
                                        ' action is handed only the first modal box.
                                        oTimer.Dispose()
                                        aClose(oModal)
                                    End If
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub StatusLabel_FollowsService_ForAdministrator()
        Assert.Equal({"", "True"}, {moForm.lbl_Admin.Text, moForm.cmd_svcstart.Enabled.ToString})
        ' Before GuiSvc exists in the table the label is expected to show the unknown text;
        ' WaitFor polls because the form updates it on its own.
        Assert.True(WaitFor(Function() moForm.lbl_StatusService.Text = "Status unkown"))
        For Each asCase() As String In {({"4", "running"}), ({"1", "stopped"}), ({"7", "paused"})}
            ' Each Add rewrites the service's file with the new state number.
            moTable.Add("GuiSvc", CInt(asCase(0)))
            Assert.True(WaitFor(Function() moForm.lbl_StatusService.Text = asCase(1)), asCase(1))
        Next
    End Sub

    <Fact>
    Public Sub ControlButtons_ChangeService_ErrorLabelShowsAfterRefusedRequest()
        moTable.Add("GuiSvc", 1)
        WhenModalOpens(Sub(f) f.Close())
        ' Pause accepts only Running, so on a stopped service the request is refused, a message
        ' box opens and the error label must show.
        moForm.cmd_svcpause.PerformClick()
        Assert.True(moForm.lbl_serviceerror.Visible)
        ' The order matters: each button is pressed in the state it accepts (start from 1, pause
        ' from 4, continue from 7, stop from 4), and each accepted request must hide the error
        ' label again.
        For Each aoCase() As Object In {({moForm.cmd_svcstart, 4}), ({moForm.cmd_svcpause, 7}), ({moForm.cmd_svccont, 4}), ({moForm.cmd_svcstop, 1})}
            CType(aoCase(0), Button).PerformClick()
            Assert.Equal({aoCase(1), False}, {moTable.State("GuiSvc"), moForm.lbl_serviceerror.Visible})
        Next
    End Sub

    <Theory>
    <InlineData(True, ".\svcuser")>
    <InlineData(False, "LocalSystem")>
    Public Sub Install_ThroughCredentialsDialog(ByVal bOK As Boolean, ByVal sAccount As String)
        WhenModalOpens(Sub(f)
                           Dim oDialog As frm_username = CType(f, frm_username)
                           oDialog.txt_Username.Text = ".\svcuser"
                           oDialog.txt_Password.Text = "secret"
                           ' OK is expected to install under the typed account, Cancel still to
                           ' install, under LocalSystem.
                           If bOK Then oDialog.OK.PerformClick() Else oDialog.Cancel.PerformClick()
                       End Sub)
        moForm.cmd_installservice.PerformClick()
        Assert.Equal({"1", "GuiSvc", Path.Combine(ServiceTable.ProgramDir, "GuiSvc.exe"), sAccount}, moTable.Read("GuiSvc"))
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesService()
        moTable.Add("GuiSvc", 4)
        moForm.cmd_uninstallservice.PerformClick()
        Assert.Null(moTable.Read("GuiSvc"))
    End Sub

    <Fact>
    Public Sub WindowsService_RunsServicesConsole()
        ' A services.msc ahead of the stand-in on PATH keeps what the stand-in lists.
        moTable.Add("GuiSvc", 4)
        Dim sBin As String = Path.Combine(moTable.Root, "bin")
        Dim sOut As String = Path.Combine(moTable.Root, "console.txt")
        Directory.CreateDirectory(sBin)
        ' The script placed first on PATH runs the repository's services.msc and writes its
        ' listing to console.txt.
        File.WriteAllText(Path.Combine(sBin, "services.msc"), "#!/bin/sh" & vbLf & """" & Path.Combine(ServiceTable.StubsDir(), "services.msc") & """ > """ & sOut & """" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(sBin, "services.msc")).WaitForExit()
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", sBin & ":" & sPath)
        moForm.cmd_showservices.PerformClick()
        ' PATH is restored right after the click; the output is awaited because the console runs
        ' as its own process.
        Environment.SetEnvironmentVariable("PATH", sPath)
        Assert.True(WaitFor(Function() File.Exists(sOut) AndAlso File.ReadAllText(sOut).Contains("GuiSvc" & vbTab & "Running")))
    End Sub

    <Fact>
    Public Sub Exit_ClosesWindow()
        moForm.cmd_exit.PerformClick()
        ' Exit is expected to dispose the window; Dispose at the end may call Form.Dispose again,
        ' which a form allows.
        Assert.True(moForm.IsDisposed)
    End Sub
End Class
