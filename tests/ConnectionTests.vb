Imports System.Threading
Imports System.Windows.Forms
Imports TorneTor.RalsaLor
Imports Xunit

Public Class ConnectionTests
    Inherits ServerTest

    <Fact>
    Public Sub LoginPromptUsesTheDialogThenTheCachedLogin()
        Server.Stop()
        ' Stopping the server first means this login can only go through the dialog. The helper
        ' thread restarts the server and fills in the dialog. It runs on its own thread because
        ' LoginPrompt blocks the test thread until the dialog closes.
        Dim user As New Thread(Sub() FillLogin(DialogAfterServerRestart(), "secret", True))
        user.Start()
        Assert.True(RalsaLorInterface.LoginPrompt())
        ' Join ensures the helper thread has finished before the connection state is checked.
        user.Join()
        Assert.True(RalsaLorInterface.isConnected)
        ' The first session id is kept so the test can show that the later login opens a new
        ' session.
        Dim firstSession As String = RalsaLorInterface.sessionId

        RalsaLorInterface.CloseConnection()
        Assert.False(RalsaLorInterface.isConnected)
        ' No helper thread is answering a dialog this time, so this call has to succeed from the
        ' login cached by the first call. A dialog here would leave the test waiting.
        Assert.True(RalsaLorInterface.LoginPrompt())
        ' The cached login still opens a fresh server session, so the session id differs.
        Assert.NotEqual(firstSession, RalsaLorInterface.sessionId)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheMessageAndTheDialogAgainUntilCancel()
        Server.Stop()
        ' The message is written on the helper thread and only read after Join, which orders the
        ' write before the read.
        Dim message As String = Nothing
        ' The helper thread enters a wrong password, closes the resulting message and captures its
        ' text, then closes the reshown dialog with an empty password and False, which ends the
        ' loop.
        Dim user As New Thread(Sub()
                                   FillLogin(DialogAfterServerRestart(), "wrong", True)
                                   message = CloseMessage()
                                   FillLogin(WaitFor(Function(f) TypeOf f Is LoginWindow), "", False)
                               End Sub)
        user.Start()
        Assert.False(RalsaLorInterface.LoginPrompt())
        user.Join()
        Assert.Equal("Login failed - Unknown user or wrong password", message)
        ' Closing the reshown dialog sets the shared m_UserCancelled flag, and the next
        ' LoginPrompt relies on it.
        Assert.True(Common.m_UserCancelled)
        ' Once cancelled, no dialog and no login until the flag is reset.
        Assert.False(RalsaLorInterface.LoginPrompt())
    End Sub

    <Fact>
    Public Sub PollingRaisesPriceUpdatesAndOneSummaryEventAPoll()
        Dim bids As New List(Of String)
        Dim polls As Integer = 0
        ' Each PriceUpdate carries the tradable id and an XML node. The bid text is recorded so
        ' the order of the updates can be compared.
        Dim onPrice As PricesEventHandler = Sub(s, e) bids.Add(e.tradeableID & " " & e.node.SelectSingleNode("bid").InnerText)
        ' The counter is changed with Interlocked because the events arrive asynchronously while
        ' Eventually reads it on the test thread.
        Dim onPoll As UpdatePricesEventHandler = Sub(s, e) Interlocked.Increment(polls)
        ' The events are reached through the type, so the handlers are removed in Finally;
        ' otherwise they would keep firing in later tests.
        AddHandler RalsaLorInterface.PriceUpdate, onPrice
        AddHandler RalsaLorInterface.UpdatePricesEvent, onPoll
        Try
            LogInWithFtsePrices()
            ' The first poll after subscribing delivers the initial bid of 5000 and exactly one
            ' summary event.
            Assert.True(Eventually(Function() polls = 1))
            Server.Command("price FTSE-DEC bid=4999.5")
            Assert.True(Eventually(Function() polls = 2))
            ' The changed bid adds one PriceUpdate and one summary event, giving "FTSE-DEC 5000"
            ' then "FTSE-DEC 4999.5". An extra entry would mean an unchanged price was raised
            ' again.
            Assert.Equal({"FTSE-DEC 5000", "FTSE-DEC 4999.5"}, bids)
        Finally
            RemoveHandler RalsaLorInterface.PriceUpdate, onPrice
            RemoveHandler RalsaLorInterface.UpdatePricesEvent, onPoll
        End Try
    End Sub

    <Fact>
    Public Sub ASlowHandlerHoldsTheNextPollBack()
        Dim seen As New List(Of String)
        Dim started As Integer = 0
        Dim onPrice As PricesEventHandler = Sub(s, e)
                                                ' The bid is read before and after a 1.5 s sleep.
                                                ' Equal halves in each entry show the delivered node
                                                ' did not change while the handler was still
                                                ' running.
                                                Dim first As String = e.node.SelectSingleNode("bid").InnerText
                                                Interlocked.Increment(started)
                                                Thread.Sleep(1500)
                                                SyncLock seen
                                                    seen.Add(first & " " & e.node.SelectSingleNode("bid").InnerText)
                                                End SyncLock
                                            End Sub
        AddHandler RalsaLorInterface.PriceUpdate, onPrice
        Try
            LogInWithFtsePrices()
            ' Waiting for started = 1 ensures the first handler is inside its sleep before the
            ' price changes.
            Assert.True(Eventually(Function() started = 1))
            Server.Command("price FTSE-DEC bid=4999.5")
            Assert.True(Eventually(Function() seen.Count = 2))
            ' The second update, 4999.5, is recorded whole and after the first, so the next poll
            ' waited for the slow handler to return.
            Assert.Equal({"5000 5000", "4999.5 4999.5"}, seen)
        Finally
            RemoveHandler RalsaLorInterface.PriceUpdate, onPrice
        End Try
    End Sub

    ''' <summary>
    ''' Logs in, then subscribes to FTSE-DEC prices under the current session id. Both price tests
    ''' need this subscription before any PriceUpdate is raised.
    ''' </summary>
    Private Shared Sub LogInWithFtsePrices()
        Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
        Dim reply As New Xml.XmlDocument
        Assert.True(RalsaLorInterface.sendQuery("<priceSubscribeQuery><sessionId>" & RalsaLorInterface.sessionId &
            "</sessionId><subscriptionId>FTSE-DEC</subscriptionId><tradableIDs>FTSE-DEC</tradableIDs></priceSubscribeQuery>", reply))
    End Sub

    <Fact>
    Public Sub StoppedServerEndsPollingAndRaisesDisconnect()
        Dim states As New List(Of Boolean)
        Dim onConnection As ConnectionEventHandler = Sub(s, e) states.Add(e.connected)
        Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
        ' The handler is attached after login, so the login's own connection event is not recorded
        ' and only the disconnect should appear.
        AddHandler RalsaLorInterface.ConnectionEvent, onConnection
        Try
            Server.Stop()
            Assert.True(Eventually(Function() states.Count > 0))
            ' A single False shows that losing the server raises one disconnect and that polling
            ' stops rather than reporting it again.
            Assert.Equal({False}, states)
            Assert.False(RalsaLorInterface.isConnected)
        Finally
            RemoveHandler RalsaLorInterface.ConnectionEvent, onConnection
        End Try
    End Sub

    <Fact>
    Public Sub LogKeyWritesQueriesToTheDatedLogFile()
        ' Setting enabled to "true" under this current-user key turns query logging on. The key is
        ' deleted in Finally so other tests run without it.
        Const keyPath As String = "SOFTWARE\JavaSoft\Prefs\ralsalor\pts_test\System\ExcelLog"
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath).SetValue("enabled", "true")
        Try
            ' getAccounts and getOrderTypes are instance members, while login and session state
            ' are reached through the type.
            Dim connection As New RalsaLorInterface
            Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
            connection.getAccounts()
            ' The non-ASCII exchange name checks that the text reaches the log unchanged.
            connection.getOrderTypes("exchange", "Zürich Ω")
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(keyPath)
        End Try
        Dim lines As String() = IO.File.ReadAllLines(LogFile("logFile"))
        ' The dated file may hold earlier runs from the same day, so only lines after the last
        ' "Logging file opened" entry are searched.
        Dim opened As Integer = Array.FindLastIndex(lines, Function(l) l.EndsWith(",OpenFile, Logging file opened"))
        Assert.True(opened >= 0)
        Assert.Contains(lines.Skip(opened), Function(l) l.EndsWith(",sendQuery,<accountQuery><sessionId>" & RalsaLorInterface.sessionId & "</sessionId></accountQuery>"))
        Assert.Contains(lines.Skip(opened), Function(l) l.Contains("<exchange>Zürich Ω</exchange>"))
    End Sub

    <Fact>
    Public Sub ALogFileThatOnlyOpensReadOnlyIsLeftAsItIs()
        Dim file As String = LogFile("readOnly")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "kept" & vbCrLf)
        Try
            ' This read handle, shared only for reading, blocks writing. The logging object must
            ' append and close without changing the file's contents.
            Using reader As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim log As New logging("readOnly")
                log.append("a line")
                log.CloseFile()
            End Using
            Assert.Equal("kept" & vbCrLf, IO.File.ReadAllText(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    Private Shared Function LogFile(ByVal name As String) As String
        ' Now is read once so that the year, month and day come from the same instant.
        Dim day As Date = Now
        ' The path is Personal\PATSlog\year-month-day-name.csv, with the month zero-padded and the
        ' day not: month 3, day 5 gives "03-5".
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PATSlog",
                               day.Year & "-" & day.Month.ToString("00") & "-" & day.Day & "-" & name & ".csv")
    End Function

End Class
