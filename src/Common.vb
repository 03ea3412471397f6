''' <summary>
''' State shared by the toolbar add-in, the RTD servers and RalsaLorInterface.
''' </summary>
Public Module Common
    ''' <summary>
    ''' True once the user cancelled the login dialog; no more prompting until it is reset.
    ''' </summary>
    Public m_UserCancelled As Boolean = False
End Module
