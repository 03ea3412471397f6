Option Strict Off
Option Explicit On 
Imports Microsoft.Office.Interop.Excel
Imports System.Threading
Imports Microsoft.VisualBasic

Namespace RalsaLor
Public Class RalsaLorInterface
    ''' <summary>
    ''' HKEY_CURRENT_USER subkey and value name that New reads to decide whether file logging is
    ''' turned on.
    ''' </summary>
    Shared logKeyLoc As String = "SOFTWARE\JavaSoft\Prefs\ralsalor\pts_test\System\ExcelLog"
    Shared logkey As String = "enabled"
    ''' <summary>
    ''' Shared log writer; Nothing means logging is off and logString does nothing.
    ''' </summary>
    Shared aLog As logging = Nothing
    ''' <summary>
    ''' HKEY_CURRENT_USER subkey and value name read at each Login; a number there that is at least
    ''' minimumInterval becomes the poll interval.
    ''' </summary>
    Shared OfficeExcel As String = "SOFTWARE\Microsoft\Office\11.0\Excel\Options"
    Shared throttleKey As String = "RTDThrottleInterval"
    ''' <summary>
    ''' Session id from the last successful login, sent in every later query; only Login changes it,
    ''' so it keeps its last value after a disconnect.
    ''' </summary>
    Shared m_sessionId As String = ""
    ''' <summary>
    ''' Servlet URL that Login builds from the port; it stays empty until the first login attempt,
    ''' and timerSendQuery and sendQuery refuse to send while it is empty.
    ''' </summary>
    Shared urlServlet As String = ""
    Shared minimumInterval As Integer = 100  'Timer interval can't go less than this
    ''' <summary>
    ''' Poll interval in milliseconds used when no usable registry throttle value exists; the
    ''' timerInterval setter replaces it.
    ''' </summary>
    Shared DefaultInterval As Integer = 500
    ''' <summary>
    ''' Polling timer whose Enabled flag doubles as the connection state, so stopping it anywhere is
    ''' what disconnects the interface.
    ''' </summary>
    Private Shared WithEvents m_tmrTimer As New System.Timers.Timer(DefaultInterval)
    ''' <summary>
    ''' Credentials of the last dialog login that succeeded, tried by LoginPrompt before it shows
    ''' the dialog; cachedPort starts non-empty, the other two start empty.
    ''' </summary>
    Shared cachedUserName As String = ""
    Shared cachedPassword As String = ""
    Shared cachedPort As String = "7777"
    ''' <summary>
    ''' Number of instances created by New; ShutDown decrements it and tears down only when the last
    ''' one leaves, while CloseConnection resets it to 0.
    ''' </summary>
    Shared loginCount As Integer = 0
    ''' <summary>
    ''' One argument object per event, reused for every raise; each raise overwrites the fields set
    ''' by the previous one.
    ''' </summary>
    Shared PriceEventArg As New PriceEventArgs
    Shared PositionEventArg As New PositionEventArgs
    Shared OrderUpdateEventArg As New OrderUpdateEventArgs()
    Shared UpdateEventArg As New System.EventArgs()
    Shared ConnectEventArg As New ConnectionEventArgs
    Shared OrderEnabledEventArg As New OrderEnabledEventArgs
    ''' <summary>
    ''' Backing value for ordersEnabled; the property setter also raises OrderEnabledEvent.
    ''' </summary>
    Protected Shared m_ordersEnabled As Boolean = False
    Private Shared m_ShownUnavailable As Boolean = False
    ''' <summary>
    ''' Poll query that GetUpdates builds once per session; each path that starts or ends a session
    ''' clears it so the next tick rebuilds it with the current session id.
    ''' </summary>
    Private Shared updateQuery As String = ""
    ''' <summary>
    ''' Lock held around each GetUpdates call in the timer handler.
    ''' </summary>
    Private Shared updateLock As New Object
    'Timer for automatic price, position and order updates

    Public Sub New()
        ' Every construction counts as one user of the shared state, whether or not a login
        ' follows.
        loginCount = loginCount + 1
        If aLog Is Nothing Then
            Try
                ' Logging starts only when getKey returns a value that is not Nothing and compares
                ' unequal to "". Any exception leaves logging off, and because aLog is shared, the
                ' log file is opened at most once until ShutDown closes it.
                Dim logkeyValue = getKey(logKeyLoc, logkey)
                If logkeyValue Is Nothing Then
                    'Do not log
                ElseIf logkeyValue <> "" Then
                    'log
                    aLog = New logging("logFile")
                End If
            Catch
                'Do not log
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Reads the live timer interval; a set below minimumInterval changes nothing but is still
    ''' logged.
    ''' </summary>
    Public Shared Property timerInterval() As Integer
        Get
            If m_tmrTimer Is Nothing Then
                timerInterval = 0
            Else
                timerInterval = CInt(m_tmrTimer.Interval)
            End If
        End Get
        Set(ByVal Value As Integer)
            Dim s As String = "timerInterval,request to Set Interval To:," & Str(Value) & ",Min=," & Str(minimumInterval)
            ' Example: 250 sets both DefaultInterval and the running timer to 250 ms, while 50
            ' leaves both unchanged. A later Login can still replace the timer interval with the
            ' registry throttle value.
            If Value >= minimumInterval Then
                DefaultInterval = Value
                If Not m_tmrTimer Is Nothing Then
                    m_tmrTimer.Interval = Value
                Else
                    s &= ", ERROR NO TIMER"
                End If
            End If
            logString(s)
        End Set
    End Property

    ''' <summary>
    ''' Per-item events raised from GetUpdates for each price, position or order node, with that
    ''' node in the shared argument object.
    ''' </summary>
    Public Shared Event PriceUpdate As PricesEventHandler
    Public Shared Event PositionUpdate As PositionEventHandler
    Public Shared Event updateOrder As OrderUpdateEventHandler
    ''' <summary>
    ''' Summary events raised at most once per tick, after all the per-item events, with an empty
    ''' EventArgs.
    ''' </summary>
    Public Shared Event UpdatePricesEvent As UpdatePricesEventHandler
    Public Shared Event UpdatePositionEvent As UpdatePositionEventHandler
    Public Shared Event OrderUpdateEvent As UpdateOrderEventHandler
    ''' <summary>
    ''' Raised on login, on CloseConnection and, from a new thread, when a send fails while
    ''' connected.
    ''' </summary>
    Public Shared Event ConnectionEvent As ConnectionEventHandler
    Public Shared Event OrderEnabledEvent As OrderEnabledEventHandler

    Public Shared Sub ShutDown()
        logString("ShutDown, loginCount = " & Str(loginCount))
        ' Only the last remaining user tears down and leaves the count at 0; the others just
        ' decrement. Unlike CloseConnection, no ConnectionEvent is raised here, and sessionId keeps
        ' its last value. The log is closed, and the next instance opens it again.
        If loginCount <= 1 Then
            loginCount = 0
            m_tmrTimer.Stop()
            m_tmrTimer.Enabled = False
            updateQuery = ""
            ConnectEventArg.connected = False
            ConnectEventArg.sessionID = ""
            If Not aLog Is Nothing Then
                aLog.CloseFile()
                aLog = Nothing
            End If
        Else
            loginCount = loginCount - 1
        End If
    End Sub


    ''' <summary>
    ''' Ends the session at once, however many instances exist: it stops polling, raises
    ''' ConnectionEvent with connected False on the calling thread, and zeroes loginCount so the
    ''' next ShutDown tears down immediately.
    ''' </summary>
    Public Shared Sub CloseConnection()

        logString("CloseConnection, requested by User")
        m_tmrTimer.Stop()
        m_tmrTimer.Enabled = False
        updateQuery = ""
        ConnectEventArg.connected = False
        ConnectEventArg.sessionID = ""
        RaiseConnectionEvent()
        loginCount = 0
    End Sub

    ''' <summary>
    ''' Setting it never contacts the server; every set, even to the current value, raises
    ''' OrderEnabledEvent with the new value.
    ''' </summary>
    Public Shared Property ordersEnabled() As Boolean
        Get
            ordersEnabled = m_ordersEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_ordersEnabled = Value
            OrderEnabledEventArg.orderEnabled = m_ordersEnabled
            RaiseOrderEnabledEvent()
        End Set
    End Property


    Private Shared Sub RaiseOrderEnabledEvent()
        RaiseEvent OrderEnabledEvent(Nothing, OrderEnabledEventArg)
    End Sub

    ''' <summary>
    ''' True exactly while the poll timer is enabled; Login starts the timer and every disconnect
    ''' path stops it.
    ''' </summary>
    Public Shared ReadOnly Property isConnected() As Boolean
        Get
            If m_tmrTimer Is Nothing Then
                isConnected = False
            Else
                isConnected = m_tmrTimer.Enabled
            End If
        End Get
    End Property

    Public Shared ReadOnly Property sessionId() As String
        Get
            sessionId = m_sessionId
        End Get
    End Property

    Public Shared Function LoginPrompt() As Boolean
        'Checks to see if there is an active connection.  If connected is false
        ' then it shows the SELROBEX login form.  If the cancel button is pressed 
        ' controls are returns to Excel and connected is set to false.
        LoginPrompt = False
        ' A running session returns True with no prompt and no server call.
        If isConnected Then
            LoginPrompt = True
            Exit Function
        End If

        Dim serverAvailable As Boolean = True

        If serverAvailable Then
            m_ShownUnavailable = False
            ' While Common.m_UserCancelled is True, no login is tried and False comes back. Cancel
            ' or a head reply in Login sets the flag, and the add-in clears it before a retry the
            ' user asks for.
            If Not Common.m_UserCancelled Then
                ' The cache is filled only after a dialog login succeeds, so the first call always
                ' goes to the dialog.
                If Not cachedUserName = "" And Not cachedPassword = "" And Not cachedPort = "" Then
                    'Try to Login with cached username, password and port
                    LoginPrompt = Login(cachedUserName, cachedPassword, cachedPort)
                End If
                If LoginPrompt = False Then
                    'Show dialog
                    Dim LoginForm As LoginWindow
                    LoginForm = New LoginWindow
                    If cachedUserName <> "" Then LoginForm.UserName.Text = cachedUserName
                    If cachedPort <> "" Then LoginForm.Port.Text = cachedPort

                    LoginPrompt = False
                    ' Repeats until a login succeeds or the user cancels; OK with an empty user
                    ' name just shows the dialog again.
                    Do While (Common.m_UserCancelled = False And LoginPrompt = False)
                        If LoginForm.ShowDialog() = DialogResult.OK Then
                            If LoginForm.UserName.Text <> "" Then
                                LoginPrompt = Login(LoginForm.UserName.Text, LoginForm.Password.Text, LoginForm.Port.Text)
                                If LoginPrompt Then
                                    'Login worked, keep values (..Name, ..Password, ..Port) for next time
                                    cachedUserName = LoginForm.UserName.Text
                                    cachedPassword = LoginForm.Password.Text
                                    cachedPort = LoginForm.Port.Text
                                    Common.m_UserCancelled = False
                                End If
                                ' Logged after every OK with a non-empty user name, whether or not
                                ' the login worked.
                                logString("LoginPrompt, Login with username=" & LoginForm.UserName.Text)
                            End If
                        Else
                            ' Cancel sets the shared flag, which ends this loop and blocks later
                            ' prompts until the flag is cleared.
                            Common.m_UserCancelled = True
                        End If
                    Loop
                End If
            End If
        Else
            If Not m_ShownUnavailable Then
                MsgBox("RalsaLor server unavailable - Please ensure RalsaLor Integration is running...", MsgBoxStyle.Critical)
                m_ShownUnavailable = True
            End If
        End If
        Return LoginPrompt
    End Function

    ''' <summary>
    ''' Does nothing when already connected and returns True. Otherwise it sends the credentials in
    ''' a loginQuery and branches on the name of the first child of the reply root. The result is
    ''' isConnected, so only the sessionId branch returns True.
    ''' </summary>
    Public Shared Function Login(ByVal user As String, ByVal Password As String, ByVal Port As String) As Boolean

        'If this is a normal login call the servlet to obtain a sessionId.
        'If something else has been passed back then   
        'just display the appropriate error message.
        Try
            'Open Link
            If Not isConnected Then
                ' The servlet is always on localhost and only the port varies; every later query
                ' reuses this URL.
                urlServlet = "http://localhost:" + Port + "/ralsalorservlet"
                ' Set up the Login message
                Dim m_Message As String
                m_Message = "<loginQuery>" + _
                                "<name>" + user + "</name>" + _
                                "<password>" + Password + "</password>" + _
                            "</loginQuery>"

                ' Post the message to the servlet.
                Dim httpRequest As Object = CreateObject("Microsoft.XMLHTTP", "")
                ' When the request object cannot be created, nothing is sent and the function
                ' returns False without a message.
                If Not httpRequest Is Nothing Then
                    Dim OptionsString As String
                    OptionsString = URLEncode(m_Message)

                    ' Synchronous GET: the False argument makes send block until the reply
                    ' arrives, so the calling thread waits on the server.
                    httpRequest.open("GET", urlServlet + "?xmlmessage=" + OptionsString, False)
                    httpRequest.send()

                    'Process the response document
                    Dim respXmlDoc As New Xml.XmlDocument
                    Dim node As Xml.XmlNode
                    respXmlDoc.LoadXml(httpRequest.responseText)
                    'check for errors 
                    node = respXmlDoc.DocumentElement.ChildNodes.Item(0)
                    Select Case node.Name
                        Case "sessionId"
                            m_sessionId = node.InnerText
                            ' Cleared so GetUpdates rebuilds the poll query with the new session
                            ' id.
                            updateQuery = ""
                            Dim interv As Integer = DefaultInterval
                            ' Example: a registry value of 250 polls every 250 ms; 50 is below
                            ' minimumInterval, so DefaultInterval is used; a missing value reads
                            ' as 0 and also falls back. A value that CInt cannot convert throws
                            ' into the Catch, which stops the timer.
                            Dim throttleInterval = getKey(OfficeExcel, throttleKey)
                            If throttleInterval IsNot Nothing Then
                                interv = CInt(throttleInterval)
                                If interv < minimumInterval Then interv = DefaultInterval
                            End If
                            m_tmrTimer.Interval = interv
                            m_tmrTimer.AutoReset = True
                            m_tmrTimer.Start()
                            ConnectEventArg.connected = True
                            ConnectEventArg.sessionID = m_sessionId
                            ' Raised on the thread that called Login, so the ConnectionEvent
                            ' handlers finish before Login returns.
                            RaiseConnectionEvent()
                        Case "errorCode"
                            node = respXmlDoc.DocumentElement.ChildNodes.Item(1)
                            ' The second child of the root holds the error text shown to the user.
                            MsgBox("Login failed - " & node.InnerText, MsgBoxStyle.Critical)
                        ' A head reply is treated as the web server misbehaving; setting
                        ' m_UserCancelled also ends the LoginPrompt dialog loop.
                        Case "head"
                            Common.m_UserCancelled = True
                            MsgBox("RalsaLor Webserver is not running properly... Please restart RalsaLor", MsgBoxStyle.Critical)
                        Case Else
                            MsgBox("Login failed...", MsgBoxStyle.Critical)

                    End Select
                End If
            End If

        Catch ex As Exception
            ' Any failure, from creating the request to parsing the reply, shows one message and
            ' leaves the timer stopped, so the function returns False.
            MsgBox("Login failed - Please ensure RalsaLor Web Server is running...", MsgBoxStyle.Critical)
            m_tmrTimer.Enabled = False
            m_tmrTimer.Stop()
            m_tmrTimer.AutoReset = False
            updateQuery = ""
        End Try

        Return isConnected 'True if logged in
    End Function

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so GetUpdates and every event it
    ''' raises run there, not on the thread that created this object. With AutoReset on, a tick can
    ''' start while the previous one still waits on the server or its handlers; such ticks wait on
    ''' updateLock, so the shared event arguments are filled by one tick at a time.
    ''' </summary>
    Private Shared Sub m_tmrTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_tmrTimer.Elapsed
        ' A tick that fires after a disconnect has stopped the timer does nothing.
        If isConnected Then
            SyncLock updateLock
                GetUpdates()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Reads a value under HKEY_CURRENT_USER. Returns Nothing when the subkey is missing or access
    ''' fails, 0 when the subkey exists but has no value of that name, and otherwise the stored
    ''' value as an Object.
    ''' </summary>
    Private Shared Function getKey(ByVal s As String, ByVal akey As String) As Object
        getKey = Nothing
        ' Retrieves a key setting from the registry
        Dim theKey As Microsoft.Win32.RegistryKey
        Try
            theKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(s, False)
            If Not theKey Is Nothing Then
                getKey = theKey.GetValue(akey, 0)
                theKey.Close()
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Runs once per timer tick. The reply is expected as root, then update, then a
    ''' priceSubscribeUpdate, positionSubscribeUpdate or orderSubscribeUpdate element, then a list
    ''' element, then one element per item; other top-level children are only logged. Any exception,
    ''' including one from an updateOrder or summary-event handler, ends the tick and is logged, so
    ''' the remaining items and summary events of that tick are skipped.
    ''' </summary>
    Private Shared Sub GetUpdates()
        ' get all currently subscribed prices, positions and orders  
        Dim node As Xml.XmlNode
        Dim updateDoc As Xml.XmlDocument
        Try

            updateDoc = New Xml.XmlDocument
            Dim firstElementName As String = ""

            If updateDoc Is Nothing Then
                logString("GetUpdates, error creating new Xml.XmlDocument")
                Exit Sub
            End If

            If isConnected Then
                ' Built once and reused on every tick until a login or disconnect clears it.
                If updateQuery = "" Then
                    updateQuery = "<updateQuery>" & "<sessionId>" & sessionId & "</sessionId>" & "</updateQuery>"
                End If
                If timerSendQuery(updateQuery, updateDoc) Then
                    'ok we got a response create events here
                    Dim priceUpdate As Boolean = False 'only raise event if update added
                    Dim orderUpdate As Boolean = False
                    Dim positionUpdate As Boolean = False
                    For Each node In updateDoc.DocumentElement.ChildNodes
                        Select Case node.Name
                            Case "update"
                                For Each child As Xml.XmlNode In node.ChildNodes
                                    Select Case child.Name
                                        Case "priceSubscribeUpdate"
                                            For Each priceNode As Xml.XmlNode In child.ChildNodes
                                                If priceNode.Name = "priceUpdates" Then
                                                    For Each pNode As Xml.XmlNode In priceNode.ChildNodes
                                                        dealWithPriceData(pNode)
                                                        priceUpdate = True
                                                    Next
                                                End If
                                            Next
                                        Case "positionSubscribeUpdate"
                                            For Each posNode As Xml.XmlNode In child.ChildNodes
                                                ' New and changed positions are handled alike; both
                                                ' raise PositionUpdate.
                                                If posNode.Name = "newPositions" Then
                                                    For Each pNode As Xml.XmlNode In posNode.ChildNodes
                                                        firstElementName = child.Name
                                                        dealWithPosition(pNode)
                                                        positionUpdate = True
                                                    Next
                                                End If
                                                If posNode.Name = "changedPositions" Then
                                                    For Each pNode As Xml.XmlNode In posNode.ChildNodes
                                                        firstElementName = child.Name
                                                        dealWithPosition(pNode)
                                                        positionUpdate = True
                                                    Next
                                                End If
                                            Next
                                        ' Orders are dispatched only when the element has a
                                        ' subscriptionId child; with several, the last one is used
                                        ' for all of its orders.
                                        Case "orderSubscribeUpdate"
                                            Dim subScrMatch As String = ""
                                            For Each OrderNode As Xml.XmlNode In child.ChildNodes
                                                If OrderNode.Name = "subscriptionId" Then
                                                    subScrMatch = OrderNode.InnerText
                                                End If
                                            Next
                                            If subScrMatch <> "" Then
                                                ' The order of the newOrders, changedOrders and
                                                ' removedOrders children in the reply is the order
                                                ' in which their events are raised.
                                                For Each OrderNode As Xml.XmlNode In child.ChildNodes
                                                    If OrderNode.Name = "newOrders" Then
                                                        For Each oNode As Xml.XmlNode In OrderNode.ChildNodes
                                                            firstElementName = child.Name
                                                            dealWithOrder(oNode, subScrMatch, orderUpdateType.NewOrder)
                                                            orderUpdate = True
                                                        Next
                                                    ElseIf OrderNode.Name = "changedOrders" Then
                                                        For Each oNode As Xml.XmlNode In OrderNode.ChildNodes
                                                            firstElementName = child.Name
                                                            dealWithOrder(oNode, subScrMatch, orderUpdateType.ChangedOrder)
                                                            orderUpdate = True
                                                        Next
                                                    ElseIf OrderNode.Name = "removedOrders" Then
                                                        For Each oNode As Xml.XmlNode In OrderNode.ChildNodes
                                                            firstElementName = child.Name
                                                            dealWithOrder(oNode, subScrMatch, orderUpdateType.RemovedOrder)
                                                            orderUpdate = True
                                                        Next
                                                    End If
                                                Next
                                            Else
                                                logString("GetUpdates, no subscriptionId found for orderSubscribeUpdate")
                                            End If
                                    End Select
                                Next
                            Case Else
                                logString("GetUpdates, unhandled document node:, " & node.Name)
                        End Select
                    Next

                    ' Summary events come after all per-item events of the tick, always in the
                    ' order orders, positions, prices.
                    If orderUpdate = True Then
                        RaiseEvent OrderUpdateEvent(Nothing, UpdateEventArg)
                    End If
                    If positionUpdate = True Then
                        RaiseEvent UpdatePositionEvent(Nothing, UpdateEventArg)
                    End If
                    If priceUpdate = True Then
                        RaiseEvent UpdatePricesEvent(Nothing, UpdateEventArg)
                    End If
                Else
                    logString("GetUpdates, timerSendQuery returned False")
                End If
            Else
                logString("GetUpdates, No server connection")
            End If
        Catch ex As Exception
            logString("GetUpdates, Exception message, " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Raises PriceUpdate only when the item's first child is a non-empty tradableId, since Exit
    ''' For stops after that first child. Example:
    ''' &lt;p&gt;&lt;tradableId&gt;A&lt;/tradableId&gt;&lt;bid&gt;1&lt;/bid&gt;&lt;/p&gt; raises
    ''' with A, while the same children in the other order raise nothing. Exceptions, including
    ''' those from PriceUpdate handlers, are swallowed.
    ''' </summary>
    Private Shared Sub dealWithPriceData(ByVal node As Xml.XmlNode)
        Try
            Dim child As Xml.XmlNode
            Dim tradableId As String = ""
            For Each child In node.ChildNodes
                If child.Name = "tradableId" Then
                    tradableId = child.InnerText
                End If
                Exit For
            Next

            If tradableId <> "" Then
                PriceEventArg.tradeableID = tradableId
                PriceEventArg.node = node
                RaiseEvent PriceUpdate(Nothing, PriceEventArg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raises PositionUpdate only when both a tradableId and a traderAccount child are present and
    ''' non-empty, since comparing a String with Nothing treats Nothing as empty. If a name repeats,
    ''' its last value wins. Exceptions, including those from handlers, are swallowed.
    ''' </summary>
    Private Shared Sub dealWithPosition(ByVal node As Xml.XmlNode)
        Try
            Dim child As Xml.XmlNode
            Dim Name As String
            Dim account As String = Nothing
            Dim tradeableId As String = Nothing
            Dim Value As String
            For Each child In node.ChildNodes
                Name = child.Name
                Value = child.InnerText
                If Name = "tradableId" Then
                    tradeableId = Value
                ElseIf Name = "traderAccount" Then
                    account = Value
                End If
            Next

            If tradeableId <> Nothing And account <> Nothing Then
                PositionEventArg.tradeableID = tradeableId
                PositionEventArg.account = account
                PositionEventArg.node = node
                RaiseEvent PositionUpdate(Nothing, PositionEventArg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub dealWithOrder(ByVal node As Xml.XmlNode, ByVal subscr As String, ByVal eventType As orderUpdateType)
        ' OrderUpdateEventArg is a shared instance; clearing both ids first keeps a node without
        ' ids from reusing the previous order's ids.
        OrderUpdateEventArg.OrderId = ""
        OrderUpdateEventArg.TempId = ""
        Dim child As Xml.XmlNode
        Dim Name As String
        Dim Value As String
        ' Either id is enough to raise the event; if a name repeats, its last value wins.
        For Each child In node.ChildNodes
            Name = child.Name
            Value = child.InnerText
            If Name = "orderId" Then
                OrderUpdateEventArg.OrderId = Value
            ElseIf Name = "tempOrderId" Then
                OrderUpdateEventArg.TempId = Value
            End If
        Next

        ' With no Try block here, an exception from this code or from an updateOrder handler
        ' reaches GetUpdates and ends the tick.
        If OrderUpdateEventArg.OrderId <> "" Or OrderUpdateEventArg.TempId <> "" Then
            OrderUpdateEventArg.subscr = subscr
            OrderUpdateEventArg.node = node
            OrderUpdateEventArg.orderEventType = eventType
            RaiseEvent updateOrder(Nothing, OrderUpdateEventArg)
        End If
        ' Logged for every order node, including nodes that raised no event, which then show empty
        ' ids.
        Call logString("dealWithOrder, orderID=," & OrderUpdateEventArg.OrderId & ", TempId=," & OrderUpdateEventArg.TempId & ", subscr=," & subscr)
    End Sub

    ''' <summary>
    ''' Sender used only by GetUpdates. It fills xmlDoc in place and returns True unless the reply
    ''' root is errorMessageReply or the round trip fails. An error reply leaves the session
    ''' running, while an exception is treated as a lost connection.
    ''' </summary>
    Private Shared Function timerSendQuery(ByVal xml As String, ByRef xmlDoc As Xml.XmlDocument) As Boolean
        ' All communication with server except login must go through this function
        If urlServlet = "" Then
            timerSendQuery = False
            logString("timerSendQuery, urlServlet is empty?")
            Exit Function
        End If
        ' sendQuery locks the same urlServlet string, so a poll and a user query do not send their
        ' requests at the same time.
        SyncLock (urlServlet)

            Try
                timerSendQuery = False
                Dim OptionsString As String = URLEncode(xml)
                Dim httpRequest As Object = CreateObject("Microsoft.XMLHTTP", "")
                httpRequest.open("GET", urlServlet + "?xmlmessage=" + OptionsString, False)
                httpRequest.send()
                Dim ResponseString As String = httpRequest.responseText
                xmlDoc.LoadXml(httpRequest.responseText)
                If xmlDoc.DocumentElement.Name = "errorMessageReply" Then
                    timerSendQuery = False
                    logString("timerSendQuery, errorMessageReply," & ResponseString)
                Else
                    timerSendQuery = True
                End If
            Catch ex As Exception
                logString("timerSendQuery, exception caught," & ex.Message)
                ' Stopping the timer is what makes isConnected False. The connected check lets
                ' only the first failure after a connection raise the disconnect event, and a new
                ' thread raises it so this method returns without waiting for the handlers.
                m_tmrTimer.Enabled = False
                m_tmrTimer.AutoReset = False
                m_tmrTimer.Stop()
                updateQuery = ""
                If ConnectEventArg.connected Then
                    logString("timerSendQuery, RaiseConnectionEventThread called for disconnect")
                    ConnectEventArg.connected = False
                    ConnectEventArg.sessionID = ""
                    RaiseConnectionEventThread()
                End If
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Sender for one-off queries. Returns False at once, leaving the connection untouched, when no
    ''' login has set urlServlet or xmlDoc is Nothing. Otherwise it works as timerSendQuery does,
    ''' but also logs the query and the reply text.
    ''' </summary>
    Public Shared Function sendQuery(ByVal xml As String, ByRef xmlDoc As Xml.XmlDocument) As Boolean
        ' All communication with server except login must go through this function

        If urlServlet = "" Or xmlDoc Is Nothing Then
            Return False
        End If

        SyncLock (urlServlet)

            Try
                logString("sendQuery," & xml)
                sendQuery = False
                Dim OptionsString As String = URLEncode(xml)
                Dim httpRequest As Object = CreateObject("Microsoft.XMLHTTP", "")
                httpRequest.open("GET", urlServlet + "?xmlmessage=" + OptionsString, False)
                httpRequest.send()
                xmlDoc.LoadXml(httpRequest.responseText)
                If xmlDoc.DocumentElement.Name = "errorMessageReply" Then
                    sendQuery = False
                    logString("sendQuery, error, " & xmlDoc.DocumentElement.InnerText)
                Else
                    sendQuery = True
                    logString("sendQuery, success, " & xmlDoc.DocumentElement.InnerText)
                End If
            Catch ex As Exception
                logString("sendQuery: exception caught, message=" & ex.Message)
                m_tmrTimer.Enabled = False
                m_tmrTimer.AutoReset = False
                m_tmrTimer.Stop()
                updateQuery = ""
                If ConnectEventArg.connected Then
                    logString("sendQuery, RaiseConnectionEventThread called for disconnect")
                    ConnectEventArg.connected = False
                    ConnectEventArg.sessionID = ""
                    RaiseConnectionEventThread()
                End If
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Called throughout the add-in; does nothing while logging is off.
    ''' </summary>
    Public Shared Sub logString(ByVal s As String)
        If Not aLog Is Nothing Then aLog.append(s)
    End Sub

    ''' <summary>
    ''' Logs the prompt text when logging is on, then shows the message box and returns the user's
    ''' choice.
    ''' </summary>
    Public Function logMsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = Nothing, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        If Not aLog Is Nothing Then aLog.append(CStr(Prompt))
        logMsgBox = MsgBox(Prompt, Buttons, Title)
    End Function
    ''' <summary>
    ''' Raises ConnectionEvent on a new thread, so the handlers run concurrently with the caller, on
    ''' neither the caller's thread nor the timer's.
    ''' </summary>
    Private Shared Sub RaiseConnectionEventThread()
        Dim sendThread As New System.Threading.Thread(AddressOf RaiseConnectionEvent)
        sendThread.Start()
    End Sub
    ''' <summary>
    ''' sender is Nothing because the events are Shared; handlers get the state only from
    ''' ConnectEventArg.
    ''' </summary>
    Private Shared Sub RaiseConnectionEvent()
        RaiseEvent ConnectionEvent(Nothing, ConnectEventArg)
    End Sub
    Public Shared Function URLEncode(ByVal Data As String) As String
        Dim Loop1 As Integer
        ' Spaces are kept, CR becomes %0D%0A, and & becomes %26amp%3B, which decodes to "&amp;".
        ' Other characters below "0" (code 48) become % plus hex, and everything else, including <
        ' and >, is copied. For example "</name>" becomes "<%2Fname>". Empty input returns
        ' Nothing, which concatenates as empty text.
        For Loop1 = 1 To Len(Data)
            Dim s As String = Mid(Data, Loop1, 1)
            Dim sascii As Integer = Asc(s)
            ' Codes come from Asc. Hex adds no leading zero, so a tab (9) becomes %9, and a CR LF
            ' pair becomes %0D%0A%A.
            If sascii = 32 Then
                'It's a space, keep it as it is
                URLEncode = URLEncode & " "
            ElseIf sascii = 13 Then
                'It's a carriage return, just change to "%0D%0A"
                URLEncode = URLEncode & "%0D%0A"
            ElseIf sascii = 38 Then
                'It's an ampersand, change to an escaped "&amp;"
                URLEncode = URLEncode & "%26amp%3B"
            ElseIf sascii < 48 Then
                'It's some other character, change to hex
                URLEncode = URLEncode & "%" & Hex(sascii)
            Else
                'Otherwise just copy the character
                URLEncode = URLEncode & s
            End If
        Next Loop1
    End Function

    ''' <summary>
    ''' Sends an accountQuery and returns the text of every grandchild of the reply root, in
    ''' document order, counting in one pass and filling in a second. Example: a root with two
    ''' children holding 2 and 1 accounts gives a 3-element array. When not connected, on failure or
    ''' with no grandchildren, the one-element placeholder comes back, so the result is never empty.
    ''' </summary>
    Public Function getAccounts() As String()
        Dim RetVal As String()
        RetVal = New String() {"No Accounts Found"}
        Dim node1 As Xml.XmlNode
        Dim node2 As Xml.XmlNode
        Dim Str As String
        Dim respXmlDoc As Xml.XmlDocument
        Dim idx As Integer

        Try
            If isConnected Then
                Str = "<accountQuery>"
                Str = Str + "<sessionId>" + sessionId + "</sessionId></accountQuery>"

                ' Post the message to the servlet.
                respXmlDoc = New Xml.XmlDocument
                If sendQuery(Str, respXmlDoc) Then
                    'Response received
                    idx = 0
                    For Each node1 In respXmlDoc.DocumentElement.ChildNodes
                        For Each node2 In node1.ChildNodes
                            idx = idx + 1
                        Next
                    Next
                    If idx > 0 Then
                        ReDim RetVal(0 To idx - 1)
                        idx = 0
                        For Each node1 In respXmlDoc.DocumentElement.ChildNodes
                            For Each node2 In node1.ChildNodes
                                RetVal(idx) = node2.InnerText
                                idx = idx + 1
                            Next
                        Next
                    End If
                End If
            End If
        Catch
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Sends an orderTypeQuery with an extra element named by type that holds value, and returns
    ''' the grandchildren's text as getAccounts does. RetVal becomes the result before it is filled,
    ''' which works because arrays are reference types. On Error Resume Next skips a failing step,
    ''' so the placeholder or a partly filled array can come back.
    ''' </summary>
    Public Function getOrderTypes(ByVal type As String, ByVal value As String) As String()
        On Error Resume Next
        Dim RetVal As String()
        getOrderTypes = New String() {"No Order Types Found"}
        Dim node1 As Xml.XmlNode
        Dim node2 As Xml.XmlNode
        Dim Str As String
        Dim respXmlDoc As Xml.XmlDocument
        Dim idx As Integer

        If isConnected Then
            Str = "<orderTypeQuery>"
            Str = Str & "<sessionId>" & sessionId & "</sessionId><" & type & ">" & value & "</" & type & "></orderTypeQuery>"

            respXmlDoc = New Xml.XmlDocument
            If sendQuery(Str, respXmlDoc) Then
                'Response received
                idx = 0
                For Each node1 In respXmlDoc.DocumentElement.ChildNodes
                    For Each node2 In node1.ChildNodes
                        idx = idx + 1
                    Next
                Next
                If idx > 0 Then
                    ReDim RetVal(0 To idx - 1)
                    getOrderTypes = RetVal
                    idx = 0
                    For Each node1 In respXmlDoc.DocumentElement.ChildNodes
                        For Each node2 In node1.ChildNodes
                            RetVal(idx) = node2.InnerText
                            idx = idx + 1
                        Next
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends a metaDataQuery for a non-empty filter and rebuilds both ByRef outputs; each
    ''' grandchild of the root is one entry, whose name child gives the key and whose type child
    ''' gives the .NET type. When not connected, with an empty filter, a failed send or no entries,
    ''' both outputs stay unchanged. Exceptions are swallowed, so a duplicate or missing name, which
    ''' SortedList.Add rejects, leaves subscriptionStrings resized and subscriptionTypes partly
    ''' filled.
    ''' </summary>
    Public Sub GetMetaDataDescriptions(ByVal filter As String, ByRef subscriptionStrings As String(), ByRef subscriptionTypes As System.Collections.SortedList)
        'This will take the XMLMetaData result and parse it into a string array of 
        ' descriptions and subscription types

        Dim node As Xml.XmlNode
        Dim node1 As Xml.XmlNode
        Dim node2 As Xml.XmlNode
        Dim Str As String
        Dim respXmlDoc As Xml.XmlDocument
        Dim idx As Integer
        Dim value As String = ""
        Dim key As String = ""
        Try
            If isConnected And Not filter = "" Then
                respXmlDoc = New Xml.XmlDocument
                idx = 0
                Str = "<metaDataQuery>"
                Str = Str + "<sessionId>" + sessionId + "</sessionId>"
                Str = Str + "<filter>" + filter + "</filter></metaDataQuery>"

                If sendQuery(Str, respXmlDoc) Then
                    'Response received
                    idx = 0
                    For Each node In respXmlDoc.DocumentElement.ChildNodes
                        For Each node1 In node.ChildNodes
                            value = node1.InnerText
                            idx = idx + 1
                        Next
                    Next
                    If idx > 0 Then
                        ' Dim with idx gives idx + 1 slots, one more than there are entries; only
                        ' 0 to idx - 1 are copied out.
                        Dim metastr(idx) As String
                        Dim metaType(idx) As System.Type
                        Dim i As Integer = 0
                        For Each node In respXmlDoc.DocumentElement.ChildNodes
                            For Each node1 In node.ChildNodes
                                For Each node2 In node1.ChildNodes
                                    If node2.Name = "name" Then
                                        key = node2.InnerText
                                        metastr(i) = key
                                    ElseIf node2.Name = "type" Then
                                        value = node2.InnerText
                                        Dim typeStr As String
                                        ' Matching ignores case: INT maps to Int32, Double to
                                        ' Double, boolean to Boolean and any other text to String;
                                        ' an entry without a type child keeps Nothing.
                                        typeStr = LCase(value)

                                        If typeStr = "int" Then
                                            metaType(i) = System.Type.GetType("System.Int32")
                                        ElseIf typeStr = "double" Then
                                            metaType(i) = System.Type.GetType("System.Double")
                                        ElseIf typeStr = "boolean" Then
                                            metaType(i) = System.Type.GetType("System.Boolean")
                                        Else
                                            metaType(i) = System.Type.GetType("System.String")
                                        End If
                                    End If
                                Next
                                i = i + 1
                            Next
                        Next
                        ReDim subscriptionStrings(0 To idx - 1)
                        ' The list is cleared only here, after the reply is parsed, so a failed
                        ' query keeps its previous contents.
                        subscriptionTypes.Clear()
                        For i = 0 To idx - 1
                            subscriptionStrings(i) = metastr(i)
                            subscriptionTypes.Add(metastr(i), metaType(i))
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
