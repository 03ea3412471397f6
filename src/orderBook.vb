' Exposes an order-entry object to COM that builds XML query strings for submitting, cancelling
' and amending orders and for fill reports, sends them through sendQuery and turns the reply
' document into a result string. Most public methods first call RalsaLorConnected, which creates
' the RalsaLorInterface object on first use and calls LoginPrompt while not connected, so a first
' call may wait on a login. Submit, cancel and amend also require ordersEnabled, which can only be
' set through SELROBEX_ordersEnabled once connected. Generated order IDs come from a per-instance
' counter, and lastId holds the last accepted ID so that resubmitting it sends nothing. Failures
' are reported as strings in the return value rather than raised to the caller.
Imports System
Imports Microsoft.VisualBasic
Imports TorneTor.RalsaLor.RalsaLorInterface

<ComClass(OrderBook.ClassId, OrderBook.InterfaceId, OrderBook.EventsId)> _
Public Class OrderBook

    ''' <summary>
    ''' These three GUIDs are handed to the ComClass attribute as the class, interface and events
    ''' identifiers that COM clients bind to, so changing any of them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "3033364E-6062-4E91-BE77-A4B1F5D6935C"
    Public Const InterfaceId As String = "8AB91F53-1FC9-44FB-8A3D-DA1BD6D6CE05"
    Public Const EventsId As String = "8E7D11AF-7079-4154-9864-00D63BE0FBBA"

    ' global variable used for this instance
    Private RalsaLorConnection As RalsaLorInterface = Nothing

    ''' <summary>
    ''' Incremented before each ID is built in SELROBEX_submitOrder, so the first generated ID of a
    ''' new instance ends in ".1".
    ''' </summary>
    Private orderIdCount As Long = 0
    ''' <summary>
    ''' Set only after the server accepts a submit, so a rejected or failed submit can be retried
    ''' with the same temporary ID and will be sent again.
    ''' </summary>
    Private lastId As String = ""


    ''' <summary>
    ''' Returns True only when isConnected holds after the optional login prompt, creating the
    ''' connection object lazily on the first call that needs it.
    ''' </summary>
    Private Function RalsaLorConnected() As Boolean
        ' Errors here do not reach the caller; if construction fails the field stays Nothing and
        ' the message box branch runs instead.
        On Error Resume Next
        RalsaLorConnected = False

        If RalsaLorConnection Is Nothing Then
            RalsaLorConnection = New RalsaLorInterface
        End If
        If Not RalsaLorConnection Is Nothing Then
            ' Prompts only when not already connected; isConnected is read again afterwards, so a
            ' cancelled or failed login yields False.
            If Not isConnected Then
                LoginPrompt()
            End If
            If isConnected Then
                RalsaLorConnected = True
            End If
        Else
            MsgBox("Error creating RalsaLorInterface...")
        End If
    End Function

    Public Property SELROBEX_ordersEnabled() As Boolean
        Set(ByVal Value As Boolean)
            ' Setting requires a connection and may trigger the login prompt; when not connected
            ' the new value is silently dropped.
            If RalsaLorConnected() Then
                ordersEnabled = Value
            End If
        End Set
        Get
            ' Reading never prompts for a login: before any connection object exists it reports
            ' False whatever ordersEnabled holds.
            If Not RalsaLorConnection Is Nothing Then
                SELROBEX_ordersEnabled = ordersEnabled
            Else
                SELROBEX_ordersEnabled = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the temporary ID as account.tradable.counter, e.g. account "ACC1" and tradable "XYZ"
    ''' on the third call give "ACC1.XYZ.3", then delegates everything else to
    ''' SELROBEX_submitOrderWithId.
    ''' </summary>
    Function SELROBEX_submitOrder(ByVal tradable As String, ByVal account As String, ByVal BuySell As String, ByVal Quantity As String, ByVal Price As String, ByVal Price2 As String, ByVal OrderType As String, ByVal OpenClose As String, ByVal Active As String, ByVal reference As String, Optional ByVal GTD As String = "", Optional ByVal customerAccount As String = "") As String
        orderIdCount = orderIdCount + 1
        Dim tempId As String = account & "." & tradable & "." & orderIdCount
        SELROBEX_submitOrder = SELROBEX_submitOrderWithId(tempId, tradable, account, BuySell, Quantity, Price, Price2, OrderType, OpenClose, Active, reference, GTD, customerAccount)
    End Function

    ''' <summary>
    ''' Returns the temporary ID on success or when that ID was the last one accepted, otherwise a
    ''' text describing why nothing was sent or why the server refused it; every outcome, including
    ''' exceptions, is logged when a connection object exists.
    ''' </summary>
    Function SELROBEX_submitOrderWithId(ByVal tempId As String, ByVal tradable As String, ByVal account As String, ByVal BuySell As String, ByVal Quantity As String, ByVal Price As String, ByVal Price2 As String, ByVal OrderType As String, ByVal OpenClose As String, ByVal Active As String, ByVal reference As String, Optional ByVal GTD As String = "", Optional ByVal customerAccount As String = "") As String

        Try
            ' Default result, kept if an exception is thrown before another result is assigned.
            SELROBEX_submitOrderWithId = "Error Submitting Order"
            ' what we need is tradable, account, BuySell, Quantity, Price, Price2, OrderType, OpenClose, Active, GTD, reference
            If RalsaLorConnected() Then
                If ordersEnabled Then
                    If tempId <> "" Then
                        ' we return the tempOrderId as the orderId for connection
                        Dim bs As String = checkBuySell(BuySell)
                        ' An empty result from checkBuySell means the side was not recognised, so
                        ' no query is built.
                        If bs <> "" Then

                            'Only send id once (until we know it worked)
                            If tempId <> lastId Then

                                ' Mandatory elements come first in a fixed order; every
                                ' caller-supplied value passes through xmlText so characters such
                                ' as & or < cannot break the XML.
                                Dim orderQuery As String = "<orderEntryQuery><sessionId>" & sessionId & "</sessionId><tradableId>" & xmlText(tradable) & _
                                "</tradableId><traderAccount>" & xmlText(account) & "</traderAccount><tempOrderId>" & xmlText(tempId) & _
                                "</tempOrderId><side>" & xmlText(bs) & "</side><lots>" & xmlText(Quantity) & "</lots><orderType>" & xmlText(OrderType) & "</orderType>"

                                ' Each optional element is added only when its argument is
                                ' non-empty, e.g. an empty Price omits the price element entirely
                                ' rather than sending an empty one.
                                If OpenClose <> "" Then
                                    orderQuery = orderQuery & "<open>" & xmlText(OpenClose) & "</open>"
                                End If
                                If Active <> "" Then
                                    orderQuery = orderQuery & "<active>" & xmlText(Active) & "</active>"
                                End If
                                If reference <> "" Then
                                    orderQuery = orderQuery & "<reference>" & xmlText(reference) & "</reference>"
                                End If
                                If Price <> "" Then
                                    orderQuery = orderQuery & "<price>" & xmlText(Price) & "</price>"
                                End If
                                If Price2 <> "" Then
                                    orderQuery = orderQuery & "<price2>" & xmlText(Price2) & "</price2>"
                                End If
                                If GTD <> "" Then
                                    orderQuery = orderQuery & "<goodTillDate>" & xmlText(GTD) & "</goodTillDate>"
                                End If
                                If customerAccount <> "" Then
                                    ' The customer account travels as a named brokerDesk field
                                    ' rather than as its own element.
                                    orderQuery = orderQuery & "<brokerDesk><brokerDeskField><name>Cust Acct</name><value>" & xmlText(customerAccount) & "</value></brokerDeskField></brokerDesk>"
                                End If

                                orderQuery = orderQuery & "</orderEntryQuery>"

                                Dim replyDoc As New Xml.XmlDocument
                                Dim worked As Boolean = sendQuery(orderQuery, replyDoc)
                                ' Success needs both a root element named orderEntryReply and the
                                ' text "true" as the document's first child; anything else falls
                                ' to the error branches.
                                If replyDoc.DocumentElement.Name = "orderEntryReply" And replyDoc.FirstChild.InnerText = "true" Then
                                    SELROBEX_submitOrderWithId = tempId
                                    ' Remembering the accepted ID makes a repeated call with the
                                    ' same ID return it without sending a second order.
                                    lastId = tempId
                                    Exit Function
                                ElseIf replyDoc.DocumentElement.Name = "errorMessageReply" Then
                                    ' The server's message element, when present, is copied into
                                    ' the result so the caller sees the reason for rejection.
                                    Dim msg As Xml.XmlNode = replyDoc.FirstChild.SelectSingleNode("message")
                                    If Not msg Is Nothing Then
                                        SELROBEX_submitOrderWithId = "Error submit: message=" & msg.InnerText
                                    Else
                                        SELROBEX_submitOrderWithId = "Error Unknown"
                                    End If
                                Else
                                    SELROBEX_submitOrderWithId = "Error Unknown"
                                End If
                            Else
                                ' return Id as normal
                                SELROBEX_submitOrderWithId = tempId
                            End If
                        Else
                            SELROBEX_submitOrderWithId = "Buy Sell field must be either Buy/B or Sell/S"
                        End If
                    Else
                        SELROBEX_submitOrderWithId = "The temporary OrderId must not be empty"
                    End If
                Else
                    SELROBEX_submitOrderWithId = "Orders are not enabled"
                End If
            Else
                SELROBEX_submitOrderWithId = "RalsaLor is not running"
            End If
        Catch ex As Exception
            ' The exception text is prefixed to the current result, e.g. "Exception
            ' message:,<text>, Error Submitting Order" when the error came before any other result
            ' was set.
            SELROBEX_submitOrderWithId = "Exception message:," & ex.Message & ", " & SELROBEX_submitOrderWithId
        End Try

        ' Logging is skipped when no connection object was ever created, since logString is used
        ' only once one exists.
        If Not RalsaLorConnection Is Nothing Then
            logString("SELROBEX_submitOrderWithId, " & SELROBEX_submitOrderWithId)
        End If

    End Function

    ''' <summary>
    ''' Returns "Cancel request submitted" once the server accepts the request; acceptance of the
    ''' request does not by itself say the order was cancelled.
    ''' </summary>
    Function SELROBEX_cancelOrder(ByVal orderID As String) As String
        On Error Resume Next
        SELROBEX_cancelOrder = "Error"
        If RalsaLorConnected() Then
            If ordersEnabled Then
                ' The same ID is sent as both orderId and tempOrderId, so callers can cancel with
                ' the temporary ID returned by the submit methods.
                Dim cancelQuery As String = "<orderCancelQuery><sessionId>" & sessionId & "</sessionId><orderId>" & xmlText(orderID) & _
                "</orderId><tempOrderId>" & xmlText(orderID) & "</tempOrderId></orderCancelQuery>"
                Dim replyDoc As New Xml.XmlDocument
                Dim worked As Boolean = sendQuery(cancelQuery, replyDoc)
                ' Success needs sendQuery to report True as well as an orderCancelReply root whose
                ' first child reads "true".
                If worked AndAlso (replyDoc.DocumentElement.Name = "orderCancelReply" And replyDoc.FirstChild.InnerText = "true") Then
                    SELROBEX_cancelOrder = "Cancel request submitted"
                ElseIf replyDoc.DocumentElement.Name = "errorMessageReply" Then
                    Dim msg As Xml.XmlNode = replyDoc.FirstChild.SelectSingleNode("message")
                    If Not msg Is Nothing Then
                        SELROBEX_cancelOrder = "Error Cancel: message=" & msg.InnerText & " for order: " & orderID
                    Else
                        SELROBEX_cancelOrder = "Error Unknown"
                    End If
                Else
                    SELROBEX_cancelOrder = "Error Unknown"
                End If
            Else
                SELROBEX_cancelOrder = "Orders are not enabled"
            End If

        Else
            SELROBEX_cancelOrder = "RalsaLor is not running"
        End If

        If Not RalsaLorConnection Is Nothing Then
            logString("SELROBEX_cancelOrder, orderID=," & orderID & ", result=," & SELROBEX_cancelOrder)
        End If

    End Function

    ''' <summary>
    ''' Sends one amend carrying whichever of quantity and price are non-empty; when both are empty
    ''' no query is sent and "No change requested" is returned.
    ''' </summary>
    Function SELROBEX_amendOrder(ByVal orderID As String, ByVal q As String, ByVal price As String, ByVal account As String, ByVal tradable As String) As String
        On Error Resume Next
        SELROBEX_amendOrder = "Error"
        If RalsaLorConnected() Then
            If ordersEnabled Then
                ' do both in a single amend since we have values
                If q <> "" Or price <> "" Then
                    ' As in cancel, the given ID is used for both orderId and tempOrderId, and
                    ' tradable and account identify the order alongside it.
                    Dim orderQuery As String = "<orderAmendQuery><sessionId>" & sessionId & "</sessionId><orderId>" & xmlText(orderID) & _
                    "</orderId><tempOrderId>" & xmlText(orderID) & "</tempOrderId><tradableId>" & xmlText(tradable) & _
                    "</tradableId><traderAccount>" & xmlText(account) & "</traderAccount>"
                    Dim bodyX As String
                    If q <> "" Then
                        bodyX = "<lots>" & xmlText(q) & "</lots>"
                    Else
                        bodyX = ""
                    End If
                    If price <> "" Then
                        bodyX = bodyX & "<price>" & xmlText(price) & "</price>"
                    End If
                    ' The closing tag is appended to the body here, so the body must be built
                    ' before being joined to the header.
                    bodyX = bodyX & "</orderAmendQuery>"
                    orderQuery = orderQuery & bodyX
                    Dim replyDoc As New Xml.XmlDocument
                    Dim worked As Boolean = sendQuery(orderQuery, replyDoc)
                    ' A reply that is neither a successful orderAmendReply nor an
                    ' errorMessageReply matches no branch, so the result stays "Error".
                    If worked AndAlso (replyDoc.DocumentElement.Name = "orderAmendReply" And replyDoc.FirstChild.InnerText = "true") Then
                        SELROBEX_amendOrder = "amend requested"
                    ElseIf replyDoc.DocumentElement.Name = "errorMessageReply" Then
                        Dim msg As Xml.XmlNode = replyDoc.FirstChild.SelectSingleNode("message")
                        If Not msg Is Nothing Then
                            SELROBEX_amendOrder = "Error Amend: message=" & msg.InnerText & " for order: " & orderID
                        Else
                            SELROBEX_amendOrder = "Error Unknown"
                        End If
                    End If
                Else
                    SELROBEX_amendOrder = "No change requested"
                End If
            Else
                SELROBEX_amendOrder = "Orders are not enabled"
            End If

        Else
            SELROBEX_amendOrder = "RalsaLor is not running"
        End If

        If Not RalsaLorConnection Is Nothing Then
            logString("SELROBEX_amendOrder, orderID=," & orderID & ", q=," & q & ", price=," & price & ", account=," & account & ", tradable=," & tradable & ", result=," & SELROBEX_amendOrder)
        End If

    End Function


    ''' <summary>
    ''' When not connected the placeholder below is returned; a connected call that yields Nothing
    ''' or an empty list gets a different message, so callers can tell the two apart.
    ''' </summary>
    Function SELROBEX_getAccounts() As String()
        On Error Resume Next

        SELROBEX_getAccounts = New String() {"No Accounts Found"}

        If RalsaLorConnected() Then
            Dim acctList As String() = RalsaLorConnection.getAccounts()
            If acctList Is Nothing OrElse acctList.Length <= 0 Then
                SELROBEX_getAccounts = New String() {"OrderBook:getAccounts() - Error retrieving Accounts"}
            Else
                SELROBEX_getAccounts = acctList
            End If
        End If

    End Function

    ''' <summary>
    ''' Only the type values "exchange" and "tradableId" are forwarded; any other type returns the
    ''' placeholder without connecting or prompting.
    ''' </summary>
    Function SELROBEX_getOrderTypes(ByVal type As String, ByVal value As String) As String()
        On Error Resume Next


        SELROBEX_getOrderTypes = New String() {"No Order Types Found"}

        If type = "exchange" Or type = "tradableId" Then
            If RalsaLorConnected() Then
                SELROBEX_getOrderTypes = RalsaLorConnection.getOrderTypes(type, value)
            End If
        End If
    End Function

    Function SELROBEX_getOrderFills(ByVal account As String, ByVal tradableId As String, ByVal orderID As String) As String
        SELROBEX_getOrderFills = ""
        Try
            Dim rq As String = "<fillReportQuery><sessionId>" & sessionId & "</sessionId>"
            ' A non-empty orderID takes priority, and account and tradableId are then ignored.
            ' This query is sent without calling RalsaLorConnected, so it never prompts for a
            ' login.
            If orderID <> "" Then
                rq = rq & "<orderId>" & xmlText(orderID) & "</orderId>"
            Else
                rq = rq & "<traderAccount>" & xmlText(account) & "</traderAccount>"
                If tradableId <> "" Then
                    rq = rq & "<tradableId>" & xmlText(tradableId) & "</tradableId>"
                End If
            End If
            rq = rq & "</fillReportQuery>"
            ' The reply is written out as XML text and returned whole, leaving the caller to parse
            ' the fill report.
            Dim rqDoc As New Xml.XmlDocument
            sendQuery(rq, rqDoc)
            Dim sw As System.IO.TextWriter = New System.IO.StringWriter
            rqDoc.Save(sw)
            SELROBEX_getOrderFills = sw.ToString()

        Catch ex As Exception
            ' Any exception while building, sending or serialising replaces the partial result
            ' with this fixed text.
            SELROBEX_getOrderFills = "Error getting Fill data"
        End Try

    End Function


    ''' <summary>
    ''' The function's own result variable is passed as the array argument, so the placeholder is
    ''' what comes back unless GetMetaDataDescriptions replaces it; the SortedList is created only
    ''' to fill that argument.
    ''' </summary>
    Function SELROBEX_getPriceDataStrings() As String()
        On Error Resume Next
        SELROBEX_getPriceDataStrings = New String() {"error getting priceData strings"}
        If RalsaLorConnected() Then
            Dim c As New System.Collections.SortedList
            RalsaLorConnection.GetMetaDataDescriptions("PriceData", SELROBEX_getPriceDataStrings, c)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as SELROBEX_getPriceDataStrings, using the "PositionData" category.
    ''' </summary>
    Function SELROBEX_getPositionDataStrings() As String()
        On Error Resume Next
        SELROBEX_getPositionDataStrings = New String() {"error getting positionData strings"}
        If RalsaLorConnected() Then
            Dim c As New System.Collections.SortedList
            RalsaLorConnection.GetMetaDataDescriptions("PositionData", SELROBEX_getPositionDataStrings, c)
        End If
    End Function


    ''' <summary>
    ''' Same pattern again for the "OrderData" category, with its own placeholder text.
    ''' </summary>
    Function SELROBEX_getOrderDataStrings() As String()
        On Error Resume Next
        SELROBEX_getOrderDataStrings = New String() {"error getting OrdersData strings"}
        If RalsaLorConnected() Then
            Dim c As New System.Collections.SortedList
            RalsaLorConnection.GetMetaDataDescriptions("OrderData", SELROBEX_getOrderDataStrings, c)
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when not connected, otherwise the value read back from timerInterval after
    ''' assigning it.
    ''' </summary>
    Function SELROBEX_setUpdateInterval(ByVal intervalInMS As Integer) As Integer
        On Error Resume Next
        SELROBEX_setUpdateInterval = 0
        If RalsaLorConnected() Then
            timerInterval = intervalInMS
            SELROBEX_setUpdateInterval = timerInterval
        End If
    End Function

    ''' <summary>
    ''' Replaces the characters &lt;, &gt;, &amp;, quote and apostrophe with XML entities, e.g.
    ''' "A&amp;B" becomes "A&amp;amp;B".
    ''' </summary>
    Private Function xmlText(ByVal value As String) As String
        Return System.Security.SecurityElement.Escape(value)
    End Function

    ''' <summary>
    ''' Accepts the side in any case, e.g. "B" and "buy" both give "Buy" and "S" gives "Sell";
    ''' anything else, including an empty string, gives an empty string, which the caller treats as
    ''' invalid.
    ''' </summary>
    Private Function checkBuySell(ByVal bs As String) As String
        If bs <> "" Then
            Select Case LCase(bs)
                Case "b", "buy"
                    checkBuySell = "Buy"
                Case "s", "sell"
                    checkBuySell = "Sell"
                Case Else
                    checkBuySell = ""
            End Select
        Else
            checkBuySell = ""
        End If
    End Function


End Class
