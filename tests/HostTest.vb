Imports ExcelStandIn

''' <summary>
''' A test that runs typed commands in the Excel stand-in, with TorneTor loaded.
''' </summary>
Public MustInherit Class HostTest
    Inherits ServerTest

    Protected ReadOnly excel As New Host

    Public Overrides Sub Dispose()
        excel.Quit()
        MyBase.Dispose()
    End Sub

    Protected Shared Function Lines(ParamArray text As String()) As String
        Return String.Join(Environment.NewLine, text)
    End Function

    ''' <summary>
    ''' Logs in through the Status button and enables orders.
    ''' </summary>
    Protected Sub LogInWithOrders()
        LoggedIn(Function() excel.Run("click Status"))
        excel.Run("vba SELROBEX_ordersEnabled True")
    End Sub

    Protected Function Cell(ByVal row As Integer, ByVal column As Integer) As Object
        excel.Run("sheet")
        Return excel.Application.ActiveWorkbook.ActiveSheet.Cells(row, column)
    End Function
End Class
