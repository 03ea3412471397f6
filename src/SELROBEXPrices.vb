' Serves live prices to Excel as a COM real-time-data server: Excel calls ConnectData for each
' cell topic, RefreshData to collect new values and DisconnectData when a cell stops using a
' topic. Each ticker gets a Subscription, kept in m_colRTDData by ticker, holding one RTDData slot
' per value type named in the RalsaLor price metadata. PriceUpdate writes incoming values into
' those slots and marks them changed, updateRtd tells Excel to pull, and RefreshData gathers every
' changed slot bound to a topic. ServerStart must succeed first, because it creates the ticker
' list and loads the value types that the other calls rely on.
Imports TorneTor.RalsaLor
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System
Imports System.Collections.Specialized


''' <summary>
''' Holds one ticker's value slots, keyed by value-type name in m_colRTDData; each slot's id field
''' holds the Excel topic bound to it, or -1 while no cell uses it.
''' </summary>
Public Class Subscription

    ' each Tradeable specified gets a Subscription object created to get its updates.
    ' unique Tickers, this is a collection of ValueTypes and there Ticker ID's
    Private m_tradableId As String = ""
    ''' <summary>
    ''' The accepted value-type names; lookups against it are case-sensitive, so a cell asking for a
    ''' name in other casing is refused.
    ''' </summary>
    Private m_Strings As StringCollection
    Public m_colRTDData As SortedList
    ''' <summary>
    ''' Never changed here, so slots are never removed: unbinding sets the id to -1, and prices keep
    ''' being stored for unbound types so a later cell gets the latest value at once.
    ''' </summary>
    Private preallocate As Boolean = True
    Private m_CountChanged As Integer = 0

    Sub New(ByVal NewTicker As String, ByRef subStrings() As String)
        m_tradableId = NewTicker
        m_colRTDData = New SortedList
        m_Strings = New StringCollection
        ' With no names the list stays empty, every value type is then invalid, and ConnectData
        ' answers each request for this ticker with an error text.
        If subStrings Is Nothing Then
        Else
            m_Strings.AddRange(subStrings)
        End If

        ' each ticker has a Collection of types for its subscription

        If preallocate Then
            ' create subscription based on the supported Values(? price bid, ask, hilo, etc)
            Dim valueType As String
            ' Each preallocated slot starts unbound (-1), so it is ignored by CountChanged and
            ' AppendChangedValues until ConnectData binds a topic.
            For Each valueType In m_Strings
                AddElement(valueType, -1)
            Next
        End If

    End Sub

    Public ReadOnly Property Ticker() As String
        Get
            Return m_tradableId
        End Get
    End Property

    ''' <summary>
    ''' Number of slots bound to a topic; DisconnectData unsubscribes the ticker once this reaches
    ''' zero.
    ''' </summary>
    Public ReadOnly Property CountValueTypes() As Integer
        Get
            If preallocate Then
                Dim index As Integer = m_colRTDData.Count
                Dim i As Integer
                Dim c As Integer = 0
                Dim rtd As RTDData
                For i = 0 To index - 1
                    rtd = CType(m_colRTDData.GetByIndex(i), RTDData)
                    If rtd.Ticker > -1 Then
                        c += 1
                    End If
                Next
                Return c
            Else
                Return m_colRTDData.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same test as AppendChangedValues (changed and bound), so RefreshData can size its
    ''' array from the sum of these counts.
    ''' </summary>
    Public ReadOnly Property CountChanged() As Integer
        Get
            Dim index As Integer
            Dim i As Integer
            m_CountChanged = 0
            index = m_colRTDData.Count
            Dim rtd As RTDData


            For i = 0 To index - 1
                rtd = CType(m_colRTDData.GetByIndex(i), RTDData)
                If rtd.Changed And rtd.Ticker > -1 Then
                    m_CountChanged += 1
                End If
            Next

            Return m_CountChanged
        End Get
    End Property

    ''' <summary>
    ''' Writes each changed, bound slot into column Index (row 0 the topic id, row 1 the value) and
    ''' advances Index; being ByRef, the caller's position carries on into the next subscription. If
    ''' a write falls outside the array, the catch returns False and the entries already written
    ''' stay.
    ''' </summary>
    Public Function AppendChangedValues(ByRef arr(,) As Object, ByRef Index As Integer, ByVal total As Integer) As Boolean
        Dim value As RTDData
        Dim count As Integer = m_colRTDData.Count
        Dim i As Integer

        Try
            count = m_colRTDData.Count

            For i = 0 To count - 1
                value = CType(m_colRTDData.GetByIndex(i), RTDData)
                If value.Changed And value.Ticker > -1 Then
                    arr(0, Index) = value.TopicID
                    ' Reading Val clears the slot's changed flag, so each value is handed to Excel
                    ' only once.
                    arr(1, Index) = value.Val
                    Index = Index + 1
                End If
            Next

            AppendChangedValues = True

        Catch ex As Exception
            AppendChangedValues = False
        End Try
        m_CountChanged = 0
    End Function

    Public Function ValueTypeValid(ByVal ValueType As String) As Boolean
        Return m_Strings.Contains(ValueType)
    End Function

    ''' <summary>
    ''' An existing slot is rebound to tickerID; for a missing key the SortedList indexer gives
    ''' Nothing, setting Ticker on it throws, and the catch adds a new slot. An unknown type returns
    ''' False and changes nothing. A slot holds one id, so a second topic for the same type replaces
    ''' the first.
    ''' </summary>
    Public Function AddElement(ByVal ValueType As String, ByVal tickerID As Integer) As Boolean
        Dim newElement As Boolean
        If m_Strings.Contains(ValueType) Then
            Dim rtd As RTDData
            Try
                rtd = CType(m_colRTDData(ValueType), RTDData)
                rtd.Ticker = tickerID
            Catch ex As Exception
                rtd = New RTDData(tickerID)
                m_colRTDData.Add(ValueType, rtd)
            End Try
            newElement = True
        End If
        Return newElement
    End Function
    ''' <summary>
    ''' Reading Val here also clears the changed flag; a missing slot gives a message text instead
    ''' of an exception.
    ''' </summary>
    Public Function GetLastValue(ByVal ValueType As String) As Object
        Try
            Dim rtd As RTDData
            rtd = CType(m_colRTDData(ValueType), RTDData)
            Return rtd.Val
        Catch ex As Exception
            Return "Error retieving ALst Value for" + ValueType
        End Try

    End Function

    ''' <summary>
    ''' Marks the slot changed even when no topic is bound; returns False only when the type has no
    ''' slot.
    ''' </summary>
    Public Function UpdateValue(ByVal ValueType As String, ByVal value As Object) As Boolean
        Dim rtd As RTDData
        Try
            rtd = CType(m_colRTDData(ValueType), RTDData)
            rtd.Val = value
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the type had a slot; with preallocation the slot is only unbound, keeping
    ''' its last value.
    ''' </summary>
    Public Function RemoveElement(ByVal ValueType As String) As Boolean
        Dim rtd As RTDData

        Try
            If m_colRTDData.ContainsKey(ValueType) Then
                If preallocate Then
                    rtd = CType(m_colRTDData(ValueType), RTDData)
                    rtd.Ticker = -1
                Else
                    m_colRTDData.Remove(ValueType)
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops at the first slot bound to the topic, which also keeps RemoveAt from leaving the loop
    ''' with stale indexes; when no slot matches, the loop ends and the function returns the default
    ''' False.
    ''' </summary>
    Public Function RemoveElement(ByVal topic As Integer) As Boolean
        Dim rtd As RTDData
        Dim max As Integer
        Dim j As Integer


        Try
            max = m_colRTDData.Count

            For j = 0 To max - 1
                rtd = CType(m_colRTDData.GetByIndex(j), RTDData)


                If rtd.TopicID = topic Then
                    If preallocate Then
                        rtd.Ticker = -1  ' therefore do not add values
                    Else
                        m_colRTDData.RemoveAt(j)
                    End If
                    Return True
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

''' <summary>
''' Ticker and TopicID both read m_intTopicID, so the "ticker" of a slot is the Excel topic bound to
''' it.
''' </summary>
Public Class RTDData
    Public m_intTopicID As Integer = -1
    Private m_Value As Object
    Private m_Changed As Boolean = False


    Sub New(ByVal TopicID As Integer)
        m_intTopicID = TopicID
        m_Changed = False
    End Sub

    Public Property Ticker() As Integer
        Get
            Return m_intTopicID
        End Get
        Set(ByVal Value As Integer)
            m_intTopicID = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter has a side effect: after setting 10.5, Changed is True; the first read returns
    ''' 10.5 and sets Changed back to False.
    ''' </summary>
    Public Property Val() As Object
        Get
            m_Changed = False
            Return m_Value
        End Get
        Set(ByVal Value As Object)
            m_Value = Value
            m_Changed = True
        End Set
    End Property

    Public ReadOnly Property TopicID() As Integer
        Get
            Return m_intTopicID
        End Get
    End Property

    Public ReadOnly Property Changed() As Boolean
        Get
            Return m_Changed
        End Get
    End Property

End Class


''' <summary>
''' Registered under this ProgId, so a cell reaches it with Excel's RTD function, passing the ticker
''' and the value type as the two topic strings.
''' </summary>
<System.Runtime.InteropServices.ProgId("SELROBEX.PRICES"), System.Runtime.InteropServices.ComVisible(True)> _
Public Class SELROBEXPrices

    Implements Excel.IRtdServer

    Dim m_xlRTDUpdate As Microsoft.Office.Interop.Excel.IRTDUpdateEvent = Nothing ' Reference to host's async callback interface
    ''' <summary>
    ''' Ticker to Subscription; it is only created in ServerStart, so the other server calls need a
    ''' successful ServerStart first.
    ''' </summary>
    Dim m_colRTDData As SortedList

    ''' <summary>
    ''' ServerStart's metadata call is the only place these two get a value: the accepted value-type
    ''' names, and a map from name to the Type incoming text is converted to.
    ''' </summary>
    Private priceSubscriptionStrings() As String
    Private priceTypes As New SortedList
    Private RalsaLorConnection As RalsaLorInterface = Nothing     ' our attached ralsalor agent

    ''' <summary>
    ''' Returning 0 tells Excel the server failed to start; 1 is returned only after a working
    ''' login.
    ''' </summary>
    Public Function ServerStart(ByVal CallbackObject As Excel.IRTDUpdateEvent) As Integer Implements Excel.IRtdServer.ServerStart
        ServerStart = 0 ' Return 0 to fail out if no RalsaLor connection

        If m_UserCancelled Then
            ' don't bother logging in again
            Exit Function
        End If

        ' if the connection has not been set up yet do it now:
        If RalsaLorConnected() Then
            ServerStart = 1
            m_xlRTDUpdate = CallbackObject
            m_colRTDData = New SortedList
            ' Runs after the callback and list are set, so later calls see the value types this
            ' returns.
            RalsaLorConnection.GetMetaDataDescriptions("PriceData", priceSubscriptionStrings, priceTypes)
        ElseIf m_UserCancelled Then
            MsgBox("You will need to re-open the Document to be able to Login to the RalsaLor Automation server")
            LogOut()
        End If
    End Function

    ''' <summary>
    ''' LogOut detaches the event handlers and drops the connection, so a restart logs in again.
    ''' </summary>
    Public Sub ServerTerminate() Implements Excel.IRtdServer.ServerTerminate
        ' clear  our collection
        m_colRTDData.Clear()
        LogOut()

    End Sub

    ''' <summary>
    ''' Expects exactly two topic strings, ticker then value type; a ticker seen before reuses its
    ''' Subscription, otherwise a price subscription is sent first and the Subscription is only
    ''' created if that succeeds. Empty strings make the function end without a value, and every
    ''' error is returned as text for the cell to show.
    ''' </summary>
    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Array, ByRef GetNewValues As Boolean) As Object Implements Excel.IRtdServer.ConnectData

        Dim ticker As String
        Dim valuetype As String

        Dim rtdSubscription As Subscription
        GetNewValues = True
        Try
            If Strings.Length = 2 Then
                ticker = Convert.ToString(Strings.GetValue(0))
                valuetype = Convert.ToString(Strings.GetValue(1))

                If ticker <> "" And valuetype <> "" Then
                    ' create a new subscription, or retrieve if it has already been subscribed
                    If m_colRTDData.ContainsKey(ticker) Then
                        rtdSubscription = CType(m_colRTDData.Item(ticker), Subscription)
                    ElseIf subscribePrices(ticker) Then
                        rtdSubscription = New Subscription(ticker, priceSubscriptionStrings)
                        m_colRTDData.Add(ticker, rtdSubscription)
                    Else
                        Return ("Error: Subscribing to Tradeable: " + ticker)
                    End If

                    If Not (rtdSubscription Is Nothing) Then
                        If rtdSubscription.ValueTypeValid(valuetype) Then
                            ' IF ITS NOT ALREADY THERE REQUEST A NEW SUBSCRIPTION
                            rtdSubscription.AddElement(valuetype, TopicID)
                            ' A new slot has no value yet, so the first answer can be Nothing;
                            ' reading it clears the changed flag so RefreshData will not send it
                            ' again.
                            Return rtdSubscription.GetLastValue(valuetype)
                        Else
                            Return "Error: Unrecognized value requested " + valuetype
                        End If
                    End If
                End If
            Else
                Return "Error in Formula! only two parameters are allowed e.g. contract and Info type"
            End If
        Catch ex As Exception
            Return "Error: for Tradeable: " + ticker + " Value type: " + valuetype
        End Try
    End Function

    ''' <summary>
    ''' Unbinds the topic in whichever Subscription holds it; when that leaves the ticker with no
    ''' bound slots, the feed is unsubscribed and the ticker dropped, and a later ConnectData
    ''' subscribes afresh.
    ''' </summary>
    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Excel.IRtdServer.DisconnectData

        Dim max As Integer
        Dim j As Integer
        Dim found As Boolean = False

        Dim rtdMetric As Subscription
        max = m_colRTDData.Count

        Try
            For j = 0 To max - 1
                rtdMetric = CType(m_colRTDData.GetByIndex(j), Subscription)

                found = rtdMetric.RemoveElement(TopicID)

                If found = True Then
                    ' Only remove if all value types have been found and are zero
                    If rtdMetric.CountValueTypes <= 0 Then
                        ' send a downstream unsubscription.Tickers
                        unsubscribePrices(rtdMetric.Ticker)
                        'Remove the whole entry from the collection. 
                        m_colRTDData.Remove(rtdMetric.Ticker)
                    End If
                    ' Leaving the loop is needed because Remove shrinks the list and max would
                    ' then point past its end.
                    Exit For
                End If
            Next
        Catch ex As Exception
            max = 0
        End Try

    End Sub

    ''' <summary>
    ''' Excel treats 1 as the server still being alive.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements Excel.IRtdServer.Heartbeat
        Heartbeat = 1
    End Function

    ''' <summary>
    ''' Two passes: count changed, bound slots, then copy them. Example: subscriptions with 1 and 2
    ''' changes give totaldata 3, AppendChangedValues fills columns 0 to 2, and TopicCount returns
    ''' 3.
    ''' </summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Excel.IRtdServer.RefreshData

        TopicCount = 0
        Dim arrData(,) As Object
        Dim totaldata As Integer = 0
        Dim index As Integer = m_colRTDData.Count

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim rtd As Subscription

        Try
            index = m_colRTDData.Count
            ' get total changes
            If (index > 0) Then
                For j = 0 To index - 1
                    rtd = CType(m_colRTDData.GetByIndex(j), Subscription)
                    If (Not rtd Is Nothing) Then
                        totaldata += rtd.CountChanged
                    End If
                Next
            End If
            If totaldata > 0 Then
                i = 0
                ' Two rows (topic ids and values) and totaldata + 1 columns, as VB upper bounds
                ' are inclusive.
                ReDim arrData(1, totaldata)

                If totaldata > 0 Then
                    index = m_colRTDData.Count
                    For j = 0 To index - 1
                        rtd = CType(m_colRTDData.GetByIndex(j), Subscription)
                        If (Not rtd Is Nothing) Then
                            rtd.AppendChangedValues(arrData, i, totaldata)
                        End If
                    Next
                End If
                TopicCount = i  ' return changed values
            End If
        Catch ex As Exception
            TopicCount = 0
        End Try
        ' When nothing changed the array was never created, so Nothing is returned with TopicCount
        ' 0.
        Return arrData
    End Function

    ''' <summary>
    ''' Creates the RalsaLor interface on first use and attaches the handlers, prompts for login
    ''' when not connected, and reports whether a session now exists.
    ''' </summary>
    Private Function RalsaLorConnected() As Boolean
        RalsaLorConnected = False

        If RalsaLorConnection Is Nothing Then
            RalsaLorConnection = New RalsaLorInterface
            ' The events are raised through the class itself, and handlers are attached only when
            ' a new instance is made, so they are not added twice while the connection stays.
            AddHandler RalsaLorInterface.PriceUpdate, AddressOf PriceUpdate
            ' trap all connection state changes

            AddHandler RalsaLorInterface.UpdatePricesEvent, AddressOf updateRtd
            AddHandler RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged
        End If

        If RalsaLorConnection Is Nothing Then
            MsgBox("Error creating RalsaLorInterface...")
            Exit Function
        End If

        ' The prompt's outcome is judged only by isConnected afterwards.
        If Not RalsaLorInterface.isConnected Then
            RalsaLorInterface.LoginPrompt()
        End If

        If RalsaLorInterface.isConnected Then
            RalsaLorConnected = True
        End If
    End Function

    Public Sub LogOut()
        RemoveHandler RalsaLorInterface.PriceUpdate, AddressOf PriceUpdate
        RemoveHandler RalsaLorInterface.UpdatePricesEvent, AddressOf updateRtd
        RemoveHandler RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged

        ' Clearing the instance makes the next RalsaLorConnected create a new one and attach the
        ' handlers again.
        RalsaLorInterface.ShutDown()
        RalsaLorConnection = Nothing
    End Sub

    ''' <summary>
    ''' After a reconnect, every ticker still in the list is subscribed again, with the same
    ''' subscription ids as before; exceptions are swallowed so the event source never sees them.
    ''' </summary>
    Private Sub connectionStateChanged(ByVal sender As Object, ByVal e As ConnectionEventArgs)

        Try
            ' did we just connect?
            If e.connected Then
                ' if the connection was lost and we have connected
                ' then we should resubscribe to any old tradeables
                Dim max As Integer = 0
                If (Not (m_colRTDData Is Nothing)) Then
                    max = m_colRTDData.Count
                    If max > 0 Then
                        Dim i As Integer = 0
                        Dim ticker As String
                        For i = 0 To max - 1
                            ticker = m_colRTDData.GetKey(i)
                            subscribePrices(ticker)
                        Next
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the ticker as the subscription id, matching what subscribePrices sends; when not
    ''' connected nothing is sent and False is returned.
    ''' </summary>
    Public Function unsubscribePrices(ByVal tradables As String) As Boolean

        If RalsaLorInterface.isConnected Then
            Dim unsubscribeQuery As String = "<unsubscribeQuery>"
            unsubscribeQuery &= "<sessionId>"
            unsubscribeQuery &= RalsaLorInterface.sessionId
            unsubscribeQuery &= "</sessionId>"
            unsubscribeQuery &= "<subscriptionId>" & tradables & "</subscriptionId>"
            unsubscribeQuery &= "</unsubscribeQuery>"

            Dim unsubscribeMessage As New Xml.XmlDocument
            unsubscribePrices = RalsaLorInterface.sendQuery(unsubscribeQuery, unsubscribeMessage)
        End If

    End Function

    ''' <summary>
    ''' Sends the ticker as both the subscription id and the tradable id; may prompt for login
    ''' through RalsaLorConnected, and returns False when no session could be made or the query
    ''' fails.
    ''' </summary>
    Public Function subscribePrices(ByVal tradables As String) As Boolean
        Dim subscribeQuery As String
        If RalsaLorConnected() Then
            subscribeQuery = "<priceSubscribeQuery>"
            subscribeQuery &= "<sessionId>"
            subscribeQuery &= RalsaLorInterface.sessionId
            subscribeQuery &= "</sessionId>"
            subscribeQuery &= "<subscriptionId>" & tradables & "</subscriptionId>"

            subscribeQuery &= "<tradableIDs>"
            subscribeQuery &= tradables & "</tradableIDs></priceSubscribeQuery>"

            Dim subscribeMessage As New Xml.XmlDocument
            subscribePrices = RalsaLorInterface.sendQuery(subscribeQuery, subscribeMessage)

            If Not subscribePrices Then
                Dim code As String = subscribeMessage.DocumentElement.Name
                Dim ErrorText As String = subscribeMessage.DocumentElement.InnerText
            End If
        End If

    End Function

    ''' <summary>
    ''' Asks Excel to call RefreshData; before ServerStart the callback is Nothing, and the
    ''' exception is logged when a connection exists.
    ''' </summary>
    Public Sub updateRtd(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_xlRTDUpdate.UpdateNotify()
        Catch ex As Exception
            If Not RalsaLorConnection Is Nothing Then
                RalsaLorInterface.logString("Prices updateRtd, exception=," + ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Takes each child node of the price message as a value-type name, stores values only for
    ''' types this ticker accepts, and marks them changed; Excel is told of them only through
    ''' updateRtd. Messages for tickers no cell subscribed are ignored.
    ''' </summary>
    Public Sub PriceUpdate(ByVal sender As Object, ByVal e As PriceEventArgs)
        Try
            Dim child As Xml.XmlNode
            Dim ticker As String = e.tradeableID
            Dim value As Object
            Dim ttype As Type
            Dim rtd As Subscription

            If Not ticker Is Nothing Then
                If m_colRTDData.ContainsKey(e.tradeableID) Then
                    rtd = CType(m_colRTDData.Item(ticker), Subscription)
                    If (Not rtd Is Nothing) Then
                        For Each child In e.node.ChildNodes
                            ' does this information (child node) belong to this tradeable
                            If rtd.ValueTypeValid(child.Name) Then
                                ' Types without an entry in the metadata map are stored as the raw
                                ' text.
                                If priceTypes.Contains(child.Name) Then
                                    ttype = CType(priceTypes(child.Name), Type)
                                    ' Numbers come with a dot decimal, whatever the culture. If
                                    ' the text does not convert to the listed type, the exception
                                    ' ends the loop and the later fields of this message are
                                    ' dropped.
                                    value = Convert.ChangeType(child.InnerText, ttype, Globalization.CultureInfo.InvariantCulture)
                                    rtd.UpdateValue(child.Name, value)
                                Else
                                    rtd.UpdateValue(child.Name, child.InnerText)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
