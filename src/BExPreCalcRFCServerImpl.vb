Namespace Global.BExPreCalcRFCServer
    ''' <summary>
    ''' The RFC server that the service builds for each configured server. Its public methods are
    ''' the RFC functions that the gateway calls.
    ''' </summary>
    Public Class BExPreCalcRFCServerImpl
        Inherits SAP.Connector.SAPServer

        Public pInstanceName As String
        Public Event TraceStepEvent(ByVal iInstance As BExPreCalcRFCServerImpl, ByVal Messagenr As Integer, ByVal [Class] As String, ByVal Message As String, ByVal Params() As String)
        Public Event ClearLogEvent()
        Public Event StopHost(ByVal iInstance As BExPreCalcRFCServerImpl)

        Public Sub New(ByVal iArgs() As String, ByVal iHost As SAP.Connector.SAPServerHost)
            MyBase.New(iArgs, iHost)
        End Sub

        ''' <summary>
        ''' Connection errors of the base are raised as trace steps of class E, number 618.
        ''' </summary>
        Public Sub AddHandlers()
            AddHandler ConnectionError, AddressOf TraceConnectionError
        End Sub

        Private Sub TraceConnectionError(ByVal iServer As SAP.Connector.SAPServer, ByVal iMessage As String)
            RaiseEvent TraceStepEvent(Me, 618, "E", iMessage, New String() {pInstanceName})
        End Sub

        Public Sub ClearLog()
            RaiseEvent TraceStepEvent(Me, 619, "I", "ClearLog called", New String() {pInstanceName})
            RaiseEvent ClearLogEvent()
        End Sub

        Public Sub StopServer()
            RaiseEvent TraceStepEvent(Me, 619, "I", "StopServer called", New String() {pInstanceName})
            RaiseEvent StopHost(Me)
        End Sub
    End Class
End Namespace
