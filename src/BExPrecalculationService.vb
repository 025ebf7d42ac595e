Imports BExPreCalcRFCServer.BExPreCalcRFCServerImpl
Imports BExPreCalcRFCServer
Imports SAP.Connector
Imports Microsoft.Win32
Public Class BExPrecalculationService
    Inherits System.ServiceProcess.ServiceBase

#Region " Vom Komponenten-Designer generierter Code "

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Komponenten-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungscode nach dem Aufruf von InitializeComponent hinzu

    End Sub
    Private pEventLog As New EventLog

    'UserService überschreibt den Löschvorgang der Komponentenliste, um die Komponenten aufzuräumen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Die Hauptinstanz des Dienstes
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Innerhalb einer Dienstanwendung können mehrere NT-Dienste ausgeführt werden.
        ' Wenn Sie hier mehr als einen Dienst starten möchten, fügen Sie für jeden zu startenden
        ' Dienst ein Objekt in das ServicesToRun-Array ein. Fügen Sie nach dem Erstellen
        ' die Startcodes der einzelnen Dienste mit der statischen Run-Methode hinzu, wie hier gezeigt wird.
        '
        ' ServicesToRun-Array selbst wird Run an das SCM übergeben.

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New BExPrecalculationService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' Wird vom Komponenten-Designer benötigt
    Private components As System.ComponentModel.IContainer

    Private WithEvents pRfcServerController As BExPreCalcRFCServerImpl
    Private WithEvents pRfcServer1 As BExPreCalcRFCServerImpl
    Private pHost As SAPServerHost
    Private pTracelist As TextWriterTraceListener
    Private pTraceFilename As String
    Private pInstances As Integer = 1
    Private WithEvents pEventClass As New com.sap.bi.et.precalculation.BExPrecInstance.BExPrecEvents
    ' Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich
    ' Sie kann mit dem Komponenten-Designer bearbeitet werden.
    ' Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'BExPrecalculationService
        '
        Me.ServiceName = "SAP BW Precalculation Service Apollo"

    End Sub

#End Region

    ' Fügen Sie Code ein, um den Dienst zu starten/anzuhalten. Die Funktion OnStart sollte zum Einrichten 
    ' aller Initialisierungsvorgänge dienen, die erforderlich sind, damit der Dienst funktioniert.
    Protected Overloads Overrides Sub OnStart(ByVal args() As String)
        Try
            ' Creating the key first means the OpenSubKey below finds it on a new machine; a
            ' failed create is ignored and the open is tried anyway.
            Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC").Close()
        Catch ex As Exception

        End Try
        Dim lRegBEXKey As Microsoft.Win32.RegistryKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC")

        pEventLog.Source = "SAP BW Precalcultion Service"
        pHost = New SAPServerHost
        ' The path follows the TEMP variable of the account the service runs under.
        pTraceFilename = System.Environment.GetEnvironmentVariable("TEMP") & "\BExPrecalcLog.txt"
        ' This records the trace file path under the VB program settings of the current user,
        ' application BEXPREC, section FILES.
        SaveSetting("BEXPREC", "FILES", "LOGFILE", pTraceFilename)
        pTracelist = New TextWriterTraceListener(pTraceFilename)
        Trace.Listeners.Add(pTracelist)
        Try
            Registry.ClassesRoot.CreateSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC\Servers").Close()
        Catch ex As Exception

        End Try
        lRegBEXKey?.Close()
        lRegBEXKey = Registry.ClassesRoot.OpenSubKey("SAP.BusinessExplorer.Analyzer\BW_PRECALC\Servers")

        Trace.AutoFlush = True

        Trace.WriteLine("I,610,TRACE Opened at " & gettimestring() & "," & gettimestring())
        Trace.Flush()

        ' Three arguments for each server: -a program ID, -g gateway host, -x gateway service. A
        ' PROGID of "X" gives "-aX"; a missing value leaves the bare flag.
        Dim lClips(2) As String
        Dim lgwhost As String
        Dim lservice As String
        'Precalc Server für BEx Precalculation initialisieren
        For Each lInstance As String In lRegBEXKey.GetSubKeyNames
            Trace.WriteLine("I,611,Starting Precalcservice in Start" & lInstance & "," & lInstance)
            Dim lRegInstance As Microsoft.Win32.RegistryKey
            Dim lprogid As String
            lRegInstance = lRegBEXKey.OpenSubKey(lInstance)
            lprogid = lRegInstance.GetValue("PROGID", "")
            lgwhost = lRegInstance.GetValue("GWHOST", "")
            lservice = lRegInstance.GetValue("GWSERVICE", "")
            lRegInstance.Close()

            lClips(0) = "-a" & lprogid
            lClips(1) = "-g" & lgwhost
            lClips(2) = "-x" & lservice

            Trace.WriteLine("lprogid - " & lprogid)
            Trace.WriteLine("lgwhost - " & lgwhost)
            Trace.WriteLine("lgwservice - " & lservice)

            ' This field is reassigned on every pass, so StopHost is wired to each controller here.
            pRfcServerController = New BExPreCalcRFCServerImpl(lClips, pHost)
            pRfcServerController.pInstanceName = "CONTROLLER"
            pRfcServerController.AddHandlers()
            Try
                pEventLog.WriteEntry(lInstance & ": Parameters PROGID:" & lprogid & " GWHOST:" & lgwhost & " GWSERVICE: " & lservice, EventLogEntryType.Information)
            Catch
            End Try

            AddHandler pRfcServerController.TraceStepEvent, AddressOf Me.pRfcServer_TraceStepEvent
            ' ClearLogEvent deletes and recreates the trace file through flushTrace.
            AddHandler pRfcServerController.ClearLogEvent, AddressOf Me.flushTrace
            AddHandler pRfcServerController.StopHost, AddressOf Me.StopInstance
            Try
                pRfcServer1 = New BExPreCalcRFCServerImpl(lClips, pHost)
                pRfcServer1.AddHandlers()
                AddHandler pRfcServer1.TraceStepEvent, AddressOf Me.pRfcServer_TraceStepEvent
                AddHandler pRfcServer1.ClearLogEvent, AddressOf Me.flushTrace
                pRfcServer1.pInstanceName = lInstance
                pRfcServer1 = New BExPreCalcRFCServerImpl(lClips, pHost)
                pRfcServer1.AddHandlers()
                pRfcServer1.pInstanceName = lInstance
                AddHandler pRfcServer1.TraceStepEvent, AddressOf Me.pRfcServer_TraceStepEvent
                AddHandler pRfcServer1.ClearLogEvent, AddressOf Me.flushTrace
                pRfcServer1 = New BExPreCalcRFCServerImpl(lClips, pHost)
                pRfcServer1.AddHandlers()
                pRfcServer1.pInstanceName = lInstance
                AddHandler pRfcServer1.TraceStepEvent, AddressOf Me.pRfcServer_TraceStepEvent
                AddHandler pRfcServer1.ClearLogEvent, AddressOf Me.flushTrace
                Trace.WriteLine("I,612,try to initialize Event Queue")
            Catch ex As Exception
                Trace.WriteLine("E,617,Error initializing Event Queue:" & ex.Message)
            End Try
        Next
        lRegBEXKey.Close()
        Trace.WriteLine("I,613,All Instances initialized Host started")
        ' Every server is built with the same host, which is started once after the loop.
        pHost.Start()
        ' Fügen Sie Code hier ein, um die Startvorgänge für Ihren Dienst zu starten. 

    End Sub

    ' Fügen Sie hier Code ein, um alle Prozesse zu beenden, die beim Starten Ihres Diensts gestartet wurden.
    Protected Overloads Overrides Sub OnStop()

        Trace.WriteLine("I,614,Host will be stoped , " & gettimestring())
        ' The host stops before the trace closes, so messages raised while stopping are still
        ' written.
        pHost.Stop()
        Trace.WriteLine("I,616,TRACE closed " & gettimestring() & "," & gettimestring())

        Trace.Close()
    End Sub
    Protected Overloads Overrides Sub OnCustomCommand(ByVal command As Integer)
        Select Case command
            ' Service custom commands must be 128 to 255; 129 empties the trace file.
            Case 129
                flushTrace()
            Case 130
                pEventLog.WriteEntry("hat geklappt", EventLogEntryType.Information)
        End Select
    End Sub
    Private Sub StopInstance(ByVal iInstance As BExPreCalcRFCServer.BExPreCalcRFCServerImpl)
        iInstance.Stop()
    End Sub
    Private Sub pRfcServer_TraceStepEvent(ByVal iInstance As BExPreCalcRFCServer.BExPreCalcRFCServerImpl, _
                                        ByVal Messagenr As Integer, _
                                        ByVal [Class] As String, ByVal Message As String, _
                                        ByVal Params() As String)
        Dim lParams As String

        Dim lcount As Integer

        ' Each parameter is appended after a comma, so {"a","b"} gives ",a,b"; lParams starts as
        ' Nothing, which concatenates as empty text.
        If Params.Length > 0 Then
            For lcount = 0 To Params.Length - 1
                lParams = lParams & "," & Params(lcount)
            Next
        End If
        Trace.WriteLine([Class] & "," & Messagenr & "," & Message & lParams)
        Select Case [Class]
            Case "E"
                Try
                    ' Only class E reaches the event log, with the message number as event ID and
                    ' category 1. An ID outside 0 to 65535 makes WriteEntry throw, which is caught
                    ' here.
                    System.Diagnostics.EventLog.WriteEntry("SAP BW Precalcultion Service", [Class] & "," & Messagenr & "," & Message & lParams, EventLogEntryType.Error, Messagenr, 1)

                Catch ex As Exception
                    'nothing
                End Try
            Case "I"
        End Select
    End Sub
    ''' <summary>
    ''' The listener is closed first so the file handle is released before the delete, and removed
    ''' before the new one is added so no line is written twice. Earlier trace content is lost.
    ''' </summary>
    Private Sub flushTrace()
        pTracelist.Close()
        Trace.Listeners.Remove(pTracelist)
        System.IO.File.Delete(pTraceFilename)
        pTracelist = New TextWriterTraceListener(pTraceFilename)
        pTracelist.Flush()
        Trace.Listeners.Add(pTracelist)
        Trace.AutoFlush = True
        Trace.WriteLine("I,615,Trace File refreshed " & gettimestring() & "," & gettimestring())

    End Sub
    Private Sub FlushTraceFromServer() Handles pRfcServerController.ClearLogEvent
    End Sub
    Private Function gettimestring() As String
        ' Commas are replaced because a long date can contain one, which would add a field to the
        ' comma-separated trace line.
        Return (Now.ToLongDateString & " " & Now.ToLongTimeString).Replace(",", " ")

    End Function
End Class
