' Stand-in for the Extensibility interop assembly: the add-in interface that Office calls on a COM
' add-in. Only the members that TorneTor and the Excel stand-in use are here.
Namespace Extensibility

    Public Enum ext_ConnectMode
        ext_cm_Startup = 1
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As System.Array)
        Sub OnAddInsUpdate(ByRef custom As System.Array)
        Sub OnStartupComplete(ByRef custom As System.Array)
        Sub OnBeginShutdown(ByRef custom As System.Array)
    End Interface

End Namespace
