' Office COM add-in that puts a RalsaLor toolbar into the host application and drives the shared
' RalsaLorInterface from it. The host calls OnConnection and OnStartupComplete, which build the
' Status button, the Fills Report combo box and the orders button, create the interface and
' subscribe to its shared ConnectionEvent and OrderEnabledEvent. The Status button logs in or out,
' and the connection handler then shows or hides the other two controls and loads the account list
' into the combo box. Choosing an account sends a fillReportQuery and writes the fills to a
' worksheet, and OnDisconnection removes the handlers and calls ShutDown.
Option Explicit On

Imports System.Runtime.InteropServices
Imports TorneTor.RalsaLor

''' <summary>
''' The ProgId is the name in each button's OnAction string "!&lt;TorneTor.Connect&gt;", which
''' routes button clicks to this add-in's event handlers.
''' </summary>
<CLSCompliant(True), _
GuidAttribute("16D11869-7979-40E8-8C3C-D2E2C11BE48A"), ProgId("TorneTor.Connect")> _
Public Class Connect
    Implements Extensibility.IDTExtensibility2
    Private applicationObject As Object
    Private addInInstance As Object
    ''' <summary>
    ''' Created lazily; while it is Nothing no handlers are attached, and a Status click is treated
    ''' as a login request.
    ''' </summary>
    Private RalsaLorConnection As RalsaLorInterface = Nothing
    Private ImageList1 As System.Windows.Forms.ImageList
    ''' <summary>
    ''' When True, the next disconnect that is reported shows a message box once. It is cleared
    ''' before intentional logouts and login attempts, and after the message is shown.
    ''' </summary>
    Private ShowWebServerDownMsg As Boolean = True
    Private WithEvents statusButton As Microsoft.Office.Core.CommandBarButton
    Private connectionState As Boolean = False
    Private WithEvents ordersEnabled As Microsoft.Office.Core.CommandBarButton
    Private WithEvents FillsReport As Microsoft.Office.Core.CommandBarComboBox
    ''' <summary>
    ''' Account list from the last connect, indexed by FillsReport_Click through the combo box's
    ''' 1-based ListIndex; Nothing until a connection has been reported.
    ''' </summary>
    Private accounts As String()

    ''' <summary>
    ''' On Error Resume Next lets every Delete run even if an earlier control is already gone.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        On Error Resume Next

        statusButton.Delete()
        statusButton = Nothing
        ordersEnabled.Delete()
        ordersEnabled = Nothing
        FillsReport.Delete()
        FillsReport = Nothing
    End Sub

    Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub
    ''' <summary>
    ''' Rebuilds the RalsaLor toolbar. The Status button is always visible; the fills combo and
    ''' orders button stay hidden until a connection is reported.
    ''' </summary>
    Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        Dim bars As Microsoft.Office.Core.CommandBars
        Dim cb As Microsoft.Office.Core.CommandBar
        Dim ex As Exception
        ' CommandBars.Item throws when no toolbar has that name, which leaves cb Nothing, so the
        ' toolbar is added below.
        Try
            bars = applicationObject.CommandBars
            cb = bars.Item("RalsaLor")
        Catch ex
        End Try
        Try
            If cb Is Nothing Then
                cb = bars.Add("RalsaLor")
            End If
            If cb IsNot Nothing Then
                Dim c As Microsoft.Office.Core.CommandBarControl
                ' Any controls already on the toolbar are removed before the three controls are
                ' added again.
                For Each c In cb.Controls
                    c.Delete()
                Next
                If statusButton Is Nothing Then
                    statusButton = CType(cb.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton), Microsoft.Office.Core.CommandBarButton)
                    statusButton.Caption = "Status"
                    statusButton.Tag = "Status"
                    ' ImageList1 must exist before updateButtonStatus reads it; while it holds no
                    ' images, the faces come from FaceId.
                    ImageList1 = New System.Windows.Forms.ImageList
                    ' Cleared before the first updateButtonStatus(False), so the initial
                    ' disconnected face does not bring up the server-down message.
                    ShowWebServerDownMsg = False
                    updateButtonStatus(False)
                    statusButton.OnAction = "!<TorneTor.Connect>"
                    statusButton.Visible = True
                End If
                If FillsReport Is Nothing Then
                    FillsReport = CType(cb.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlComboBox), Microsoft.Office.Core.CommandBarComboBox)
                    FillsReport.Text = "Fills..."
                    FillsReport.Caption = "Fills Report"
                    FillsReport.Tag = "FillsReport"
                    ' Hidden until connectionStateChanged reports a connection.
                    FillsReport.Visible = False
                    FillsReport.TooltipText = "Create a Fills Report"
                End If
                If ordersEnabled Is Nothing Then
                    ordersEnabled = CType(cb.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton), Microsoft.Office.Core.CommandBarButton)
                    ordersEnabled.Caption = "Orders Disabled"
                    ordersEnabled.Tag = "OrdersEnabled"
                    ordersEnabled.OnAction = "!<TorneTor.Connect>"
                    ordersEnabled.Visible = False
                End If
            End If
            cb = Nothing
            bars = Nothing
            ' Only the first startup creates the interface here; statusButton_Click can drop it
            ' later, and RalsaLorConnected creates it again.
            If RalsaLorConnection Is Nothing Then
                RalsaLorConnection = New RalsaLorInterface
                ' The events are Shared on RalsaLorInterface, so the handlers stay attached until
                ' removed at logout or in OnDisconnection.
                AddHandler RalsaLorInterface.OrderEnabledEvent, AddressOf Me.orderEnabledStateChanged
                AddHandler RalsaLorInterface.ConnectionEvent, AddressOf Me.connectionStateChanged
            End If
        Catch ex
        End Try
    End Sub
    ''' <summary>
    ''' On host shutdown the host has already called OnBeginShutdown, so it is called here only for
    ''' other removal modes. Handlers are removed so the shared events no longer reach this
    ''' instance, and m_UserCancelled is reset so a later load can prompt again.
    ''' </summary>
    Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Try
            If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
                OnBeginShutdown(custom)
            End If
            applicationObject = Nothing
            If RalsaLorConnection IsNot Nothing Then
                RemoveHandler RalsaLorInterface.ConnectionEvent, AddressOf Me.connectionStateChanged
                RemoveHandler RalsaLorInterface.OrderEnabledEvent, AddressOf Me.orderEnabledStateChanged
                Common.m_UserCancelled = False
                RalsaLorInterface.ShutDown()
                RalsaLorConnection = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When the add-in loads after the host has started, the host does not call OnStartupComplete,
    ''' so it is called here to build the toolbar.
    ''' </summary>
    Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        applicationObject = application
        addInInstance = addInInst
        If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
            OnStartupComplete(custom)
        End If
    End Sub
    ''' <summary>
    ''' Checks the connection without showing a login prompt, unlike RalsaLorConnected.
    ''' </summary>
    Private Function RalsaLorConnectedNoLogin() As Boolean
        Try
            RalsaLorConnectedNoLogin = False
            If RalsaLorConnection IsNot Nothing Then
                If RalsaLorInterface.isConnected Then
                    RalsaLorConnectedNoLogin = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Runs on the thread that called Login or CloseConnection, or on a new thread after a failed
    ''' send. On connect it fetches the accounts, fills the combo box and selects the first item
    ''' with ListIndex 1, then shows the orders button with the current enabled state; on disconnect
    ''' it hides both controls. Any exception is logged.
    ''' </summary>
    Private Sub connectionStateChanged(ByVal sender As System.Object, ByVal e As ConnectionEventArgs)
        Try
            updateButtonStatus(e.connected)
            FillsReport.Clear()
            If e.connected Then
                If RalsaLorConnection IsNot Nothing Then
                    accounts = RalsaLorConnection.getAccounts
                    If accounts.Length > 0 Then
                        FillsReport.Visible = True
                        If FillsReport IsNot Nothing Then
                            For Each account As String In accounts
                                FillsReport.AddItem(account)
                            Next
                        End If
                        FillsReport.ListIndex = 1
                    Else
                        MsgBox("No account information found" & vbCr & "Please logoff and login again to RalsaLor")
                    End If
                    ordersEnabled.Visible = True
                    updateOrdersStatus(RalsaLorInterface.ordersEnabled)
                Else
                    MsgBox("No RalsaLorConnection")
                End If
            Else
                FillsReport.Visible = False
                ordersEnabled.Visible = False
            End If
        Catch ex As Exception
            If RalsaLorConnection IsNot Nothing Then
                RalsaLorInterface.logString("connectionStateChanged, exception=," & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' PasteFace takes the button image from the clipboard, so the current clipboard contents are
    ''' saved first and put back afterwards. The server-down message shows at most once each time
    ''' ShowWebServerDownMsg is set.
    ''' </summary>
    Private Sub updateButtonStatus(ByVal connected As Boolean)
        Try
            Dim dataObject As System.Windows.Forms.IDataObject
            If statusButton IsNot Nothing Then
                dataObject = System.Windows.Forms.Clipboard.GetDataObject()
                If connected Then
                    statusButton.TooltipText = "RalsaLor Automation: Connected"
                    If ImageList1.Images.Count >= 1 Then
                        System.Windows.Forms.Clipboard.SetDataObject(ImageList1.Images(0))
                        statusButton.PasteFace()
                    Else
                        statusButton.FaceId = 59
                    End If
                Else
                    statusButton.TooltipText = "RalsaLor Automation: Disconnected"
                    If ImageList1.Images.Count >= 1 Then
                        System.Windows.Forms.Clipboard.SetDataObject(ImageList1.Images(1))
                        statusButton.PasteFace()
                    Else
                        statusButton.FaceId = 276
                    End If
                    If ShowWebServerDownMsg Then
                        MsgBox("Connection to RalsaLor is Down." + vbCr + "Please make sure the RalsaLor Web Server is running" + vbCr + "and then click the RalsaLor toolbar button to reconnect...", MsgBoxStyle.SystemModal)
                        ShowWebServerDownMsg = False
                    End If
                End If
                If dataObject IsNot Nothing Then
                    System.Windows.Forms.Clipboard.SetDataObject(dataObject)
                End If
            End If
        Catch ex As Exception
            If RalsaLorConnection IsNot Nothing Then
                RalsaLorInterface.logString("updateButtonStatus, exception=," & ex.Message)
            End If
        End Try
        ' Recorded even when updating the button failed.
        connectionState = connected
    End Sub
    ''' <summary>
    ''' Creates the interface and attaches its handlers on first use, then shows the login prompt if
    ''' there is no session, and returns True only if a session is running afterwards. With
    ''' m_UserCancelled set, LoginPrompt returns at once and this returns False.
    ''' </summary>
    Private Function RalsaLorConnected() As Boolean
        Try
            RalsaLorConnected = False
            If RalsaLorConnection Is Nothing Then
                RalsaLorConnection = New RalsaLorInterface
                AddHandler RalsaLorInterface.ConnectionEvent, AddressOf Me.connectionStateChanged
                AddHandler RalsaLorInterface.OrderEnabledEvent, AddressOf Me.orderEnabledStateChanged
            End If
            If RalsaLorConnection IsNot Nothing Then
                If RalsaLorInterface.isConnected = False Then
                    RalsaLorInterface.LoginPrompt()
                End If
                If RalsaLorInterface.isConnected Then
                    RalsaLorConnected = True
                End If
            Else
                MsgBox("Error creating RalsaLorInterface...")
            End If
        Catch ex As Exception
            MsgBox("Error creating RalsaLorInterface..." & ex.Message())
        End Try
    End Function
    ''' <summary>
    ''' Toggles the connection: logs out when connected, otherwise prompts for login. After logout
    ''' the interface and its handlers are dropped and the next click creates new ones.
    ''' </summary>
    Private Sub statusButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles statusButton.Click
        If RalsaLorConnection Is Nothing Then
            ShowWebServerDownMsg = False 'if we're going to show the login prompt, we know the server is up, so dont show the down msg box
            updateButtonStatus(RalsaLorConnected())
        Else
            If RalsaLorInterface.isConnected Then
                ' Cleared before CloseConnection, whose ConnectionEvent reaches
                ' connectionStateChanged while the handlers are still attached, so an intentional
                ' logout shows no server-down message.
                ShowWebServerDownMsg = False
                RalsaLorInterface.CloseConnection()
                RemoveHandler RalsaLorInterface.ConnectionEvent, AddressOf Me.connectionStateChanged
                RemoveHandler RalsaLorInterface.OrderEnabledEvent, AddressOf Me.orderEnabledStateChanged
                RalsaLorConnection = Nothing
            Else
                ' Clearing the cancel flag lets LoginPrompt show the dialog again after an earlier
                ' Cancel.
                Common.m_UserCancelled = False
                updateButtonStatus(RalsaLorConnected())
            End If
        End If
        ' After a login attempt, the server-down message is set up only if a session is now
        ' running, so a later lost connection is reported but a failed login is not. After a
        ' logout the interface is Nothing and the flag stays False.
        If RalsaLorConnection IsNot Nothing Then
            ShowWebServerDownMsg = RalsaLorInterface.isConnected
        End If
    End Sub
    ''' <summary>
    ''' Handles the combo box Change event. With several accounts the 1-based ListIndex maps onto
    ''' the array, so ListIndex 2 picks accounts(1); a single account uses accounts(0). The report
    ''' runs only when excel appears in the lowercased host name after its first character;
    ''' "microsoft excel" gives IndexOf 10. Any exception, including accounts still being Nothing,
    ''' shows a generic error for the chosen account.
    ''' </summary>
    Private Sub FillsReport_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarComboBox) Handles FillsReport.Change
        Dim account As String = "no account found"
        Try
            If RalsaLorConnection IsNot Nothing Then
                If RalsaLorInterface.isConnected = False Then
                    RalsaLorInterface.LoginPrompt()
                End If
                If RalsaLorInterface.isConnected Then
                    If accounts.Length > 0 Then
                        If accounts.Length = 1 Then
                            account = accounts(0)
                        Else
                            account = accounts(Ctrl.ListIndex - 1)
                        End If
                        Dim appName As String
                        appName = LCase(applicationObject.Name)
                        If appName.IndexOf("excel") > 0 Then
                            Dim xlapp As Microsoft.Office.Interop.Excel.Application = CType(applicationObject, Microsoft.Office.Interop.Excel.Application)
                            Dim query As String = "<fillReportQuery>"
                            query = query & "<sessionId>" & RalsaLorInterface.sessionId & "</sessionId><traderAccount>"
                            query = query & account
                            query = query & "</traderAccount></fillReportQuery>"
                            Dim xmld As New System.Xml.XmlDocument
                            If RalsaLorInterface.sendQuery(query, xmld) Then
                                'Scroll thru the fills and write them to the sheet
                                Dim wb As Microsoft.Office.Interop.Excel.Workbook = xlapp.ActiveWorkbook
                                Dim lastSheet As Microsoft.Office.Interop.Excel.Worksheet
                                If wb Is Nothing Then
                                    ' With no workbook open a new one is added, and lastSheet
                                    ' stays Nothing so Excel chooses where the sheet goes.
                                    wb = xlapp.Workbooks.Add
                                    lastSheet = Nothing
                                Else
                                    ' New report sheets go after the last existing sheet.
                                    lastSheet = wb.Worksheets.Item(wb.Worksheets.Count)
                                End If
                                Dim ws As Microsoft.Office.Interop.Excel.Worksheet
                                Dim xmlData As String
                                Dim fillData As String
                                ' Next row to write. Example: three fills give a header in row 1,
                                ' data in rows 2 to 4, and an end count of 5.
                                Dim fillDataRowCnt As Integer = 1
                                Dim fillReportName As String = "Fills for " & account
                                Dim firstPass As Boolean = True
                                Dim col As Integer
                                For Each node As System.Xml.XmlNode In xmld.DocumentElement.ChildNodes
                                    xmlData = LCase(node.Name)
                                    If xmlData = "fillreport" Then
                                        Try
                                            ' A sheet already named for the account is reused and
                                            ' emptied; Worksheets throws when it is missing, and
                                            ' the Catch turns that into Nothing so a new sheet is
                                            ' added. Excel limits sheet names to 31 characters, so
                                            ' a longer name makes the Name assignment throw into
                                            ' the outer Catch.
                                            ws = wb.Worksheets(fillReportName)
                                            ws.UsedRange.Clear()
                                        Catch
                                            ws = Nothing
                                        End Try
                                        If ws Is Nothing Then
                                            ws = wb.Worksheets.Add(, lastSheet)
                                            ws.Name = fillReportName
                                        End If
                                        If ws IsNot Nothing Then
                                            ' Makes Excel visible and brings the report sheet to
                                            ' the front before any rows are written.
                                            ws.Application.Visible = True
                                            ws.Activate()
                                            For Each childNode As System.Xml.XmlNode In node.ChildNodes
                                                If LCase(childNode.Name) = "filldata" Then
                                                    'might need to write a header. It could work better to write a header when a record is added
                                                    If firstPass Then
                                                        ' Header names come from the first fillData only;
                                                        ' later rows are written by position, so their
                                                        ' columns line up only when every fillData lists its
                                                        ' children in the same order.
                                                        col = 1
                                                        For Each subnode As System.Xml.XmlNode In childNode.ChildNodes
                                                            xmlData = subnode.Name
                                                            ws.Cells(fillDataRowCnt, col) = xmlData
                                                            col = col + 1
                                                        Next
                                                        fillDataRowCnt = fillDataRowCnt + 1
                                                        firstPass = False
                                                    End If

                                                    col = 1
                                                    For Each subnode As System.Xml.XmlNode In childNode.ChildNodes
                                                        fillData = subnode.InnerText
                                                        ws.Cells(fillDataRowCnt, col) = fillData
                                                        col = col + 1
                                                    Next
                                                    fillDataRowCnt = fillDataRowCnt + 1
                                                End If
                                            Next
                                        Else
                                            RalsaLorConnection.logMsgBox("FillsReport_Click, Error creating worksheet for " & fillReportName, MsgBoxStyle.OkOnly, Nothing)
                                        End If
                                    End If
                                Next
                                ' A count still at 1 means no fillData element was written.
                                If fillDataRowCnt = 1 Then
                                    RalsaLorConnection.logMsgBox("FillsReport_Click, There are no Fills for Account: " & account, MsgBoxStyle.OkOnly, Nothing)
                                End If
                            Else
                                MsgBox("FillsReport_Click, There are no Fills for Account: " & account)
                            End If
                        Else
                            RalsaLorInterface.logString("FillsReport_Click, appname =, " & appName & ", not excel")
                        End If
                    Else
                        RalsaLorInterface.logString("FillsReport_Click, no account data")
                    End If

                End If
            End If
        Catch ex As Exception
            MsgBox("Error getting Fill info for account: " & account)
        End Try
    End Sub
    ''' <summary>
    ''' Only flips the shared flag; the OrderEnabledEvent raised by its setter reaches
    ''' orderEnabledStateChanged, which updates the button.
    ''' </summary>
    Private Sub updateOrdersEnabled(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles ordersEnabled.Click
        If RalsaLorConnection IsNot Nothing Then
            RalsaLorInterface.ordersEnabled = Not RalsaLorInterface.ordersEnabled
        End If
    End Sub
    Private Sub updateOrdersStatus(ByVal status As Boolean)
        If status Then
            ordersEnabled.TooltipText = "Orders Enabled"
            ordersEnabled.FaceId = 264
        Else
            ordersEnabled.TooltipText = "Orders Disabled "
            ordersEnabled.FaceId = 225
        End If
    End Sub
    ''' <summary>
    ''' Runs on whichever thread set RalsaLorInterface.ordersEnabled, since the setter raises the
    ''' event directly.
    ''' </summary>
    Private Sub orderEnabledStateChanged(ByVal sender As System.Object, ByVal e As OrderEnabledEventArgs)
        updateOrdersStatus(e.orderEnabled)
        If RalsaLorConnection IsNot Nothing Then
            RalsaLorInterface.logString("orderEnabledStateChanged, orderEnabled=," & Str(e.orderEnabled))
        End If
    End Sub

    ''' <summary>
    ''' Example results: "Connected: SessionID=abc" or "Not Connected SessionID=". Calling it may
    ''' show the login prompt.
    ''' </summary>
    Public Function StatusStr() As String
        Dim statusParts() As String = Status()
        StatusStr = statusParts(0) + " SessionID=" + statusParts(1)
    End Function
    ''' <summary>
    ''' Element 0 is the state text, element 1 the session id (empty when not connected). May show
    ''' the login prompt through RalsaLorConnected.
    ''' </summary>
    Public Function Status() As String()
        Dim mystatus() As String = {"Not Connected", ""}
        If RalsaLorConnected() Then
            mystatus(0) = "Connected:"
            mystatus(1) = RalsaLorInterface.sessionId
        End If
        Return mystatus
    End Function

    ''' <summary>
    ''' Returns the one-element placeholder when no session can be set up, which may involve the
    ''' login prompt, and otherwise the interface's account list.
    ''' </summary>
    Private Function getAccounts() As String()
        On Error Resume Next
        Dim noAccounts() As String = {"No Accounts Found"}
        getAccounts = noAccounts
        If RalsaLorConnected() Then
            Return RalsaLorConnection.getAccounts()
        End If
        Return getAccounts
    End Function

End Class
