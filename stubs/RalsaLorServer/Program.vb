' The RalsaLor server stand-in as a console program: "RalsaLorServer [port]" (7777 by default) serves
' http://localhost:<port>/ralsalorservlet from data.xml beside it, and reads typed commands:
' "price <tradable> <field>=<value> ..." moves a price; "quit" stops it.
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 7777)
        Dim server As New Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml"))
        server.Start(port)
        Console.WriteLine("RalsaLor server stand-in on http://localhost:" & port & "/ralsalorservlet")
        Do
            Dim line As String = Console.ReadLine()
            ' With no input left it serves until it is stopped.
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            If line.Trim() = "quit" Then Exit Do
            If line.Trim() <> "" Then Console.WriteLine(server.Command(line))
        Loop
        server.Stop()
    End Sub
End Module
