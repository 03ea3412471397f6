Imports Microsoft.Office.Core
Imports Xunit

''' <summary>
''' Starts a new Excel instance with a workbook, loads the add-in through its COM registration and
''' drives the host's startup calls in order. It then checks the toolbar built with no connection
''' made, runs the shutdown calls and checks that the bar is left with no controls.
''' </summary>
Public Class ToolbarTests

    <Fact>
    Public Sub LoadBuildsTheBarAndUnloadRemovesIt()
        Dim app As New Microsoft.Office.Interop.Excel.Application
        app.Workbooks.Add()
        Dim addIn As Extensibility.IDTExtensibility2 = CType(CreateObject("TorneTor.Connect"), Extensibility.IDTExtensibility2)
        Dim custom As System.Array = New Object() {}
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addIn.OnStartupComplete(custom)

        ' Copying the controls into a list lets Single pick each one by its tag.
        Dim controls As New List(Of CommandBarControl)
        For Each c As CommandBarControl In app.CommandBars("RalsaLor").Controls
            controls.Add(c)
        Next
        ' With no connection made, the status button shows while the fills report and orders
        ' buttons stay hidden.
        Dim status = CType(controls.Single(Function(c) c.Tag = "Status"), CommandBarButton)
        Assert.Equal(276, status.FaceId)
        Assert.Equal("RalsaLor Automation: Disconnected", status.TooltipText)
        Assert.True(status.Visible)
        Assert.False(controls.Single(Function(c) c.Tag = "FillsReport").Visible)
        Assert.False(controls.Single(Function(c) c.Tag = "OrdersEnabled").Visible)

        addIn.OnBeginShutdown(custom)
        addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Assert.Empty(app.CommandBars("RalsaLor").Controls)
    End Sub

End Class
