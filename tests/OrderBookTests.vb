Imports TorneTor.RalsaLor
Imports Xunit

''' <summary>
''' The macro calls, made on a TorneTor.OrderBook from CreateObject as a macro makes them.
''' </summary>
Public Class OrderBookTests
    Inherits ServerTest

    ''' <summary>
    ''' The book is created by ProgID and late-bound as Object, so every member call below is
    ''' resolved at run time, as a macro's would be.
    ''' </summary>
    Private ReadOnly book As Object = CreateObject("TorneTor.OrderBook")

    Private Sub LogInWithOrders()
        ' The first getAccounts call brings about the login that LoggedIn waits for.
        LoggedIn(Function() book.SELROBEX_getAccounts())
        book.SELROBEX_ordersEnabled = True
    End Sub

    ''' <summary>
    ''' The orders that the server lists under a filter, seen from a session of its own.
    ''' </summary>
    Private Shared Function ServerOrders(ByVal filter As String) As List(Of XElement)
        ' ServerOrders logs a second session straight into the server, so the check does not go
        ' through the book's session. It subscribes with the filter and takes the orders from one
        ' updateQuery reply.
        Dim session As String = Server.Answer("<loginQuery><name>trader</name><password>secret</password></loginQuery>").<sessionId>.Value
        Server.Answer("<orderSubscribeQuery><sessionId>" & session & "</sessionId><subscriptionId>look</subscriptionId><filter>" & filter & "</filter></orderSubscribeQuery>")
        Return Server.Answer("<updateQuery><sessionId>" & session & "</sessionId></updateQuery>").Descendants("order").ToList()
    End Function

    ''' <summary>
    ''' The server goes away while the connection still counts as up: the next poll is far off.
    ''' </summary>
    Private Sub StopServerBetweenPolls()
        ' A 600000 ms interval keeps the next poll far off, so the following call meets a stopped
        ' server while the connection still counts as up.
        book.SELROBEX_setUpdateInterval(600000)
        Server.Stop()
    End Sub

    <Fact>
    Public Sub OrdersEnabledReadsFalseUntilSetOnAConnection()
        Assert.False(book.SELROBEX_ordersEnabled)
        LogInWithOrders()
        Assert.True(book.SELROBEX_ordersEnabled)
    End Sub

    <Fact>
    Public Sub SubmittedOrderWorksOnTheServerAndARepeatedIdIsNotSentAgain()
        LogInWithOrders()
        ' Side "b" is accepted, and the server listing shows the order stored as Buy.
        Assert.Equal("ACC1.FTSE-DEC.1", book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "b", "2", "4990", "", "Limit", "", "", ""))
        Assert.Equal("T7", book.SELROBEX_submitOrderWithId("T7", "ES-MAR", "ACC2", "Sell", "1", "4600", "", "Limit", "", "", ""))
        ' Resubmitting temporary id T7 returns T7 again, but the server lists T7 only once.
        Assert.Equal("T7", book.SELROBEX_submitOrderWithId("T7", "ES-MAR", "ACC2", "Sell", "1", "4600", "", "Limit", "", "", ""))
        Dim working = ServerOrders("working")
        Assert.Equal({"ACC1.FTSE-DEC.1 Buy 2 4990", "T7 Sell 1 4600"},
                     working.Select(Function(o) o.<tempOrderId>.Value & " " & o.<side>.Value & " " & o.<lots>.Value & " " & o.<price>.Value))
    End Sub

    <Fact>
    Public Sub SubmitOrderRefusals()
        LoggedIn(Function() book.SELROBEX_getAccounts())
        ' Refusals come back as strings: orders not enabled, a side other than Buy/B or Sell/S, an
        ' empty temporary id, and zero lots, where the server's text is prefixed with "Error
        ' submit: message=".
        Assert.Equal("Orders are not enabled", book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Buy", "1", "", "", "Market", "", "", ""))
        book.SELROBEX_ordersEnabled = True
        Assert.Equal("Buy Sell field must be either Buy/B or Sell/S", book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Hold", "1", "", "", "Market", "", "", ""))
        Assert.Equal("The temporary OrderId must not be empty", book.SELROBEX_submitOrderWithId("", "FTSE-DEC", "ACC1", "Buy", "1", "", "", "Market", "", "", ""))
        Assert.Equal("Error submit: message=Lots must be a positive whole number", book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Buy", "0", "", "", "Market", "", "", ""))
        ' No refused submission may leave an order on the server, working or completed.
        Assert.Empty(ServerOrders("working").Concat(ServerOrders("completed")))
    End Sub

    <Fact>
    Public Sub CancelOrderCancelsTheWorkingOrder()
        LogInWithOrders()
        Dim id As String = book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Buy", "2", "4990", "", "Limit", "", "", "")
        ' The cancel returns once submitted, and the order then appears as cancelled among
        ' completed orders.
        Assert.Equal("Cancel request submitted", book.SELROBEX_cancelOrder(id))
        Assert.Equal("cancelled", ServerOrders("completed").Single().<status>.Value)
        ' Cancelling the same id again returns the server's error text prefixed with "Error
        ' Cancel: message=".
        Assert.Equal("Error Cancel: message=No working order " & id & " for order: " & id, book.SELROBEX_cancelOrder(id))
        StopServerBetweenPolls()
        ' With the server gone, the cancel gets no server message and returns "Error Unknown".
        Assert.Equal("Error Unknown", book.SELROBEX_cancelOrder(id))
    End Sub

    <Fact>
    Public Sub AmendOrderChangesLotsAndPrice()
        LogInWithOrders()
        Dim id As String = book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Buy", "2", "4990", "", "Limit", "", "", "")
        ' An empty lots or price leaves that field unchanged. After both amends the order holds
        ' lots 4 from the first and price 4980.5 from the second.
        Assert.Equal("amend requested", book.SELROBEX_amendOrder(id, "4", "", "ACC1", "FTSE-DEC"))
        Assert.Equal("amend requested", book.SELROBEX_amendOrder(id, "", "4980.5", "ACC1", "FTSE-DEC"))
        Dim order = ServerOrders("working").Single()
        Assert.Equal("4 4980.5", order.<lots>.Value & " " & order.<price>.Value)
        ' When both lots and price are empty, "No change requested" is returned.
        Assert.Equal("No change requested", book.SELROBEX_amendOrder(id, "", "", "ACC1", "FTSE-DEC"))
        StopServerBetweenPolls()
        Assert.Equal("Error Unknown", book.SELROBEX_amendOrder(id, "3", "", "ACC1", "FTSE-DEC"))
    End Sub

    <Fact>
    Public Sub GetAccountsListsTheUsersAccounts()
        Assert.Equal({"ACC1", "ACC2"}, LoggedIn(Function() book.SELROBEX_getAccounts()))
    End Sub

    <Fact>
    Public Sub GetOrderTypesByExchangeOrTradableOnly()
        ' The key "market" yields the single entry "No Order Types Found" and leaves the
        ' connection down.
        Assert.Equal({"No Order Types Found"}, book.SELROBEX_getOrderTypes("market", "LIFFE"))
        Assert.False(RalsaLorInterface.isConnected)
        ' An "exchange" lookup logs in and lists Market and Limit for LIFFE. A "tradableId" lookup
        ' on ES-MAR lists only Limit.
        Assert.Equal({"Market", "Limit"}, LoggedIn(Function() book.SELROBEX_getOrderTypes("exchange", "LIFFE")))
        Assert.Equal({"Limit"}, book.SELROBEX_getOrderTypes("tradableId", "ES-MAR"))
    End Sub

    <Fact>
    Public Sub GetOrderFillsGivesTheReportForAnOrderOrAnAccount()
        LogInWithOrders()
        book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Buy", "2", "", "", "Market", "", "", "")
        book.SELROBEX_submitOrder("FTSE-DEC", "ACC1", "Sell", "1", "", "", "Market", "", "", "")
        ' Fills can be filtered by order id, here ORD2, the second market order.
        Dim byOrder = XDocument.Parse(book.SELROBEX_getOrderFills("", "", "ORD2")).Descendants("fillData")
        ' Single() on fillId asserts there is exactly one fill; the other fields are read from
        ' that same element.
        Assert.Equal("FILL2 ORD2 Sell 1 5000", String.Join(" ", byOrder.Single().<fillId>.Value, byOrder.<orderId>.Value, byOrder.<side>.Value, byOrder.<lots>.Value, byOrder.<price>.Value))
        ' Filtering by account and tradable instead returns both fills.
        Assert.Equal(2, XDocument.Parse(book.SELROBEX_getOrderFills("ACC1", "FTSE-DEC", "")).Descendants("fillData").Count())
    End Sub

    <Fact>
    Public Sub DataStringsAreTheServersFieldNames()
        ' The price, position and order field lists are the server's own names, fetched after
        ' login.
        Assert.Equal({"bid", "ask", "last", "volume"}, LoggedIn(Function() book.SELROBEX_getPriceDataStrings()))
        Assert.Equal({"net", "bought", "sold"}, book.SELROBEX_getPositionDataStrings())
        Assert.Equal({"orderId", "tempOrderId", "tradableId", "traderAccount", "side", "lots", "price", "orderType", "status", "fillPrice"}, book.SELROBEX_getOrderDataStrings())
    End Sub

    <Fact>
    Public Sub SetUpdateIntervalTakesAtLeast100Ms()
        ' 250 ms is accepted and returned. 50 is below the 100 ms floor, so 250 stays in force and
        ' is returned again.
        Assert.Equal(250, LoggedIn(Function() book.SELROBEX_setUpdateInterval(250)))
        Assert.Equal(250, book.SELROBEX_setUpdateInterval(50))
        ' The interval is reset to 500 ms at the end of the test.
        book.SELROBEX_setUpdateInterval(500)
    End Sub

End Class
