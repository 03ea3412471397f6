Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TorneTor.RalsaLor

''' <summary>
''' Each test starts with no connection, no event handlers, orders disabled, the default poll
''' interval, Common.m_UserCancelled reset and a RalsaLor server stand-in fresh from its data file,
''' always on the same loopback port so that the login that RalsaLorInterface caches stays good.
''' </summary>
Public MustInherit Class ServerTest
    Implements IDisposable

    Protected Shared ReadOnly Port As Integer = FreePort()
    Protected Shared Server As RalsaLorServer.Server

    Public Sub New()
        ' Handlers of add-ins and servers that earlier tests left behind are dropped.
        For Each handlers In GetType(RalsaLorInterface).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(f) GetType([Delegate]).IsAssignableFrom(f.FieldType))
            handlers.SetValue(Nothing, Nothing)
        Next
        RalsaLorInterface.CloseConnection()
        Common.m_UserCancelled = False
        RalsaLorInterface.ordersEnabled = False
        RalsaLorInterface.timerInterval = 500
        StartServer()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        RalsaLorInterface.CloseConnection()
        Server.Stop()
    End Sub

    Protected Shared Sub StartServer()
        Server = New RalsaLorServer.Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml"))
        Server.Start(Port)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' With the server down, a cached login fails with a message, so LoginPrompt shows the dialog
    ''' whether or not an earlier test logged in; the server is back before the user answers it.
    ''' </summary>
    Protected Shared Function DialogAfterServerRestart() As Form
        Dim first As Form = WaitFor(Function(f) TypeOf f Is LoginWindow Or f.GetType().Name = "MessageBoxForm")
        If TypeOf first IsNot LoginWindow Then CloseMessage()
        StartServer()
        Return WaitFor(Function(f) TypeOf f Is LoginWindow)
    End Function

    ''' <summary>
    ''' Runs login, and fills the login dialog as a user would if it shows: user "trader" with
    ''' password "secret" on the test port. Returns what login returned.
    ''' </summary>
    Protected Shared Function LoggedIn(Of T)(ByVal login As Func(Of T)) As T
        Dim done As Boolean = False
        Dim user As New Thread(Sub()
                                   Dim dialog = WaitFor(Function(f) TypeOf f Is LoginWindow, Function() done)
                                   If dialog IsNot Nothing Then FillLogin(dialog, "secret", True)
                               End Sub)
        user.Start()
        LoggedIn = login()
        done = True
        user.Join()
    End Function

    Protected Shared Sub FillLogin(ByVal dialog As Form, ByVal password As String, ByVal pressLogin As Boolean)
        dialog.Invoke(Sub()
                          dialog.Controls("UserName").Text = "trader"
                          dialog.Controls("Password").Text = password
                          dialog.Controls("Port").Text = CStr(Port)
                          CType(dialog.Controls(If(pressLogin, "Login", "Cancel")), Button).PerformClick()
                      End Sub)
    End Sub

    ''' <summary>
    ''' Waits for a shown window that matches, until stop says so or 20 seconds pass.
    ''' </summary>
    Protected Shared Function WaitFor(ByVal match As Func(Of Form, Boolean), Optional ByVal [stop] As Func(Of Boolean) = Nothing) As Form
        Dim until As Date = Now.AddSeconds(20)
        Do While Now < until And Not ([stop] IsNot Nothing AndAlso [stop]())
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If f.Visible And f.IsHandleCreated AndAlso match(f) Then Return f
                Next
            Catch ex As InvalidOperationException
                ' The list changed while it was read.
            End Try
            Thread.Sleep(50)
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Waits for a message box, closes it and gives its text.
    ''' </summary>
    Protected Shared Function CloseMessage() As String
        Dim box As Form = WaitFor(Function(f) f.GetType().Name = "MessageBoxForm")
        If box Is Nothing Then Return Nothing
        CloseMessage = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        box.Invoke(Sub() box.Close())
    End Function

    ''' <summary>
    ''' Runs the action while a user closes the message box that it shows; gives the message.
    ''' </summary>
    Protected Shared Function MessageOf(ByVal action As Action) As String
        Dim message As String = Nothing
        Dim user As New Thread(Sub() message = CloseMessage())
        user.Start()
        action()
        user.Join()
        Return message
    End Function

    ''' <summary>
    ''' Waits up to 10 seconds for the condition; polling runs every 500 ms.
    ''' </summary>
    Protected Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(10)
        Do Until condition()
            If Now > until Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

End Class
