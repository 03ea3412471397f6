Imports System.Globalization
Imports System.Threading
Imports TorneTor.RalsaLor
Imports Xunit

''' <summary>
''' The cell formulas, entered in the Excel stand-in, which drives each RTD server, on a machine
''' whose culture writes numbers with a decimal comma.
''' </summary>
Public Class RtdTests
    Inherits HostTest

    Public Sub New()
        ' Threads created from now on use de-DE. Dispose restores Nothing so later tests get the
        ' system default again.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("de-DE")
    End Sub

    Public Overrides Sub Dispose()
        CultureInfo.DefaultThreadCurrentCulture = Nothing
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub PriceCellFollowsThePriceAndItsLastCellUnsubscribes()
        LoggedIn(Function() excel.Run("rtd A1 SELROBEX.PRICES FTSE-DEC bid"))
        ' Equals against the Double 5000.0 requires a numeric cell, so a text "5000" or a
        ' misparsed decimal would fail.
        Assert.True(Eventually(Function() Equals(Cell(1, 1), 5000.0)))
        Server.Command("price FTSE-DEC bid=4999.5")
        Assert.True(Eventually(Function() Equals(Cell(1, 1), 4999.5)))

        excel.Run("rtd B1 SELROBEX.PRICES ES-MAR bid")
        ' Clearing A1 removes the last FTSE-DEC cell, so the add-in unsubscribes. The server then
        ' rejects a further FTSE-DEC unsubscribe, while ES-MAR, still shown in B1, remains
        ' subscribed.
        excel.Run("clear A1")
        Dim unsubscribe As String = "<unsubscribeQuery><sessionId>" & RalsaLorInterface.sessionId & "</sessionId><subscriptionId>{0}</subscriptionId></unsubscribeQuery>"
        Assert.Equal("errorMessageReply", Server.Answer(String.Format(unsubscribe, "FTSE-DEC")).Name.LocalName)
        Assert.Equal("unsubscribeReply", Server.Answer(String.Format(unsubscribe, "ES-MAR")).Name.LocalName)
    End Sub

    <Fact>
    Public Sub PositionCellFollowsTheAccountsFills()
        LogInWithOrders()
        excel.Run("rtd A1 SELROBEX.POSITIONS FTSE-DEC net ACC1")
        excel.Run("vba SELROBEX_submitOrder FTSE-DEC ACC1 Buy 3 """" """" Market """" """" """"")
        Assert.True(Eventually(Function() Equals(Cell(1, 1), 3)))
        excel.Run("vba SELROBEX_submitOrder FTSE-DEC ACC1 Sell 5 """" """" Market """" """" """"")
        ' Buying 3 and then selling 5 takes the net position from 3 to 3 - 5 = -2.
        Assert.True(Eventually(Function() Equals(Cell(1, 1), -2)))
    End Sub

    <Fact>
    Public Sub OrderCellFollowsTheOrderByEitherId()
        ' A first start whose login is cancelled leaves nothing behind that stops the next one.
        Server.Stop()
        Dim user As New Thread(Sub()
                                   FillLogin(DialogAfterServerRestart(), "", False)
                                   CloseMessage()
                               End Sub)
        user.Start()
        ' With the server stopped and the login cancelled, the ORDERS formula shows #N/A with a
        ' did-not-start note.
        Assert.Equal("A1 = #N/A (SELROBEX.ORDERS did not start)", excel.Run("rtd A1 SELROBEX.ORDERS ORD1 status"))
        user.Join()

        LogInWithOrders()
        Assert.Equal("ACC1.FTSE-DEC.1", excel.Run("vba SELROBEX_submitOrder FTSE-DEC ACC1 Buy 1 4990.5 """" Limit """" """" """""))
        excel.Run("rtd A1 SELROBEX.ORDERS ACC1.FTSE-DEC.1 status")
        ' The same order is referenced by its temporary id and by the server's ORD1, and both
        ' cells must follow it.
        excel.Run("rtd B1 SELROBEX.ORDERS ORD1 status")
        Assert.True(Eventually(Function() excel.Run("sheet").EndsWith(Lines("A1 = working", "B1 = working"))))
        Server.Command("price FTSE-DEC ask=4990")
        ' After the ask moves to 4990, under the 4990.5 limit, both cells show the order as
        ' filled.
        Assert.True(Eventually(Function() excel.Run("sheet").EndsWith(Lines("A1 = filled", "B1 = filled"))))
        excel.Run("rtd C1 SELROBEX.ORDERS ORD1 price")
        ' The price field is read at once as the Double 4990.5.
        Assert.Equal(4990.5, Cell(1, 3))
    End Sub

    <Fact>
    Public Sub FormulaErrorsShowInTheCell()
        LoggedIn(Function() excel.Run("rtd A1 SELROBEX.PRICES FTSE-DEC bid"))
        ' Formula errors appear as cell text: an unknown field, an unknown tradable, a missing
        ' info-type argument, and an unknown account.
        Assert.Equal("B1 = Error: Unrecognized value requested volume2", excel.Run("rtd B1 SELROBEX.PRICES FTSE-DEC volume2"))
        Assert.Equal("C1 = Error: Subscribing to Tradeable: GOLD", excel.Run("rtd C1 SELROBEX.PRICES GOLD bid"))
        Assert.Equal("D1 = Error in Formula! only two parameters are allowed e.g. contract and Info type", excel.Run("rtd D1 SELROBEX.PRICES FTSE-DEC"))
        Assert.Equal("E1 = Error: Account not found: ACC3", excel.Run("rtd E1 SELROBEX.POSITIONS FTSE-DEC net ACC3"))
    End Sub

End Class
