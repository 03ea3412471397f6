' Declares the delegate signatures for RalsaLor price, position, order and connection events, and
' the codes that say whether an order update adds, changes or removes an order.
Imports System


Namespace RalsaLor
#Region "Event definitions"
    Public Delegate Sub PricesEventHandler(ByVal sender As Object, ByVal e As PriceEventArgs)
    Public Delegate Sub PositionEventHandler(ByVal sender As Object, ByVal e As PositionEventArgs)
    Public Delegate Sub OrderUpdateEventHandler(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
    Public Delegate Sub OrderEnabledEventHandler(ByVal sender As Object, ByVal e As OrderEnabledEventArgs)
    ''' <summary>
    ''' The three Update handlers take a plain EventArgs, so they only signal that something changed
    ''' and pass no data with it.
    ''' </summary>
    Public Delegate Sub UpdatePricesEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub UpdatePositionEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub UpdateOrderEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub ConnectionEventHandler(ByVal sender As Object, ByVal e As ConnectionEventArgs)
#End Region

    Public Enum orderUpdateType As Integer
        NewOrder = 1
        ChangedOrder = 2
        RemovedOrder = 3
    End Enum

End Namespace
