' Stand-in for the RalsaLor server, a trading server that routes orders to exchanges; it is not
' rebuilt here. It answers the XML queries that TorneTor sends to /ralsalorservlet, each reply made
' from a small state kept in memory, which starts from data.xml. Orders fill against the prices
' that the price command sets; nothing is sent to an exchange.
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Public Class Server

    Private Class Session
        Public Accounts As New List(Of String)
        ''' <summary>
        ''' subscriptionId to kind ("price", "position" or "order") and target (a tradable, an
        ''' account or an order filter).
        ''' </summary>
        Public Subscriptions As New Dictionary(Of String, String())
        Public Queue As New List(Of XElement)
    End Class

    Private Shared ReadOnly FillFields As String() = {"fillId", "orderId", "tradableId", "traderAccount", "side", "lots", "price"}

    Private ReadOnly data As XElement
    Private ReadOnly listener As New HttpListener
    Private ReadOnly sessions As New Dictionary(Of String, Session)
    Private ReadOnly prices As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly orders As New List(Of Dictionary(Of String, String))
    Private ReadOnly positions As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly fills As New List(Of Dictionary(Of String, String))

    Public Sub New(ByVal dataFile As String)
        data = XElement.Load(dataFile)
        For Each tradable As XElement In data.<tradable>
            Dim values As New Dictionary(Of String, String)
            For Each attribute As XAttribute In tradable.Attributes()
                values(If(attribute.Name = "id", "tradableId", attribute.Name.LocalName)) = attribute.Value
            Next
            prices(tradable.@id) = values
        Next
    End Sub

    Public Sub Start(ByVal port As Integer)
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Dim serving As New Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Dim reply As String
                If context.Request.Url.AbsolutePath = "/ralsalorservlet" Then
                    reply = Answer(context.Request.QueryString("xmlmessage")).ToString(SaveOptions.DisableFormatting)
                Else
                    context.Response.StatusCode = 404
                    reply = "<html><body>Not found</body></html>"
                End If
                Dim body As Byte() = Encoding.UTF8.GetBytes(reply)
                context.Response.ContentType = "text/xml; charset=utf-8"
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            ' The listener was closed.
        End Try
    End Sub

    ''' <summary>
    ''' The reply to one query; anything refused gives an errorMessageReply.
    ''' </summary>
    Public Function Answer(ByVal xml As String) As XElement
        SyncLock Me
            Try
                Dim query As XElement = XElement.Parse(xml)
                If query.Name = "loginQuery" Then Return Login(query.<name>.Value, query.<password>.Value)
                Dim session As Session = Nothing
                If Not sessions.TryGetValue(query.<sessionId>.Value & "", session) Then Refuse("Unknown session")
                Select Case query.Name.LocalName
                    Case "accountQuery"
                        Return <accountReply><accounts><%= From a In session.Accounts Select <account><%= a %></account> %></accounts></accountReply>
                    Case "orderTypeQuery"
                        Dim exchange As String = If(query.<exchange>.Value, FindTradable(query.<tradableId>.Value)("exchange"))
                        Dim known = data.<exchange>.Where(Function(x) x.@name = exchange)
                        If Not known.Any() Then Refuse("Unknown exchange " & exchange)
                        Return <orderTypeReply><orderTypes><%= known.<orderType> %></orderTypes></orderTypeReply>
                    Case "metaDataQuery"
                        Return <metaDataReply><fields><%= From f In FieldList(query.<filter>.Value)
                                                          Select <field><name><%= f.@name %></name><type><%= f.@type %></type></field> %></fields></metaDataReply>
                    Case "priceSubscribeQuery"
                        Dim tradableId As String = query.<tradableIDs>.Value
                        FindTradable(tradableId)
                        Subscribe(session, query, "price", tradableId)
                        Send(session, query.<subscriptionId>.Value, "priceUpdates", {PriceElement(tradableId)})
                    Case "positionSubscribeQuery"
                        Dim account As String = OwnAccount(session, query.<traderAccount>.Value)
                        Subscribe(session, query, "position", account)
                        Send(session, query.<subscriptionId>.Value, "newPositions",
                             From p In positions.Values Where p("traderAccount") = account Select PositionElement(p))
                    Case "orderSubscribeQuery"
                        Dim filter As String = query.<filter>.Value
                        If filter <> "working" And filter <> "completed" Then Refuse("Unknown filter " & filter)
                        Subscribe(session, query, "order", filter)
                        Send(session, query.<subscriptionId>.Value, "newOrders",
                             From o In orders Where session.Accounts.Contains(o("traderAccount")) And ListOf(o) = filter Select OrderElement(o))
                    Case "unsubscribeQuery", "orderUnsubscribeQuery"
                        If Not session.Subscriptions.Remove(query.<subscriptionId>.Value) Then Refuse("Unknown subscription " & query.<subscriptionId>.Value)
                    Case "updateQuery"
                        Dim reply = <updateReply><update><%= session.Queue %></update></updateReply>
                        session.Queue.Clear()
                        Return reply
                    Case "orderEntryQuery"
                        EnterOrder(session, query)
                    Case "orderCancelQuery"
                        Dim order = WorkingOrder(session, query)
                        order("status") = "cancelled"
                        Complete(order)
                    Case "orderAmendQuery"
                        Dim order = WorkingOrder(session, query)
                        If query.<lots>.Any() Then order("lots") = Lots(query.<lots>.Value)
                        If query.<price>.Any() Then order("price") = Number(query.<price>.Value)
                        QueueOrder(order, "working", "changedOrders")
                        Match(order)
                    Case "fillReportQuery"
                        Dim orderId As String = query.<orderId>.Value
                        Dim account As String = If(orderId Is Nothing, OwnAccount(session, query.<traderAccount>.Value), Nothing)
                        Dim tradableId As String = query.<tradableId>.Value
                        Return <fillReportReply><fillReport><%=
                            From f In fills
                            Where session.Accounts.Contains(f("traderAccount")) And
                                  If(orderId Is Nothing, f("traderAccount") = account And (tradableId Is Nothing OrElse f("tradableId") = tradableId), f("orderId") = orderId)
                            Select Record("fillData", f, FillFields) %></fillReport></fillReportReply>
                    Case Else
                        Refuse("Unknown query " & query.Name.LocalName)
                End Select
                Return New XElement(query.Name.LocalName.Replace("Query", "Reply"), "true")
            Catch ex As Exception
                Return <errorMessageReply><message><%= ex.Message %></message></errorMessageReply>
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' A typed command: "price &lt;tradable&gt; &lt;field&gt;=&lt;value&gt; ..." moves a price.
    ''' Gives the text to show.
    ''' </summary>
    Public Function Command(ByVal line As String) As String
        Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length < 3 OrElse words(0) <> "price" Then Return "usage: price <tradable> <field>=<value> ..."
        SyncLock Me
            Try
                Dim values = FindTradable(words(1))
                Dim known = FieldList("PriceData").Select(Function(f) f.@name)
                For Each pair As String In words.Skip(2)
                    Dim parts As String() = pair.Split("="c)
                    If parts.Length <> 2 OrElse Not known.Contains(parts(0)) Then Return "not a price field: " & pair
                    values(parts(0)) = parts(1)
                Next
                Queue("price", words(1), Nothing, "priceUpdates", PriceElement(words(1)))
                For Each order In orders.Where(Function(o) o("tradableId") = words(1) And o("status") = "working").ToList()
                    Match(order)
                Next
                Return PriceElement(words(1)).ToString(SaveOptions.DisableFormatting)
            Catch ex As Exception
                Return ex.Message
            End Try
        End SyncLock
    End Function

    Private Function Login(ByVal name As String, ByVal password As String) As XElement
        Dim user = data.<user>.FirstOrDefault(Function(u) u.@name = name And u.@password = password)
        If user Is Nothing Then
            Return <loginReply><errorCode>1</errorCode><message>Unknown user or wrong password</message></loginReply>
        End If
        Dim session As New Session
        session.Accounts.AddRange(user.<account>.Select(Function(a) a.Value))
        Dim id As String = Guid.NewGuid().ToString("N")
        sessions(id) = session
        Return <loginReply><sessionId><%= id %></sessionId></loginReply>
    End Function

    Private Sub EnterOrder(ByVal session As Session, ByVal query As XElement)
        Dim order As New Dictionary(Of String, String)
        order("tradableId") = query.<tradableId>.Value
        Dim tradable = FindTradable(order("tradableId"))
        order("traderAccount") = OwnAccount(session, query.<traderAccount>.Value)
        order("side") = query.<side>.Value
        If order("side") <> "Buy" And order("side") <> "Sell" Then Refuse("Side must be Buy or Sell")
        order("lots") = Lots(query.<lots>.Value)
        order("orderType") = query.<orderType>.Value
        If Not data.<exchange>.Where(Function(x) x.@name = tradable("exchange")).<orderType>.Any(Function(t) t.Value = order("orderType")) Then
            Refuse("Order type " & order("orderType") & " is not taken by " & tradable("exchange"))
        End If
        If order("orderType") <> "Market" Then order("price") = Number(query.<price>.Value)
        order("orderId") = "ORD" & (orders.Count + 1)
        order("tempOrderId") = query.<tempOrderId>.Value
        order("status") = "working"
        orders.Add(order)
        QueueOrder(order, "working", "newOrders")
        If order("orderType") = "Market" Then
            Fill(order, tradable(If(order("side") = "Buy", "ask", "bid")))
        Else
            Match(order)
        End If
    End Sub

    ''' <summary>
    ''' A working limit order fills at its price once the ask is at or below it (Buy) or the bid
    ''' at or above it (Sell).
    ''' </summary>
    Private Sub Match(ByVal order As Dictionary(Of String, String))
        Dim tradable = FindTradable(order("tradableId"))
        Dim limit As Double = Value(order("price"))
        If order("side") = "Buy" And Value(tradable("ask")) <= limit Or
           order("side") = "Sell" And Value(tradable("bid")) >= limit Then
            Fill(order, order("price"))
        End If
    End Sub

    Private Sub Fill(ByVal order As Dictionary(Of String, String), ByVal price As String)
        order("status") = "filled"
        order("fillPrice") = price
        Complete(order)
        Dim fill As New Dictionary(Of String, String)(order)
        fill("fillId") = "FILL" & (fills.Count + 1)
        fill("price") = price
        fills.Add(fill)

        Dim key As String = order("traderAccount") & "|" & order("tradableId")
        Dim list As String = If(positions.ContainsKey(key), "changedPositions", "newPositions")
        If list = "newPositions" Then
            positions(key) = New Dictionary(Of String, String) From {
                {"tradableId", order("tradableId")}, {"traderAccount", order("traderAccount")}, {"bought", "0"}, {"sold", "0"}}
        End If
        Dim position = positions(key)
        Dim side As String = If(order("side") = "Buy", "bought", "sold")
        position(side) = CStr(CInt(position(side)) + CInt(order("lots")))
        position("net") = CStr(CInt(position("bought")) - CInt(position("sold")))
        Queue("position", order("traderAccount"), order("traderAccount"), list, PositionElement(position))
    End Sub

    ''' <summary>
    ''' A filled or cancelled order leaves the working list and joins the completed one.
    ''' </summary>
    Private Sub Complete(ByVal order As Dictionary(Of String, String))
        QueueOrder(order, "working", "removedOrders")
        QueueOrder(order, "completed", "newOrders")
    End Sub

    Private Sub QueueOrder(ByVal order As Dictionary(Of String, String), ByVal filter As String, ByVal list As String)
        Queue("order", filter, order("traderAccount"), list, OrderElement(order))
    End Sub

    ''' <summary>
    ''' Queues the item for each subscription of that kind and target, in every session that may see
    ''' the account (every session when account is Nothing).
    ''' </summary>
    Private Sub Queue(ByVal kind As String, ByVal target As String, ByVal account As String, ByVal list As String, ByVal item As XElement)
        For Each session In sessions.Values.Where(Function(s) account Is Nothing OrElse s.Accounts.Contains(account))
            For Each subscription In session.Subscriptions.Where(Function(s) s.Value(0) = kind And s.Value(1) = target)
                Send(session, subscription.Key, list, {item})
            Next
        Next
    End Sub

    Private Sub Send(ByVal session As Session, ByVal subscriptionId As String, ByVal list As String, ByVal items As IEnumerable(Of XElement))
        If Not items.Any() Then Return
        Dim kind As String = session.Subscriptions(subscriptionId)(0)
        session.Queue.Add(New XElement(kind & "SubscribeUpdate", New XElement("subscriptionId", subscriptionId), New XElement(list, items)))
    End Sub

    Private Sub Subscribe(ByVal session As Session, ByVal query As XElement, ByVal kind As String, ByVal target As String)
        Dim id As String = query.<subscriptionId>.Value
        If String.IsNullOrEmpty(id) Then Refuse("No subscriptionId")
        session.Subscriptions(id) = {kind, target}
    End Sub

    Private Function PriceElement(ByVal tradableId As String) As XElement
        Return Record("price", prices(tradableId), {"tradableId"}.Concat(FieldNames("PriceData")))
    End Function

    Private Function PositionElement(ByVal position As Dictionary(Of String, String)) As XElement
        Return Record("position", position, {"tradableId", "traderAccount"}.Concat(FieldNames("PositionData")))
    End Function

    Private Function OrderElement(ByVal order As Dictionary(Of String, String)) As XElement
        Return Record("order", order, {"orderId", "tempOrderId"}.Concat(FieldNames("OrderData")).Distinct())
    End Function

    ''' <summary>
    ''' An element holding the named values in the order given; a name without a value is left out.
    ''' </summary>
    Private Shared Function Record(ByVal name As String, ByVal values As Dictionary(Of String, String), ByVal names As IEnumerable(Of String)) As XElement
        Return New XElement(name, From n In names Where values.ContainsKey(n) AndAlso values(n) <> "" Select New XElement(n, values(n)))
    End Function

    Private Function FieldList(ByVal list As String) As IEnumerable(Of XElement)
        Dim fields = data.<fields>.Where(Function(f) f.@list = list)
        If Not fields.Any() Then Refuse("Unknown data list " & list)
        Return fields.<field>
    End Function

    Private Function FieldNames(ByVal list As String) As IEnumerable(Of String)
        Return FieldList(list).Select(Function(f) f.@name)
    End Function

    Private Function FindTradable(ByVal tradableId As String) As Dictionary(Of String, String)
        If tradableId Is Nothing OrElse Not prices.ContainsKey(tradableId) Then Refuse("Unknown tradable " & tradableId)
        Return prices(tradableId)
    End Function

    Private Shared Function OwnAccount(ByVal session As Session, ByVal account As String) As String
        If Not session.Accounts.Contains(account) Then Refuse("Unknown account " & account)
        Return account
    End Function

    Private Function WorkingOrder(ByVal session As Session, ByVal query As XElement) As Dictionary(Of String, String)
        Dim order = orders.FirstOrDefault(Function(o) o("status") = "working" And session.Accounts.Contains(o("traderAccount")) And
                                              (o("orderId") = query.<orderId>.Value Or o("tempOrderId") = query.<tempOrderId>.Value))
        If order Is Nothing Then Refuse("No working order " & If(query.<orderId>.Value, query.<tempOrderId>.Value))
        Return order
    End Function

    Private Shared Function ListOf(ByVal order As Dictionary(Of String, String)) As String
        Return If(order("status") = "working", "working", "completed")
    End Function

    Private Shared Function Lots(ByVal text As String) As String
        Dim value As Integer
        If Not Integer.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, value) OrElse value <= 0 Then
            Refuse("Lots must be a positive whole number")
        End If
        Return CStr(value)
    End Function

    Private Shared Function Number(ByVal text As String) As String
        Dim price As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, price) Then Refuse("Not a price: " & text)
        Return price.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Value(ByVal text As String) As Double
        Return Double.Parse(Number(text), CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub Refuse(ByVal message As String)
        Throw New InvalidOperationException(message)
    End Sub

End Class
