Imports System.Drawing

''' <summary>
''' The rules of ClsServiceCheck that the service jobs rest on.
''' </summary>
Public Class ServiceCheckTests
    Private ReadOnly moTable As New ServiceTable

    <Fact>
    Public Sub StateTextAndColor_FollowStatusNumber_OthersAreErrors()
        ' "." selects this machine's folder in ServiceController.MachineFolder.
        Dim oCheck As New ClsServiceCheck(".")
        ' Numbers follow ServiceControllerStatus: 4 is Running, 6 PausePending, and -1, outside
        ' the enum, is expected to give "error" in dark red.
        Assert.Equal({"running", "pause pending", "error"}, {oCheck.GetStateText(4), oCheck.GetStateText(6), oCheck.GetStateText(-1)})
        Assert.Equal({Color.Green, Color.LightSalmon, Color.DarkRed}, {oCheck.GetStateColor(4), oCheck.GetStateColor(6), oCheck.GetStateColor(-1)})
    End Sub

    <Fact>
    Public Sub RealServiceName_MapsCaseToRegisteredName()
        moTable.Add("MySvc", 1)
        Dim oCheck As New ClsServiceCheck(".")
        ' The registered name comes back in its own case; an unknown name gives an empty string.
        Assert.Equal({"MySvc", ""}, {oCheck.RealServiceName("mYsVC"), oCheck.RealServiceName("none")})
    End Sub

    <Fact>
    Public Sub ConnError_OnlyForMachineThatCannotBeReached()
        Assert.False(New ClsServiceCheck(Environment.MachineName).ConnError)
        ' "nowhere" has no folder under the root, so MachineFolder throws and ConnError is
        ' expected to be set.
        Assert.True(New ClsServiceCheck("nowhere").ConnError)
    End Sub

    <Fact>
    Public Sub UninstallService_OfMissingOrUnstoppableService_ReturnsFalse_KeepsIt()
        ' A service that is still starting refuses the stop request.
        moTable.Add("StartingSvc", 2)
        Dim oCheck As New ClsServiceCheck(".")
        Assert.False(oCheck.UninstallService("none"))
        ' Stopping from StartPending (2) throws in Change, so UninstallService is expected to
        ' return False and leave the file at state 2.
        Assert.False(oCheck.UninstallService("StartingSvc"))
        Assert.Equal(2, moTable.State("StartingSvc"))
    End Sub
End Class
