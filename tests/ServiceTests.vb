''' <summary>
''' Reaches the service's protected start, stop and custom command.
''' </summary>
Public Class TestService
    Inherits BExPrecalculationService
    ''' <summary>
    ''' Set after the first OnStop so that Dispose, which always calls StopService, does not stop
    ''' the service a second time after a test has already stopped it.
    ''' </summary>
    Private pStopped As Boolean

    Public Sub Start()
        OnStart(New String() {})
    End Sub

    Public Sub StopService()
        If Not pStopped Then OnStop()
        pStopped = True
    End Sub

    Public Sub Command(ByVal iCommand As Integer)
        OnCustomCommand(iCommand)
    End Sub
End Class

''' <summary>
''' The tests share the trace listeners and the registry, so they stand in one class and run in turn.
''' Each has its own TEMP folder, event log folder and loopback gateway.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private Const pServers As String = "SAP.BusinessExplorer.Analyzer\BW_PRECALC\Servers\"
    ''' <summary>
    ''' The field initializer runs before the constructor body changes TEMP, so the random folder is
    ''' made under the original temporary path.
    ''' </summary>
    Private pFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Dispose uses this to delete only the server subkeys this test added when the key was already
    ''' there, or the whole key when it was not.
    ''' </summary>
    Private pKeyExisted As Boolean = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer") IsNot Nothing
    Private pNames As New List(Of String)
    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port, which GatewayPort reads once the
    ''' listener has started.
    ''' </summary>
    Private pGateway As New TcpListener(IPAddress.Loopback, 0)
    Private pService As New TestService

    Private Class Registration
        Public pProgramID As String
        Public pReader As StreamReader
        Public pWriter As StreamWriter

        ''' <summary>
        ''' One line out, one line back: the server answers each name it reads with exactly one
        ''' line, and AutoFlush sends the name at once.
        ''' </summary>
        Public Function CallFunction(ByVal iName As String) As String
            pWriter.WriteLine(iName)
            Return pReader.ReadLine()
        End Function
    End Class

    Public Sub New()
        Directory.CreateDirectory(pFolder)
        ' TraceLines reads BExPrecalcLog.txt from this folder, so each test sees only its own
        ' trace.
        Environment.SetEnvironmentVariable("TEMP", pFolder)
        ' On Mono, event log entries are then kept as files under this folder, which the
        ' Application log check reads.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & pFolder & "/events")
        pGateway.Start()
    End Sub

    Private Sub Configure(ByVal iName As String, ByVal iProgID As String, ByVal iService As String)
        Dim lKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(pServers & iName)
        lKey.SetValue("PROGID", iProgID)
        lKey.SetValue("GWHOST", "127.0.0.1")
        lKey.SetValue("GWSERVICE", iService)
        pNames.Add(iName)
    End Sub

    Private Function GatewayPort() As String
        Return CType(pGateway.LocalEndpoint, IPEndPoint).Port.ToString()
    End Function

    ''' <summary>
    ''' Fails after ten seconds without a connection, and the receive timeout makes a later ReadLine
    ''' throw instead of hanging. The first line a server sends is its program ID.
    ''' </summary>
    Private Function Accept() As Registration
        Dim lTask = pGateway.AcceptTcpClientAsync()
        Assert.True(lTask.Wait(10000), "no server registered")
        lTask.Result.ReceiveTimeout = 10000
        Dim lRegistration As New Registration With {.pReader = New StreamReader(lTask.Result.GetStream()), .pWriter = New StreamWriter(lTask.Result.GetStream()) With {.AutoFlush = True}}
        lRegistration.pProgramID = lRegistration.pReader.ReadLine()
        Return lRegistration
    End Function

    Private Function TraceLines() As String()
        ' The sharing flags let the file be read while another stream still has it open for
        ' writing.
        Using lReader As New StreamReader(New FileStream(pFolder & "\BExPrecalcLog.txt", FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            ' Empty entries are dropped so a trailing newline leaves no empty last element for
            ' Last() to return.
            Return lReader.ReadToEnd().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    <Fact>
    Public Sub StartRegistersEachServerAtItsGatewayAndStopClosesThem()
        Configure("test1", "PROG1", GatewayPort())
        Configure("test2", "PROG2", GatewayPort())
        pService.Start()
        ' Eight connections are accepted in whatever order they arrive, so they are counted per
        ' program ID: four for each of the two configurations.
        Dim lRegistrations As List(Of Registration) = Enumerable.Range(1, 8).Select(Function(i) Accept()).ToList()
        Assert.Equal(4, lRegistrations.Where(Function(r) r.pProgramID = "PROG1").Count())
        Assert.Equal(4, lRegistrations.Where(Function(r) r.pProgramID = "PROG2").Count())
        Dim lLines As String() = TraceLines()
        Assert.StartsWith("I,610,", lLines(0))
        Assert.Contains(lLines, Function(l) l.StartsWith("I,611,") AndAlso l.EndsWith(",test1"))
        Assert.Contains(lLines, Function(l) l.StartsWith("I,611,") AndAlso l.EndsWith(",test2"))
        Assert.Contains(lLines, Function(l) l.StartsWith("I,613,"))

        pService.StopService()
        lLines = TraceLines()
        Assert.StartsWith("I,614,", lLines(lLines.Length - 2))
        Assert.StartsWith("I,616,", lLines.Last())
        ' A closed connection makes ReadLine return Nothing. One left open would make it throw
        ' after the ten-second receive timeout.
        Assert.All(lRegistrations, Sub(r) Assert.Null(r.pReader.ReadLine()))
    End Sub

    <Fact>
    Public Sub CustomCommand129RefreshesTheTrace()
        pService.Start()
        pService.Command(129)
        Dim lLines As String() = TraceLines()
        Assert.StartsWith("I,615,", lLines(0))
        ' The 610 line written at start is gone, so the trace was started over with a 615 line.
        Assert.DoesNotContain(lLines, Function(l) l.StartsWith("I,610,"))
    End Sub

    <Fact>
    Public Sub UnreachableGatewayIsTracedAndLogged()
        ' With the listener stopped, nothing accepts at the configured port, so every connect
        ' attempt fails.
        pGateway.Stop()
        Configure("test3", "PROG3", GatewayPort())
        pService.Start()
        Dim lLines As String() = TraceLines()
        Assert.Contains(lLines, Function(l) l.StartsWith("E,618,") AndAlso l.EndsWith(",CONTROLLER"))
        Assert.Equal(3, lLines.Count(Function(l) l.StartsWith("E,618,") AndAlso l.EndsWith(",test3")))
        Dim lLog As New EventLog("Application")
        Assert.Contains(lLog.Entries.Cast(Of EventLogEntry)(), Function(e) e.EntryType = EventLogEntryType.Error AndAlso e.Message.StartsWith("E,618,"))
    End Sub

    <Fact>
    Public Sub ClearLogFromTheGatewayRefreshesTheTrace()
        Configure("test4", "PROG4", GatewayPort())
        pService.Start()
        ' ClearLog returns nothing, so the server answers "OK".
        Assert.Equal("OK", Accept().CallFunction("ClearLog"))
        pService.StopService()
        Dim lLines As String() = TraceLines()
        ' ClearLog started the trace over, so only its 615 line comes before the 614 line written
        ' on stop.
        Assert.StartsWith("I,615,", lLines(0))
        Assert.StartsWith("I,614,", lLines(1))
    End Sub

    <Fact>
    Public Sub StopServerStopsOnlyTheControllersOfEachConfiguration()
        ' A name such as sapgw45 stands for port 3345, so subtracting 3300 from the real port
        ' yields a name for the same port, and the gateway gets both forms of service.
        Configure("test5", "PROG5", "sapgw" & (CInt(GatewayPort()) - 3300).ToString())
        Configure("test6", "PROG6", GatewayPort())
        pService.Start()
        Dim lRegistrations As List(Of Registration) = Enumerable.Range(1, 8).Select(Function(i) Accept()).ToList()
        For Each lProgramID As String In {"PROG5", "PROG6"}
            Dim lController As Registration = lRegistrations.First(Function(r) r.pProgramID = lProgramID)
            ' The answer still arrives before the server closes this connection, which the next
            ' ReadLine then shows.
            Assert.Equal("OK", lController.CallFunction("StopServer"))
            Assert.Null(lController.pReader.ReadLine())
            ' Another connection with the same program ID still answers after StopServer.
            Assert.Equal("OK", lRegistrations.Last(Function(r) r.pProgramID = lProgramID).CallFunction("ClearLog"))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pService.StopService()
        ' Trace listeners are shared, so they are cleared before the next test points TEMP at a
        ' new folder.
        Trace.Listeners.Clear()
        pGateway.Stop()
        If pKeyExisted Then
            pNames.ForEach(Sub(n) Registry.ClassesRoot.DeleteSubKeyTree(pServers & n))
        Else
            Registry.ClassesRoot.DeleteSubKeyTree("SAP.BusinessExplorer.Analyzer")
        End If
        Directory.Delete(pFolder, True)
    End Sub
End Class
