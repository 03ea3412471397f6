' Event argument types for the update, connection and order-enable events that RalsaLorInterface
' raises. It keeps one shared instance of each and overwrites the public fields before every
' raise, so a handler should copy what it needs before returning.
Option Explicit On
Imports System.Xml
Namespace RalsaLor

    Public Class PriceEventArgs
        Inherits EventArgs
        Public tradeableID As String
        Public node As XmlNode
    End Class

    Public Class PositionEventArgs
        Inherits EventArgs
        Public tradeableID As String
        Public account As String
        Public node As Xml.XmlNode
    End Class

    Public Class ConnectionEventArgs
        Inherits EventArgs
        Public connected As Boolean
        Public sessionID As String
    End Class

    Public Class OrderEnabledEventArgs
        Inherits EventArgs
        Public orderEnabled As Boolean
    End Class

    Public Class OrderUpdateEventArgs
        Inherits EventArgs
        Public subscr As String
        Public orderEventType As orderUpdateType
        Public node As XmlNode
        Public OrderId, TempId As String
    End Class
End Namespace
