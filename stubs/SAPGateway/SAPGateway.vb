' Stand-in for the gateway and the system that calls through it. SAPGateway <port> <program ID>
' <function>... listens on loopback at the port, sends each function to the first server that
' registers with that program ID, prints each answer and exits; other servers are held until then.
Module SAPGateway
    Sub Main(ByVal iArgs() As String)
        Dim lListener As New TcpListener(IPAddress.Loopback, CInt(iArgs(0)))
        Dim lHeld As New List(Of TcpClient)
        lListener.Start()
        Do
            Dim lClient As TcpClient = lListener.AcceptTcpClient()
            Dim lReader As New StreamReader(lClient.GetStream())
            If lReader.ReadLine() = iArgs(1) Then
                Dim lWriter As New StreamWriter(lClient.GetStream())
                For lcount As Integer = 2 To iArgs.Length - 1
                    lWriter.WriteLine(iArgs(lcount))
                    lWriter.Flush()
                    Console.WriteLine(iArgs(lcount) & ": " & If(lReader.ReadLine(), "(connection closed)"))
                Next
                Exit Do
            End If
            lHeld.Add(lClient)
        Loop
    End Sub
End Module
