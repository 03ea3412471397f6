Imports System.Threading
Imports System.Windows.Forms
Imports TorneTor.RalsaLor
Imports Xunit

Public Class ConnectionTests
    Inherits ServerTest

    ''' <summary>
    ''' With the server down, a cached login fails with a message, so LoginPrompt shows the dialog
    ''' whether or not an earlier test logged in; the server is back before the user answers it.
    ''' </summary>
    Private Shared Function DialogAfterServerRestart() As Form
        Dim first As Form = WaitFor(Function(f) TypeOf f Is LoginWindow Or f.GetType().Name = "MessageBoxForm")
        If TypeOf first IsNot LoginWindow Then CloseMessage()
        StartServer()
        Return WaitFor(Function(f) TypeOf f Is LoginWindow)
    End Function

    <Fact>
    Public Sub LoginPromptUsesTheDialogThenTheCachedLogin()
        Server.Stop()
        Dim user As New Thread(Sub() FillLogin(DialogAfterServerRestart(), "secret", True))
        user.Start()
        Assert.True(RalsaLorInterface.LoginPrompt())
        user.Join()
        Assert.True(RalsaLorInterface.isConnected)
        Dim firstSession As String = RalsaLorInterface.sessionId

        RalsaLorInterface.CloseConnection()
        Assert.False(RalsaLorInterface.isConnected)
        Assert.True(RalsaLorInterface.LoginPrompt())
        Assert.NotEqual(firstSession, RalsaLorInterface.sessionId)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheMessageAndTheDialogAgainUntilCancel()
        Server.Stop()
        Dim message As String = Nothing
        Dim user As New Thread(Sub()
                                   FillLogin(DialogAfterServerRestart(), "wrong", True)
                                   message = CloseMessage()
                                   FillLogin(WaitFor(Function(f) TypeOf f Is LoginWindow), "", False)
                               End Sub)
        user.Start()
        Assert.False(RalsaLorInterface.LoginPrompt())
        user.Join()
        Assert.Equal("Login failed - Unknown user or wrong password", message)
        Assert.True(Common.m_UserCancelled)
        ' Once cancelled, no dialog and no login until the flag is reset.
        Assert.False(RalsaLorInterface.LoginPrompt())
    End Sub

    <Fact>
    Public Sub PollingRaisesPriceUpdatesAndOneSummaryEventAPoll()
        Dim bids As New List(Of String)
        Dim polls As Integer = 0
        Dim onPrice As PricesEventHandler = Sub(s, e) bids.Add(e.tradeableID & " " & e.node.SelectSingleNode("bid").InnerText)
        Dim onPoll As UpdatePricesEventHandler = Sub(s, e) Interlocked.Increment(polls)
        AddHandler RalsaLorInterface.PriceUpdate, onPrice
        AddHandler RalsaLorInterface.UpdatePricesEvent, onPoll
        Try
            Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
            Dim reply As New Xml.XmlDocument
            Assert.True(RalsaLorInterface.sendQuery("<priceSubscribeQuery><sessionId>" & RalsaLorInterface.sessionId &
                "</sessionId><subscriptionId>FTSE-DEC</subscriptionId><tradableIDs>FTSE-DEC</tradableIDs></priceSubscribeQuery>", reply))
            Assert.True(Eventually(Function() polls = 1))
            Server.Command("price FTSE-DEC bid=4999.5")
            Assert.True(Eventually(Function() polls = 2))
            Assert.Equal({"FTSE-DEC 5000", "FTSE-DEC 4999.5"}, bids)
        Finally
            RemoveHandler RalsaLorInterface.PriceUpdate, onPrice
            RemoveHandler RalsaLorInterface.UpdatePricesEvent, onPoll
        End Try
    End Sub

    <Fact>
    Public Sub StoppedServerEndsPollingAndRaisesDisconnect()
        Dim states As New List(Of Boolean)
        Dim onConnection As ConnectionEventHandler = Sub(s, e) states.Add(e.connected)
        Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
        AddHandler RalsaLorInterface.ConnectionEvent, onConnection
        Try
            Server.Stop()
            Assert.True(Eventually(Function() states.Count > 0))
            Assert.Equal({False}, states)
            Assert.False(RalsaLorInterface.isConnected)
        Finally
            RemoveHandler RalsaLorInterface.ConnectionEvent, onConnection
        End Try
    End Sub

    <Fact>
    Public Sub LogKeyWritesQueriesToTheDatedLogFile()
        Const keyPath As String = "SOFTWARE\\JavaSoft\\Prefs\\ralsalor\\pts_test\\System\\ExcelLog"
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath).SetValue("enabled", "true")
        Try
            Dim connection As New RalsaLorInterface
            Assert.True(LoggedIn(AddressOf RalsaLorInterface.LoginPrompt))
            connection.getAccounts()
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(keyPath)
        End Try
        Dim day As Date = Now
        Dim file As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PATSlog",
                                             day.Year & "-" & day.Month.ToString("00") & "-" & day.Day & "-logFile.csv")
        Dim lines As String() = IO.File.ReadAllLines(file)
        Dim opened As Integer = Array.FindLastIndex(lines, Function(l) l.EndsWith(",OpenFile, Logging file opened"))
        Assert.True(opened >= 0)
        Assert.Contains(lines.Skip(opened), Function(l) l.EndsWith(",sendQuery,<accountQuery><sessionId>" & RalsaLorInterface.sessionId & "</sessionId></accountQuery>"))
    End Sub

End Class
