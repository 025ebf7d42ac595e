' Stand-in for the connector library: a server registers at its gateway over TCP by sending its
' program ID as a line, then serves each line that arrives as a call of the method of that name.

Public Class SAPServerHost
    Friend pServers As New List(Of SAPServer)

    Public Sub Start()
        For Each lServer As SAPServer In pServers
            lServer.Register()
        Next
    End Sub

    Public Sub [Stop]()
        For Each lServer As SAPServer In pServers
            lServer.Stop()
        Next
    End Sub
End Class

Public Class SAPServer
    Public Event ConnectionError(ByVal iServer As SAPServer, ByVal iMessage As String)
    Private pProgramID As String
    Private pGatewayHost As String
    Private pGatewayService As String
    Private pClient As TcpClient
    Private pThread As Threading.Thread
    Private pStopped As Boolean

    Public Sub New(ByVal iArgs() As String, ByVal iHost As SAPServerHost)
        For Each lArg As String In iArgs
            Select Case Left(lArg, 2)
                Case "-a" : pProgramID = Mid(lArg, 3)
                Case "-g" : pGatewayHost = Mid(lArg, 3)
                Case "-x" : pGatewayService = Mid(lArg, 3)
            End Select
        Next
        iHost.pServers.Add(Me)
    End Sub

    Friend Sub Register()
        Connect()
        pThread = New Threading.Thread(AddressOf Serve)
        pThread.IsBackground = True
        pThread.Start()
    End Sub

    Private Sub Connect()
        Try
            ' sapgwNN is port 33NN; a plain number is the port itself.
            Dim lPort As Integer = If(pGatewayService.StartsWith("sapgw"), 3300 + CInt(Mid(pGatewayService, 6)), CInt(pGatewayService))
            Dim lClient As New TcpClient(pGatewayHost, lPort)
            Dim lWriter As New StreamWriter(lClient.GetStream())
            lWriter.WriteLine(pProgramID)
            lWriter.Flush()
            pClient = lClient
        Catch ex As Exception
            RaiseEvent ConnectionError(Me, "Gateway " & pGatewayHost & " " & pGatewayService & ": " & ex.Message)
        End Try
    End Sub

    Private Sub Serve()
        Do Until pStopped
            Dim lClient As TcpClient = pClient
            If lClient Is Nothing Then
                Threading.Thread.Sleep(3000)
                If Not pStopped Then Connect()
            Else
                Try
                    Dim lReader As New StreamReader(lClient.GetStream())
                    Dim lWriter As New StreamWriter(lClient.GetStream())
                    Dim lLine As String = lReader.ReadLine()
                    Do Until lLine Is Nothing
                        lWriter.WriteLine(CallFunction(lLine))
                        lWriter.Flush()
                        If pStopped Then Exit Do
                        lLine = lReader.ReadLine()
                    Loop
                Catch ex As Exception
                End Try
                lClient.Close()
                pClient = Nothing
                If Not pStopped Then RaiseEvent ConnectionError(Me, "Connection to gateway " & pGatewayHost & " lost")
            End If
        Loop
        If pClient IsNot Nothing Then pClient.Close()
    End Sub

    Private Function CallFunction(ByVal iName As String) As String
        Dim lMethod As MethodInfo = Me.GetType().GetMethod(iName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        If lMethod Is Nothing Then Return "ERROR: no function " & iName
        Try
            Return If(lMethod.Invoke(Me, Nothing), "OK").ToString()
        Catch ex As TargetInvocationException
            Return "ERROR: " & ex.InnerException.Message
        End Try
    End Function

    ' From inside a call the answer is still sent; the serving loop closes the connection after it.
    Public Sub [Stop]()
        pStopped = True
        Dim lClient As TcpClient = pClient
        If lClient IsNot Nothing AndAlso Threading.Thread.CurrentThread IsNot pThread Then lClient.Close()
    End Sub
End Class
