Imports Microsoft.Office.core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Xml
Imports TorneTor.RalsaLor

''' <summary>
''' COM-visible RTD server; formulas reach it through the ProgID "SELROBEX.ORDERS". It keeps one
''' Subscription per order ID, which holds that order's topics and last values.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ProgId("SELROBEX.ORDERS")> _
Public Class SELROBEXOrders
    Implements Microsoft.Office.Interop.Excel.IRtdServer

    Private m_xlRTDUpdate As Excel.IRTDUpdateEvent 'callback object
    ''' <summary>
    ''' Maps order ID to Subscription. It is created in ServerStart, so any IRtdServer call before a
    ''' successful start finds it Nothing.
    ''' </summary>
    Private m_colRTDData As SortedList 'data collection for this Server
    Private orderSubscriptionStrings() As String
    ''' <summary>
    ''' Maps field name to Type and is filled by GetMetaDataDescriptions. Incoming text for a field
    ''' found here is converted to that Type; other fields stay strings.
    ''' </summary>
    Private orderTypes As New SortedList
    Private RalsaLorConnection As RalsaLor.RalsaLorInterface = Nothing

    Public Sub New()
    End Sub

    '----------------------------------------------------------------------------
    'ServerStart is called when the first formula is connected.
    'return 1 to indicate success.
    '----------------------------------------------------------------------------
    Public Function ServerStart(ByVal CallbackObject As Excel.IRTDUpdateEvent) As Integer Implements Excel.IRtdServer.ServerStart
        ' Returning 0 tells Excel the start failed. The callback and the collection are only set
        ' up after a successful login.
        ServerStart = 0
        If Common.m_UserCancelled = False Then
            If RalsaLorConnected() Then
                ServerStart = 1
                m_xlRTDUpdate = CallbackObject
                m_colRTDData = New SortedList
                ' This must run after the connection is up, because every new Subscription takes
                ' orderSubscriptionStrings as its list of accepted value types.
                RalsaLorConnection.GetMetaDataDescriptions("OrderData", orderSubscriptionStrings, orderTypes)
            Else
                ' The flag is checked again because it can change while RalsaLorConnected runs the
                ' login prompt. The message only shows when that prompt was cancelled.
                If Common.m_UserCancelled Then
                    RalsaLorConnection.logMsgBox("You will need to re-open the Document to be able to Login to the RalsaLor Automation server", MsgBoxStyle.OkOnly, Nothing)
                End If
                LogOut()
            End If
        End If
    End Function
    '----------------------------------------------------------------------------
    'ServerTerminate is called whenever no formula exists 
    'for more than 5 secs
    '----------------------------------------------------------------------------
    Public Sub ServerTerminate() Implements Excel.IRtdServer.ServerTerminate
        LogOut() 'free object
        m_colRTDData.Clear()
    End Sub
    '----------------------------------------------------------------------------
    ' root.Orders.Some_Value_Token.ExecuteRTD("SELROBEX.ORDERS", "", OrderID, Value_Token)
    'The ExecuteRtd WorksheetFunction call provides the name of the component or application.
    'When passing a CLSID name as the string, ExecuteRtd yields a “Server not found” error, 
    'requiring that the programmatic identifier (ProgID) be used.
    'in this example "SELROBEX.ORDERS" is the ProgID of the IRTDServer Application that supplies 
    'the order values.
    '----------------------------------------------------------------------------
    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As System.Array, ByRef GetNewValues As Boolean) As Object Implements Excel.IRtdServer.ConnectData
        ' True makes Excel show the value returned here rather than a cached one.
        GetNewValues = True  'tells the RTD to get 1 new value.
        Try
            ' A wrong argument count returns an error text to the cell instead of throwing.
            If Strings.Length = 2 Then 'index =0 Order ID; index =1 value Token 
                Dim orderID As String = Convert.ToString(Strings.GetValue(0))
                Dim ValueType As String = Convert.ToString(Strings.GetValue(1))
                ' An empty ID or token falls through and returns Nothing, and no topic is
                ' registered.
                If orderID <> "" And ValueType <> "" Then
                    Dim Order As Subscription
                    ' Several cells on the same order share one Subscription; each cell adds its
                    ' own topic below.
                    If m_colRTDData.ContainsKey(orderID) Then
                        Order = CType(m_colRTDData(orderID), Subscription)
                    Else
                        Order = New Subscription(orderID, orderSubscriptionStrings)
                        m_colRTDData.Add(orderID, Order)
                    End If
                    If Order.ValueTypeValid(ValueType) Then
                        Order.AddElement(ValueType, TopicID)
                        ' The cell shows the last known value at once; later changes arrive
                        ' through RefreshData.
                        Return Order.GetLastValue(ValueType)
                    Else
                        Return "Unrecognized value requested " & ValueType
                    End If
                End If
            Else
                Return "Error in Formula! only two parameters are allowed e.g. Order ID and Info type"
            End If
        Catch exp As Exception
            ' The exception text goes back to the cell as well as to the log, so the cell shows
            ' why the formula failed.
            Dim msg As String = "SELROBEX.ORDERS.ConnectData: Exception occurred setting up RTD order Subscription:= " & exp.Message
            If Not (RalsaLorConnection Is Nothing) Then
                TorneTor.RalsaLor.RalsaLorInterface.logString(msg)
            End If
            Return msg
        End Try

    End Function

    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Excel.IRtdServer.DisconnectData
        Dim ordercount As Integer
        Dim order As Subscription
        Dim rtn As Boolean = False
        ordercount = m_colRTDData.Count
        'iterates through the collection, if it finds the element 
        'it removes it from the order
        Dim i As Integer
        Try
            ' Topic IDs are not indexed, so each disconnect walks every order.
            For i = 0 To ordercount - 1
                'check if the is a element for this order ID
                order = CType(m_colRTDData.GetByIndex(i), Subscription)
                rtn = order.RemoveElement(TopicID)
                If rtn = True Then
                    If order.CountValueTypes <= 0 Then
                        ' RemoveAt shifts the later entries, which is harmless only because Exit
                        ' For follows. An order with no topics left is dropped and no longer takes
                        ' updates.
                        m_colRTDData.RemoveAt(i)
                    End If
                    ' The search stops at the first match, so a topic ID is expected to belong to
                    ' one order only.
                    Exit For
                End If
            Next
        Catch exp As Exception
            ordercount = 0
            If Not (RalsaLorConnection Is Nothing) Then
                TorneTor.RalsaLor.RalsaLorInterface.logString("DisconnectData, exception=," & exp.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Excel polls this; returning 1 reports the server as alive.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements Excel.IRtdServer.Heartbeat
        Return 1
    End Function

    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Excel.IRtdServer.RefreshData
        TopicCount = 0
        Dim result(,) As Object = Nothing
        Dim countChanged As Integer = 0
        Dim I As Integer
        Try
            Dim Count As Integer = m_colRTDData.Count
            Dim orderCount As Integer
            If Count > 0 Then
                ' The first pass only counts changes, so the result array can be sized once.
                For I = 0 To Count - 1
                    Dim order As Subscription = CType(m_colRTDData.GetByIndex(I), Subscription)
                    If Not order Is Nothing Then
                        countChanged += order.CountChanged
                    End If
                Next
            End If

            If countChanged > 0 Then
                orderCount = 0
                ' ReDim takes upper bounds, giving 2 rows by countChanged+1 columns; for example,
                ' 3 changes give a 2x4 array. Excel reads topic IDs from the first row and values
                ' from the second.
                ReDim result(1, countChanged)

                If countChanged > 0 Then
                    Count = m_colRTDData.Count
                    For I = 0 To Count - 1
                        Dim order As Subscription = CType(m_colRTDData.GetByIndex(I), Subscription)
                        If Not order Is Nothing Then
                            order.AppendChangedValues(result, orderCount, countChanged)
                        End If
                    Next
                End If


                ' TopicCount comes from the counter passed through the append pass, not from
                ' countChanged.
                TopicCount = orderCount
            End If

        Catch exp As Exception
            TopicCount = 0
            If Not (RalsaLorConnection Is Nothing) Then
                TorneTor.RalsaLor.RalsaLorInterface.logString("RefreshData, exception=," & exp.Message)
            End If
        End Try

        ' Nothing is returned with TopicCount 0 when no cell changed or an exception occurred.
        Return result
    End Function

#Region "Negotiation with the RalsaLor Automation Server from this RTD Module "
    ''' <summary>
    ''' The interface is created and its events hooked only once; a start that cannot log in
    ''' releases them through LogOut. Later calls only check the login and show the prompt if the
    ''' connection is gone.
    ''' </summary>
    Private Function RalsaLorConnected() As Boolean
        Dim retVal As Boolean = False
        Dim firstTimeConnOpen As Boolean = False
        If RalsaLorConnection Is Nothing Then
            RalsaLorConnection = New TorneTor.RalsaLor.RalsaLorInterface
            ' These are shared events, so the handlers keep this instance attached until LogOut
            ' removes them.
            AddHandler RalsaLor.RalsaLorInterface.updateOrder, AddressOf My_updateOrder
            AddHandler RalsaLor.RalsaLorInterface.OrderUpdateEvent, AddressOf updateRTD
            AddHandler RalsaLor.RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged
            firstTimeConnOpen = True
        End If
        If Not (RalsaLorConnection Is Nothing) Then
            If Not TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
                TorneTor.RalsaLor.RalsaLorInterface.LoginPrompt()
            End If
            If TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
                retVal = True
                ' Working and completed orders are subscribed only when the interface is first
                ' created; after a reconnect, connectionStateChanged subscribes them again.
                If firstTimeConnOpen Then
                    subscribeOrders("working")
                    subscribeOrders("completed")
                End If
            End If

        Else
            MsgBox("Error creating RalsaLorInterface...")
        End If
        RalsaLorConnected = retVal
    End Function
    Sub LogOut()
        RemoveHandler RalsaLor.RalsaLorInterface.updateOrder, AddressOf My_updateOrder
        RemoveHandler RalsaLor.RalsaLorInterface.OrderUpdateEvent, AddressOf updateRTD
        RemoveHandler TorneTor.RalsaLor.RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged
        ' ShutDown is a shared member, so it acts on the same type that SELROBEXPositions also uses.
        Call TorneTor.RalsaLor.RalsaLorInterface.ShutDown()
        RalsaLorConnection = Nothing
    End Sub

    Public Sub updateRTD(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This only asks Excel to call RefreshData later; the values are read there.
        m_xlRTDUpdate.UpdateNotify()
    End Sub
    Private Sub connectionStateChanged(ByVal sender As Object, ByVal e As TorneTor.RalsaLor.ConnectionEventArgs)
        Try
            If e.connected Then
                subscribeOrders("working")
                subscribeOrders("completed")
            End If

        Catch exp As Exception
            If Not (RalsaLorConnection Is Nothing) Then
                TorneTor.RalsaLor.RalsaLorInterface.logString("connectionStateChanged, exception=," & exp.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The subscriptionId equals the filter, so unsubscribeOrders called with the same filter
    ''' addresses the same subscription. The filter and session ID are inserted without XML
    ''' escaping, so they must not contain markup characters.
    ''' </summary>
    Sub subscribeOrders(ByVal filter As String)
        Dim orderquery As String = "<orderSubscribeQuery>"
        orderquery &= "<sessionId>" & TorneTor.RalsaLor.RalsaLorInterface.sessionId & "</sessionId>"
        orderquery &= "<subscriptionId>" & filter & "</subscriptionId>"
        orderquery &= "<filter>"
        orderquery &= filter & "</filter></orderSubscribeQuery>"
        Dim returnDoc As New XmlDocument
        ' Call query to the server.
        TorneTor.RalsaLor.RalsaLorInterface.sendQuery(orderquery, returnDoc)

    End Sub

    Sub unsubscribeOrders(ByVal filter As String)
        If TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
            Dim orderquery As String = "<orderUnsubscribeQuery>"
            orderquery &= "<sessionId>" & TorneTor.RalsaLor.RalsaLorInterface.sessionId & "</sessionId>"
            orderquery &= "<subscriptionId>" & filter & "</subscriptionId>"
            orderquery &= "<filter>"
            orderquery &= filter & "</filter></orderUnsubscribeQuery>"
            Dim returnDoc As New XmlDocument
            ' Call query to the server.
            TorneTor.RalsaLor.RalsaLorInterface.sendQuery(orderquery, returnDoc)
        End If
    End Sub

    Sub My_updateOrder(ByVal sender As Object, ByVal e As TorneTor.RalsaLor.OrderUpdateEventArgs)
        Try

            Dim elementName As String
            Dim ord As Subscription
            ' The update is applied to the entry under OrderId and, separately, to the entry under
            ' TempId, so a cell keyed by either ID sees it.
            If e.OrderId <> "" Then
                If m_colRTDData.ContainsKey(e.OrderId) Then
                    ord = CType(m_colRTDData(e.OrderId), Subscription)
                    If Not ord Is Nothing Then
                        For Each node As XmlNode In e.node.ChildNodes
                            elementName = node.Name
                            ' Only fields that the Subscription accepts are stored; other child
                            ' nodes are ignored.
                            If ord.ValueTypeValid(elementName) = True Then
                                If orderTypes.Contains(node.Name) Then
                                    Dim cnv As Type = CType(orderTypes(node.Name), Type)
                                    ' Numbers come from the server with a dot decimal, whatever the
                                    ' culture. A value that cannot be converted throws, and the catch
                                    ' below then skips the remaining fields of this update.
                                    Dim valueObject As Object = Convert.ChangeType(node.InnerText, cnv, Globalization.CultureInfo.InvariantCulture)
                                    ord.UpdateValue(node.Name, valueObject)
                                Else
                                    ord.UpdateValue(node.Name, node.InnerText)
                                End If
                            End If
                        Next
                    End If

                End If
            End If
            If e.TempId <> "" Then
                If m_colRTDData.ContainsKey(e.TempId) Then
                    ord = CType(m_colRTDData(e.TempId), Subscription)
                    If Not ord Is Nothing Then
                        For Each node As XmlNode In e.node.ChildNodes
                            elementName = node.Name
                            If ord.ValueTypeValid(elementName) = True Then
                                If orderTypes.Contains(node.Name) Then
                                    Dim cnv As Type = CType(orderTypes(node.Name), Type)
                                    Dim valueObject As Object = Convert.ChangeType(node.InnerText, cnv, Globalization.CultureInfo.InvariantCulture)
                                    ord.UpdateValue(node.Name, valueObject)
                                Else
                                    ord.UpdateValue(node.Name, node.InnerText)
                                End If
                            End If
                        Next
                    End If

                End If
            End If

        Catch exp As Exception
            If Not (RalsaLorConnection Is Nothing) Then
                TorneTor.RalsaLor.RalsaLorInterface.logString("My_updateOrder, exception=," & exp.Message)
            End If
        End Try

    End Sub

#End Region

End Class
