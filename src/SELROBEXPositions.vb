' Serves worksheet RTD formulas for trader positions, kept per trader account and contract.
' ServerStart logs in through the shared RalsaLorInterface, then loads the account list and the
' position field metadata. ConnectData files each topic under an account and a contract, and sends
' one server subscription for an account when its first contract arrives. DisconnectData removes
' the topic and unsubscribes the account once it holds no contracts. Server events flow through
' PositionUpdate into the Subscriptions, and UpdatePositionEvent makes Excel call RefreshData,
' which collects the changed values.
Imports Microsoft.Office.core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Xml
Imports TorneTor.RalsaLor

''' <summary>
''' COM-visible RTD server "SELROBEX.POSITIONS". Formulas pass a contract, a value token and a trader
''' account. Accounts come from the server at start, and each account holds its own list mapping
''' contract to Subscription.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ProgId("SELROBEX.POSITIONS")> _
Public Class SELROBEXPositions
    Implements Microsoft.Office.Interop.Excel.IRtdServer

    ''' <summary>
    ''' Set only when ServerStart succeeds; updateRtd calls UpdateNotify on it so that Excel will
    ''' call RefreshData.
    ''' </summary>
    Private m_xlRTDUpdate As Excel.IRTDUpdateEvent 'callback object
    ''' <summary>
    ''' Maps an account name to its own SortedList of contract ID to Subscription. CreateAccounts
    ''' fills it, and ConnectData rejects any account that is not a key here.
    ''' </summary>
    Private accountCollection As New SortedList
    ''' <summary>
    ''' Value tokens accepted for every position, filled by GetMetaDataDescriptions and handed to
    ''' each new Subscription for its ValueTypeValid checks.
    ''' </summary>
    Private positionSubscriptionStrings() As String
    ''' <summary>
    ''' Maps a field name to a Type; PositionUpdate converts incoming text for fields found here,
    ''' and any other field is stored as a string.
    ''' </summary>
    Private positionTypes As New SortedList


    ''' <summary>
    ''' Non-Nothing means the event handlers are hooked. RalsaLorConnected creates it once and
    ''' LogOut sets it back to Nothing.
    ''' </summary>
    Private RalsaLorConnection As RalsaLor.RalsaLorInterface = Nothing

    Public Sub New()
    End Sub

    '----------------------------------------------------------------------------
    'ServerStart is called when the first formula is connected.
    'return 1 to indicate success.
    '----------------------------------------------------------------------------
    Public Function ServerStart(ByVal CallbackObject As Excel.IRTDUpdateEvent) As Integer Implements Excel.IRtdServer.ServerStart
        ' A return of 0 tells Excel the start failed; it stays 0 when the user has already
        ' cancelled a login.
        ServerStart = 0
        If Common.m_UserCancelled = False Then
            ' Login must succeed first, because CreateAccounts and GetMetaDataDescriptions both
            ' depend on the live session.
            If RalsaLorConnected() Then
                ServerStart = 1
                m_xlRTDUpdate = CallbackObject
                ' Accounts must exist before any ConnectData runs; CreateAccounts calls
                ' RalsaLorConnected again, which here only rechecks the login.
                CreateAccounts()
                RalsaLorConnection.GetMetaDataDescriptions("PositionData", positionSubscriptionStrings, positionTypes)
            Else
                ' Checked again because the login prompt run inside RalsaLorConnected can change
                ' the flag.
                If Common.m_UserCancelled Then
                    MsgBox("You will need to re-open the Document to be able to Login to the RalsaLor Automation server")
                End If
                ' Unhooks the events and clears the interface, so a later start creates and hooks
                ' a fresh one.
                LogOut()
            End If
        End If
    End Function
    '----------------------------------------------------------------------------
    'ServerTerminate is called whenever no formula exists 
    'for more than 5 secs
    '----------------------------------------------------------------------------
    Public Sub ServerTerminate() Implements Excel.IRtdServer.ServerTerminate
        ' accountCollection is not cleared here; CreateAccounts clears it on the next successful
        ' start.
        LogOut() 'free object
    End Sub
    '----------------------------------------------------------------------------
    ' root.position.Some_Value_Token.ExecuteRTD("SELROBEX.POSITIONS", "", ContractID, Value_Token, Account)
    'The ExecuteRtd WorksheetFunction call provides the name of the component or application.
    'When passing a CLSID name as the string, ExecuteRtd yields a “Server not found” error, 
    'requiring that the programmatic identifier (ProgID) be used.
    'in this example "SELROBEX.POSITIONS" is the ProgID of the IRTDServer Application that supplies 
    'the position values.
    '----------------------------------------------------------------------------
    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As System.Array, ByRef GetNewValues As Boolean) As Object Implements Excel.IRtdServer.ConnectData
        GetNewValues = True  'tells the RTD to get 1 new value.
        Try
            ' Any other argument count returns the error text, which then shows in the cell.
            If Strings.Length = 3 Then 'index =0 contract; index =1 value Token; index =2 account
                Dim contractID As String = Convert.ToString(Strings.GetValue(0))
                Dim ValueType As String = Convert.ToString(Strings.GetValue(1))
                Dim Account As String = Convert.ToString(Strings.GetValue(2))

                ' If any argument is empty, no branch returns, so the function ends and gives
                ' Nothing to the cell.
                If contractID <> "" And ValueType <> "" And Account <> "" Then
                    Dim position As Subscription
                    If accountCollection.ContainsKey(Account) Then
                        Dim positions As SortedList = CType(accountCollection(Account), SortedList)
                        If positions.ContainsKey(contractID) Then 'find position object
                            position = CType(positions(contractID), Subscription)
                        Else
                            ' Only an account's first contract sends subscribePositions, so each
                            ' account has one server subscription however many contracts it holds.
                            ' For example, contract X on account A subscribes "A", and a later
                            ' contract Y on A does not.
                            If positions.Count <= 0 Then
                                subscribePositions(Account)
                            End If
                            ' Receives the shared token list, so the new position accepts exactly
                            ' the tokens given by the metadata.
                            position = New Subscription(contractID, positionSubscriptionStrings)
                            positions.Add(contractID, position)
                        End If
                        If position.ValueTypeValid(ValueType) Then
                            ' Registers the topic under this token so RefreshData can report it
                            ' and DisconnectData can find it. The last known value fills the cell
                            ' at once.
                            position.AddElement(ValueType, TopicID)
                            Return position.GetLastValue(ValueType)
                        Else
                            Return "Error: Unrecognized value requested " & ValueType
                        End If
                    Else
                        Return "Error: Account not found: " & Account
                    End If
                End If
            Else
                Return "Error in Formula! only three parameters are allowed e.g. contract, Info type, account"
            End If
        Catch exp As Exception
            ' The exception text is neither logged nor shown; the cell only gets this fixed
            ' message.
            Return "ERROR IN RTD Subscription"
        End Try

    End Function

    ''' <summary>
    ''' Searches each account and each of its contracts for the Subscription that holds TopicID.
    ''' </summary>
    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Excel.IRtdServer.DisconnectData
        Dim I As Integer
        Dim positionCount As Integer
        Dim J As Integer
        Dim accountCount As Integer
        Dim positions As SortedList
        Dim position As Subscription
        Dim rtn As Boolean = False
        Try
            accountCount = accountCollection.Count
            If accountCount > 0 Then
                'loop accounts
                For J = 0 To accountCount - 1
                    positions = CType(accountCollection.GetByIndex(J), SortedList)
                    positionCount = positions.Count
                    If positionCount > 0 Then
                        'Loop positions objects
                        For I = 0 To positionCount - 1
                            'check if the is a element for this contract ID
                            position = CType(positions.GetByIndex(I), Subscription)
                            If Not (position Is Nothing) Then
                                ' True when this Subscription held the topic and dropped it.
                                rtn = position.RemoveElement(TopicID)
                                If rtn = True Then
                                    If position.CountValueTypes <= 0 Then
                                        ' Exit For follows straight after, so the indexes shifted
                                        ' by RemoveAt are never read.
                                        positions.RemoveAt(I)
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                        ' check if there is any postion in this Account
                        positionCount = positions.Count
                        ' Unsubscribes the account once its last contract is gone, mirroring the
                        ' subscribe in ConnectData.
                        If positionCount <= 0 And rtn = True Then
                            ' no more position in account so unsubscribe
                            Dim account As String = Convert.ToString(accountCollection.GetKey(J))
                            ' Sends nothing when disconnected.
                            unsubscribePositions(account)
                            positions.Remove(account)
                        End If
                    End If
                Next
            End If
        Catch exp As Exception
            ' Exceptions are swallowed here without logging.
            positionCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' Returning 1 tells Excel the server is still alive.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements Excel.IRtdServer.Heartbeat
        Return 1
    End Function

    ''' <summary>
    ''' Works in two passes. The first sums CountChanged over every contract of every account to
    ''' size the array. The second lets each Subscription write its changed entries and advance
    ''' positionCountChanged. Excel reads topic IDs from row 0 and values from row 1.
    ''' </summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Excel.IRtdServer.RefreshData
        TopicCount = 0
        Dim result(,) As Object = Nothing
        Dim countChanged As Integer = 0
        Dim I, J As Integer
        Try
            Dim accountCount As Integer = accountCollection.Count
            Dim positions As SortedList
            Dim position As Subscription
            Dim positionCount, positionCountChanged As Integer
            If accountCount > 0 Then
                For J = 0 To accountCount - 1
                    positions = CType(accountCollection.GetByIndex(J), SortedList)
                    positionCount = positions.Count
                    If positionCount > 0 Then
                        For I = 0 To positionCount - 1
                            position = CType(positions.GetByIndex(I), Subscription)
                            If Not position Is Nothing Then
                                countChanged += position.CountChanged
                            End If
                        Next
                    End If
                Next
            End If
            ' Get Changing positions
            If countChanged > 0 Then
                positionCountChanged = 0
                ' The bounds are upper indexes, so this gives 2 rows and countChanged+1 columns.
                ' For example, 3 changes give a 2x4 array; TopicCount tells Excel how many columns
                ' to read.
                ReDim result(1, countChanged)

                If countChanged > 0 Then
                    For J = 0 To accountCount - 1
                        positions = CType(accountCollection.GetByIndex(J), SortedList)
                        positionCount = positions.Count
                        If positionCount > 0 Then
                            For I = 0 To positionCount - 1
                                position = CType(positions.GetByIndex(I), Subscription)
                                If Not position Is Nothing Then
                                    position.AppendChangedValues(result, positionCountChanged, countChanged)
                                End If
                            Next
                        End If
                    Next
                End If
                ' This is the number of entries the Subscriptions actually wrote, not the array
                ' width.
                TopicCount = positionCountChanged
            End If
        Catch exp As Exception
            ' On an exception Excel is told there are no topics, whatever result already holds.
            TopicCount = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Handlers are hooked only on the first call, while RalsaLorConnection is Nothing. No
    ''' subscription is sent here; per-account subscriptions come from ConnectData and
    ''' connectionStateChanged.
    ''' </summary>
    Private Function RalsaLorConnected() As Boolean
        Dim retVal As Boolean = False
        If RalsaLorConnection Is Nothing Then
            RalsaLorConnection = New TorneTor.RalsaLor.RalsaLorInterface
            AddHandler RalsaLor.RalsaLorInterface.PositionUpdate, AddressOf PositionUpdate
            AddHandler RalsaLor.RalsaLorInterface.UpdatePositionEvent, AddressOf updateRtd
            AddHandler RalsaLor.RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged
        End If
        If Not (RalsaLorConnection Is Nothing) Then
            If Not TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
                ' After the prompt the connection is tested again, because the prompt may fail or
                ' be cancelled.
                TorneTor.RalsaLor.RalsaLorInterface.LoginPrompt()
            End If
            If TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
                retVal = True
            End If

        Else
            MsgBox("Error creating RalsaLorInterface...")
        End If
        RalsaLorConnected = retVal
    End Function

    ''' <summary>
    ''' Handlers are removed before ShutDown so that no more events reach this instance. Clearing
    ''' the field lets RalsaLorConnected hook them again later.
    ''' </summary>
    Sub LogOut()
        RemoveHandler RalsaLor.RalsaLorInterface.PositionUpdate, AddressOf PositionUpdate
        RemoveHandler RalsaLor.RalsaLorInterface.UpdatePositionEvent, AddressOf updateRtd
        RemoveHandler RalsaLor.RalsaLorInterface.ConnectionEvent, AddressOf connectionStateChanged
        ' ShutDown is a shared member, so it acts on the same type that SELROBEXOrders also uses.
        Call TorneTor.RalsaLor.RalsaLorInterface.ShutDown()
        RalsaLorConnection = Nothing
    End Sub

    Private Sub connectionStateChanged(ByVal sender As Object, ByVal e As TorneTor.RalsaLor.ConnectionEventArgs)
        Try
            Dim count As Integer = 0
            Dim I As Integer
            Dim account As String
            ' On reconnect every account that holds a contract is subscribed again.
            If e.connected Then
                If accountCollection Is Nothing Then
                Else
                    count = accountCollection.Count
                    If count > 0 Then
                        I = 0
                        For I = 0 To count - 1
                            account = CType(accountCollection.GetKey(I), String)
                            ' Accounts with no contracts are skipped, matching ConnectData, which
                            ' subscribes an account only when it gains its first contract.
                            If CType(accountCollection.GetByIndex(I), SortedList).Count > 0 Then subscribePositions(account)
                        Next
                    End If

                End If


            End If
        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This calls RalsaLorConnected, which can show the login prompt when disconnected.
    ''' unsubscribePositions must build the same subscription ID, "positionSub." plus the account.
    ''' The account text is inserted without XML escaping.
    ''' </summary>
    Sub subscribePositions(ByVal account As String)
        If RalsaLorConnected() Then
            Dim subscriptionID As String = "positionSub." & account
            Dim positionQuery As String
            positionQuery = "<positionSubscribeQuery><subscriptionId>" & subscriptionID & "</subscriptionId>"
            positionQuery &= "<sessionId>" & TorneTor.RalsaLor.RalsaLorInterface.sessionId & "</sessionId>"
            positionQuery &= "<traderAccount>" & account & "</traderAccount></positionSubscribeQuery>"
            Dim returnDoc As New XmlDocument
            ' Call query to the server.
            TorneTor.RalsaLor.RalsaLorInterface.sendQuery(positionQuery, returnDoc)
        End If
    End Sub

    Sub unsubscribePositions(ByVal account As String)
        ' Sends nothing while disconnected, and nothing is kept for a later send.
        If TorneTor.RalsaLor.RalsaLorInterface.isConnected Then
            Dim subscriptionID As String = "positionSub." & account
            ' Uses a different root element than the subscribe query and no traderAccount; only
            ' the subscription ID and session identify what to drop.
            Dim positionquery As String = "<unsubscribeQuery><subscriptionId>" & subscriptionID & "</subscriptionId>"
            positionquery &= "<sessionId>" & TorneTor.RalsaLor.RalsaLorInterface.sessionId & "</sessionId></unsubscribeQuery>"
            Dim returnDoc As New XmlDocument
            ' Call query to the server.
            TorneTor.RalsaLor.RalsaLorInterface.sendQuery(positionquery, returnDoc)
        End If
    End Sub

    ''' <summary>
    ''' Raised through UpdatePositionEvent; UpdateNotify only signals Excel, which later pulls the
    ''' values by calling RefreshData.
    ''' </summary>
    Sub updateRtd(ByVal sender As Object, ByVal e As System.EventArgs)
        m_xlRTDUpdate.UpdateNotify()
    End Sub

    ''' <summary>
    ''' Updates only contracts already held under a known account; events for any other account or
    ''' contract are ignored.
    ''' </summary>
    Sub PositionUpdate(ByVal sender As Object, ByVal e As TorneTor.RalsaLor.PositionEventArgs)
        Try
            Dim positionObj As Subscription
            Dim tradeableID As String
            Dim account As String

            tradeableID = e.tradeableID
            account = e.account
            ' In Visual Basic, comparing a string with Nothing treats Nothing as empty, so both
            ' null and empty IDs are skipped.
            If tradeableID <> Nothing And account <> Nothing Then
                If accountCollection.ContainsKey(account) Then
                    Dim positions As SortedList = CType(accountCollection(account), SortedList)
                    If positions.ContainsKey(tradeableID) Then
                        positionObj = CType(positions(tradeableID), Subscription)
                        If Not positionObj Is Nothing Then
                            For Each node As XmlNode In e.node.ChildNodes
                                ' Fields that are not valid tokens for this position are not
                                ' stored.
                                If positionObj.ValueTypeValid(node.Name) = True Then
                                    If positionTypes.Contains(node.Name) Then
                                        ' this converts from string to the proper value; numbers
                                        ' come with a dot decimal, whatever the culture
                                        Dim cnv As Type = CType(positionTypes(node.Name), Type)
                                        ' A value that cannot be converted throws, and the empty
                                        ' catch then silently drops the remaining fields of this
                                        ' update.
                                        Dim valueObject As Object = Convert.ChangeType(node.InnerText, cnv, Globalization.CultureInfo.InvariantCulture)
                                        positionObj.UpdateValue(node.Name, valueObject)
                                    Else
                                        positionObj.UpdateValue(node.Name, node.InnerText)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the account list from the reply to an account query. Each grandchild of the reply's
    ''' root element gives one account name as its InnerText and starts with an empty contract list.
    ''' SortedList.Add throws on a duplicate name.
    ''' </summary>
    Sub CreateAccounts()
        If RalsaLorConnected() Then
            ' Any contracts held from an earlier session are dropped here.
            accountCollection.Clear()
            Dim accountQ As String
            accountQ = "<accountQuery>"
            accountQ &= "<sessionId>" & TorneTor.RalsaLor.RalsaLorInterface.sessionId & "</sessionId></accountQuery>"
            Dim returnDoc As New XmlDocument
            ' Call query to the server.
            If TorneTor.RalsaLor.RalsaLorInterface.sendQuery(accountQ, returnDoc) Then
                Dim Node As XmlNode
                Dim accountNode As XmlNode
                Dim Account As String
                Dim positions As SortedList
                For Each Node In returnDoc.DocumentElement.ChildNodes
                    For Each accountNode In Node.ChildNodes
                        Account = accountNode.InnerText
                        positions = New SortedList()
                        accountCollection.Add(Account, positions)
                    Next
                Next
            End If
        End If
    End Sub
End Class
