Imports TorneTor.RalsaLor
Imports Xunit

''' <summary>
''' The toolbar jobs, run from the Excel stand-in as a user types them.
''' </summary>
Public Class ExcelTests
    Inherits HostTest

    <Fact>
    Public Sub StatusLogsInShowingAccountsAndLogsOutHidingThem()
        ' A Status click while disconnected logs in. The toolbar then shows the Connected tooltip,
        ' the accounts with list index 1, and a visible orders button that is still disabled.
        Assert.Equal(Lines("Status: caption Status, visible True, tooltip RalsaLor Automation: Connected, face 59",
                           "FillsReport: caption Fills Report, visible True, tooltip Create a Fills Report, items [ACC1, ACC2], list index 1",
                           "OrdersEnabled: caption Orders Disabled, visible True, tooltip Orders Disabled , face 225"),
                     LoggedIn(Function() excel.Run("click Status")))
        ' A second click logs out: the accounts list is emptied and hidden with index 0, the
        ' orders button is hidden, and the connection closes.
        Assert.Equal(Lines("Status: caption Status, visible True, tooltip RalsaLor Automation: Disconnected, face 276",
                           "FillsReport: caption Fills Report, visible False, tooltip Create a Fills Report, items [], list index 0",
                           "OrdersEnabled: caption Orders Disabled, visible False, tooltip Orders Disabled , face 225"),
                     excel.Run("click Status"))
        Assert.False(RalsaLorInterface.isConnected)
    End Sub

    <Fact>
    Public Sub UnloadingTheAddInAfterAStatusLoginStopsPolling()
        LoggedIn(Function() excel.Run("click Status"))
        ' Quitting unloads the add-in and must close the connection. A new Host can then log in
        ' again with a single Status click.
        excel.Quit()
        Assert.False(RalsaLorInterface.isConnected)
        Dim again As New ExcelStandIn.Host
        again.Run("click Status")
        Assert.True(RalsaLorInterface.isConnected)
        again.Quit()
        Assert.False(RalsaLorInterface.isConnected)
    End Sub

    <Fact>
    Public Sub PickingAnAccountWritesItsFillsSheet()
        LoggedIn(Function() excel.Run("click Status"))
        excel.Run("vba SELROBEX_ordersEnabled True")
        ' Empty VBA string arguments are written as doubled quotes. The market order returns the
        ' temporary id "ACC1.FTSE-DEC.1".
        Assert.Equal("ACC1.FTSE-DEC.1", excel.Run("vba SELROBEX_submitOrder FTSE-DEC ACC1 Buy 2 """" """" Market """" """" """""))
        ' Picking list entry 1 writes a new sheet for ACC1 with a header row and one fill row.
        Assert.Equal(Lines("Fills for ACC1",
                           "A1 = fillId", "B1 = orderId", "C1 = tradableId", "D1 = traderAccount", "E1 = side", "F1 = lots", "G1 = price",
                           "A2 = FILL1", "B2 = ORD1", "C2 = FTSE-DEC", "D2 = ACC1", "E2 = Buy", "F2 = 2", "G2 = 5001"),
                     excel.Run("pick 1"))
        ' ACC2 has no fills, so picking it shows a message, yet the sheet list shows a sheet for
        ' ACC2 was still added.
        Assert.Equal("FillsReport_Click, There are no Fills for Account: ACC2", MessageOf(Sub() excel.Run("pick 2")))
        Assert.Equal(Lines("Sheet1", "Fills for ACC1", "Fills for ACC2"), excel.Run("sheets"))
    End Sub

    <Fact>
    Public Sub OrdersButtonFlipsOrdersEnabled()
        LoggedIn(Function() excel.Run("click Status"))
        ' Each click flips ordersEnabled. The tooltip and face change, but the caption reads
        ' "Orders Disabled" in both states.
        Assert.EndsWith("OrdersEnabled: caption Orders Disabled, visible True, tooltip Orders Enabled, face 264", excel.Run("click OrdersEnabled"))
        Assert.True(RalsaLorInterface.ordersEnabled)
        Assert.EndsWith("OrdersEnabled: caption Orders Disabled, visible True, tooltip Orders Disabled , face 225", excel.Run("click OrdersEnabled"))
        Assert.False(RalsaLorInterface.ordersEnabled)
    End Sub

    <Fact>
    Public Sub LostServerTurnsStatusDisconnectedWithOneMessage()
        LoggedIn(Function() excel.Run("click Status"))
        Server.Stop()
        Assert.StartsWith("Connection to RalsaLor is Down.", CloseMessage())
        ' The toolbar update follows the message asynchronously, hence Eventually.
        Assert.True(Eventually(Function() excel.Run("toolbar").Contains("OrdersEnabled: caption Orders Disabled, visible False")))
        Assert.StartsWith("Status: caption Status, visible True, tooltip RalsaLor Automation: Disconnected, face 276", excel.Run("toolbar"))
        ' No further message box may appear for 1.5 seconds, which shows the loss is reported only
        ' once.
        Dim until As Date = Now.AddSeconds(1.5)
        Assert.Null(WaitFor(Function(f) f.GetType().Name = "MessageBoxForm", Function() Now > until))
    End Sub

    <Fact>
    Public Sub StatusStrTellsTheSession()
        Dim addIn As Object = excel.AddIn
        Common.m_UserCancelled = True
        ' With m_UserCancelled set, StatusStr reports not connected with an empty session id. The
        ' flag is cleared before LoggedIn so the login can proceed.
        Assert.Equal("Not Connected SessionID=", addIn.StatusStr())
        Common.m_UserCancelled = False
        LoggedIn(Function() excel.Run("click Status"))
        Assert.Equal("Connected: SessionID=" & RalsaLorInterface.sessionId, addIn.StatusStr())
    End Sub

End Class
