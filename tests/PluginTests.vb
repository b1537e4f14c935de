Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Public Class PluginTests
    ' The server listens on its fixed port 21352 and has no way to stop, so one serves the whole run.
    Private Shared ReadOnly ent As New Enterprise(EnterpriseTests.Data("company.ent"))
    ''' <summary>
    ''' The server starts on run 5/01 at position 1. Handlers added by any test stay on this shared
    ''' server for the rest of the run.
    ''' </summary>
    Private Shared ReadOnly server As Server = Helpers.Background(New Server(ent, ent.getCircByLineAndCirc("5", "01"), 1), "rt")

    <Fact>
    Public Sub ClientLoadsAndFollowsTheServer()
        ' The delay is set before the client connects, so it arrives with the first state.
        server.delay = "+2"
        ' With no port given, the client connects to the server's fixed port.
        Dim client As New ServerClient("Test", "127.0.0.1")
        Assert.Equal("5/01", client.getLine().line & "/" & client.getLine().circulation)
        ' getStop without an argument returns the stop at the current position, 1, and getStop(2)
        ' returns the stop at index 2.
        Assert.Equal("Markt", client.getStop().station.station)
        Assert.Equal("Kirche", client.getStop(2).station.station)
        Assert.Equal("Neudorf Kirche", client.getDestination().destination_intern)
        Assert.Equal(1, client.getPosition())
        Assert.Equal("+2", client.getDelay())

        Dim commands As String = ""
        AddHandler server.nextStation, Sub() commands &= "next "
        AddHandler server.lastStation, Sub() commands &= "last "
        AddHandler server.ibis, Sub() commands &= "ibis"
        ' Each command raises its server event on a server thread. The order is kept, but the test
        ' has to wait for it.
        client.weiterschalten()
        client.zurückschalten()
        client.IBIS()
        Helpers.WaitFor(Function() commands = "next last ibis")

        Dim pos As Integer = -1, circ As Circulation = Nothing, dest As Destination = Nothing
        Dim delay As String = Nothing, time As Date, entName As String = Nothing
        AddHandler client.positionChanged, Sub(p) pos = p
        AddHandler client.LineCircLoad, Sub(c) circ = c
        AddHandler client.DestinationChanged, Sub(d) dest = d
        AddHandler client.DelayChanged, Sub(d) delay = d
        AddHandler client.TimeRefreshed, Sub(t) time = t
        AddHandler client.EnterpriseLoad, Sub(n) entName = n
        ' Each setting on the server is sent to connected clients, and each one is awaited before
        ' the next is set.
        server.actposition = 2
        Helpers.WaitFor(Function() pos = 2)
        ' Changing the run also sends its destination, so dest becomes the Bahnhof of run 5/02.
        server.actLineCirc = ent.getCircByLineAndCirc("5", "02")
        Helpers.WaitFor(Function() circ IsNot Nothing)
        Assert.Equal("02", circ.circulation)
        Assert.Equal("Bahnhof", circ.way(2).station.station)
        Assert.Equal("Bahnhof", dest.destination_intern)
        server.delay = "-1"
        Helpers.WaitFor(Function() delay = "-1")
        server.timeDiff = TimeSpan.FromHours(2)
        ' The client's time runs two hours ahead. 1.9 hours leaves room for the transfer.
        Helpers.WaitFor(Function() time > Now.AddHours(1.9))
        server.actEnterprise = ent
        Helpers.WaitFor(Function() entName = ent.longname)
        ' This ends the client's session.
        client.closeServer()
    End Sub

    <Fact>
    Public Sub ClientReportsLostServerOnce()
        ' Plays the server's end: the handshake as Server sends it, then one line from the client,
        ' then the connection closes.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' The lines follow the handshake order: greeting, version request, the client's answer,
        ' confirmation, then stations, destination, run, time, position and delay.
        Dim serverEnd As Tasks.Task = Tasks.Task.Run(
            Sub()
                Using tcp As TcpClient = listener.AcceptTcpClient()
                    Dim r As New StreamReader(tcp.GetStream()), w As New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
                    w.WriteLine("/inithandshake")
                    w.WriteLine("/version")
                    r.ReadLine()
                    w.WriteLine("/ok Version is okay. Beginning sending actual content")
                    ' The Markt goes without its ids.
                    For Each x As Station In ent.stations
                        ' Records travel on one line, so CR LF becomes "$".
                        w.WriteLine("/stat " & x.ToString.Replace(vbCrLf, "$").Replace("$102$", "$$"))
                    Next
                    Dim run As Circulation = ent.getCircByLineAndCirc("5", "01")
                    w.WriteLine("/dest " & run.destination.ToString.Replace(vbCrLf, "$"))
                    w.WriteLine("/circ " & run.ToString.Replace(vbCrLf, "$"))
                    w.WriteLine("/time " & Now.Ticks)
                    w.WriteLine("/pos 0")
                    w.WriteLine("/delay 0")
                    ' After reading the one line the client sends, here from IBIS below, the
                    ' server end closes the connection.
                    r.ReadLine()
                End Using
            End Sub)
        ' Thread "t" is the client's listen thread, made a background thread.
        Dim client As ServerClient = Helpers.Background(New ServerClient("Test", "127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port), "t")
        Dim lost As Integer = 0, failures As Integer = 0
        AddHandler client.ConnectionLost, Sub() Interlocked.Increment(lost)
        AddHandler client.Failure, Sub(m) Interlocked.Increment(failures)
        Assert.Equal("01", client.getLine().circulation)
        ' The Markt is still found by its record even though its ids were removed.
        Assert.Equal("MKT", client.getStop(1).station.ibis)
        client.IBIS()
        serverEnd.Wait()
        Helpers.WaitFor(Function() Not Helpers.ThreadOf(client, "t").IsAlive)
        ' A server that closes must count as one lost connection, not as a failure.
        Assert.Equal({1, 0}, {lost, failures})
        listener.Stop()
    End Sub

    ''' <summary>
    ''' The message is read right after the handler is added, so the client must replay a failed
    ''' setup when a handler is added.
    ''' </summary>
    Private Shared Function FailureOf(client As ServerClient) As String
        Dim message As String = Nothing
        AddHandler client.Failure, Sub(m) message = m
        Return message
    End Function

    <Fact>
    Public Sub ClientReportsFailedSetup()
        ' No server: the failure reaches a handler added once New has returned.
        Dim free As New TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Assert.NotNull(FailureOf(New ServerClient("Test", "127.0.0.1", port)))

        ' The server closes before it asks for the version.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Tasks.Task.Run(
            Sub()
                ' Disposing the writer flushes the greeting before the socket closes.
                Using tcp As TcpClient = listener.AcceptTcpClient(), w As New StreamWriter(tcp.GetStream())
                    w.WriteLine("/inithandshake")
                End Using
                listener.Stop()
            End Sub)
        ' A 10-second limit turns a client that hangs into a failed test instead of a blocked run.
        Dim connecting = Tasks.Task.Run(Function() New ServerClient("Test", "127.0.0.1", port))
        Assert.True(connecting.Wait(10000))
        Assert.NotNull(FailureOf(connecting.Result))
    End Sub

    <Fact>
    Public Sub ServerBroadcastsWhileClientsComeAndGo()
        ' For two seconds, one task broadcasts position changes while clients connect, get their
        ' first state and leave. A single exception fails the test.
        Dim failures As Integer = 0, deadline As Date = Now.AddSeconds(2)
        Dim broadcaster As Tasks.Task = Tasks.Task.Run(
            Sub()
                Do While Now < deadline
                    Try
                        server.actposition = 1
                    Catch
                        failures += 1
                    End Try
                Loop
            End Sub)
        Do While Now < deadline
            Using tcp As New TcpClient("127.0.0.1", 21352)
                Dim r As New StreamReader(tcp.GetStream()), w As New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
                ' The client skips ahead to the version request, and later to /delay, which ends
                ' the first state.
                Do Until r.ReadLine() = "/version" : Loop
                w.WriteLine("/version " & Funktionen.getInternalVersion())
                Do Until r.ReadLine().StartsWith("/delay") : Loop
            End Using
        Loop
        broadcaster.Wait()
        Assert.Equal(0, failures)
    End Sub

    <Fact>
    Public Sub ServerAnswersCommands()
        Dim loaded As String = Nothing, time As Date
        ' /line with a line and a run raises loadLine. /time with ticks raises setTime.
        AddHandler server.loadLine, Sub(l, c) loaded = l & "/" & c
        AddHandler server.setTime, Sub(t) time = t
        Using tcp As New TcpClient("127.0.0.1", 21352)
            Dim r As New StreamReader(tcp.GetStream()), w As New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
            Do Until r.ReadLine() = "/version" : Loop
            w.WriteLine("/version " & Funktionen.getInternalVersion())
            Do Until r.ReadLine().StartsWith("/delay") : Loop
            w.WriteLine("/line 7 01")
            w.WriteLine("/time " & New Date(2024, 2, 1, 1, 0, 0).Ticks)
            ' /line with no arguments returns the server's current run as a "$"-joined record.
            ' That run depends on earlier tests, so the expected value is read from the server.
            w.WriteLine("/line")
            Assert.Equal("/line " & server.actLineCirc.ToString.Replace(vbCrLf, "$"), r.ReadLine())
            w.WriteLine("/dest")
            Assert.Equal("/dest " & server.actLineCirc.destination.ToString.Replace(vbCrLf, "$"), r.ReadLine())
            ' Unknown commands get /fail, and the connection stays open.
            w.WriteLine("/help")
            Assert.Equal("/fail Command not recognized /help", r.ReadLine())
            Helpers.WaitFor(Function() loaded = "7/01" AndAlso time = New Date(2024, 2, 1, 1, 0, 0))
        End Using
        Using tcp As New TcpClient("127.0.0.1", 21352)
            Dim r As New StreamReader(tcp.GetStream()), w As New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
            Do Until r.ReadLine() = "/version" : Loop
            ' Anything other than /version in reply to the request ends the connection with
            ' /error.
            w.WriteLine("/hallo")
            Assert.Equal("/error Protocolmismatch. Terminating Connection", r.ReadLine())
        End Using
        ' A version that is no number drops the client, and the server goes on accepting.
        Using tcp As New TcpClient("127.0.0.1", 21352) With {.ReceiveTimeout = 5000}
            Dim r As New StreamReader(tcp.GetStream()), w As New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
            Do Until r.ReadLine() = "/version" : Loop
            w.WriteLine("/version abc")
            ' Nothing means the server closed the connection. The timeout makes a hang fail
            ' instead.
            Assert.Null(r.ReadLine())
        End Using
        ' A new connection still gets the greeting, so the accept loop kept running.
        Using tcp As New TcpClient("127.0.0.1", 21352)
            Assert.Equal("/inithandshake", New StreamReader(tcp.GetStream()).ReadLine())
        End Using
    End Sub
End Class
