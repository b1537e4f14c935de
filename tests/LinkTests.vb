Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' These tests cover the simulator link and the update check and download.
''' </summary>
Public Class LinkTests
    <Fact>
    Public Sub SimulatorLinkRaisesEvents()
        ' Port 0 lets the system choose a free port, and the test then plays the plug-in end.
        Dim plugin As New TcpListener(IPAddress.Loopback, 0)
        plugin.Start()
        Dim events As New Concurrent.ConcurrentQueue(Of String)
        ' Making thread "t" a background thread keeps the run from waiting on it.
        Dim omsi As OMSI_Client = Helpers.Background(New OMSI_Client("127.0.0.1", CType(plugin.LocalEndpoint, IPEndPoint).Port), "t")
        AddHandler omsi.activeChanged, Sub(s) events.Enqueue("active " & s)
        AddHandler omsi.pauseChanged, Sub(s) events.Enqueue("pause " & s)
        AddHandler omsi.scheduleChanged, Sub(s) events.Enqueue("schedule " & s)
        AddHandler omsi.timeChanged, Sub(t) events.Enqueue(t.ToString("yyyy-MM-dd HH:mm:ss"))
        Dim peer As TcpClient = plugin.AcceptTcpClient()
        Dim r As New StreamReader(peer.GetStream()), w As New StreamWriter(peer.GetStream()) With {.AutoFlush = True}
        ' The client sends its nick as soon as it connects.
        Assert.Equal("unknown", r.ReadLine())
        For Each line As String In {"/active 1", "/pause 1", "/year 2024", "/doy 32", "/time 36000", "/schedule_active 1", "/pause 0", "/active 0"}
            w.WriteLine(line)
        Next
        Helpers.WaitFor(Function() events.Count = 8)
        ' With a year but no day yet, the time lands on the last day of the year before. /doy 32
        ' then moves it to the 32nd day, and /time 36000 to one o'clock of that day.
        Assert.Equal({"active True", "pause True", "2023-12-31 00:00:00", "2024-02-01 00:00:00", "2024-02-01 01:00:00", "schedule True", "pause False", "active False"}, events)

        ' The simulator closes: one activeChanged(False), then the listen thread ends.
        peer.Close()
        ' The test waits for the thread to end, so the count below is final.
        Helpers.WaitFor(Function() Not Helpers.ThreadOf(omsi, "t").IsAlive)
        Assert.Equal(9, events.Count)
        Assert.Equal("active False", events.Last())

        ' Nothing listens any more: a handler added once New has returned hears activeChanged(False).
        plugin.Stop()
        Dim failed As New List(Of Boolean), unreached As New OMSI_Client("127.0.0.1", CType(plugin.LocalEndpoint, IPEndPoint).Port)
        AddHandler unreached.activeChanged, Sub(s) failed.Add(s)
        ' The list is checked at once, so the client must report its state while the handler is
        ' being added.
        Assert.Equal({False}, failed)
    End Sub

    ''' <summary>
    ''' Each call makes a new temporary folder with the Update folder path that the update functions
    ''' use.
    ''' </summary>
    Private Shared Function UpdateHost() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "update-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "Programme", "ELROREX Drucker", "Update"))
        Return root
    End Function

    <Fact>
    Public Sub UpdateCheckComparesPublishedVersion()
        Dim root As String = UpdateHost()
        Dim inf As String = Path.Combine(root, "Programme", "ELROREX Drucker", "Update", "version.inf")
        Using New WebServer(root, "http://updates.example:80/")
            ' A published version one above the internal one means an update is due. An equal
            ' version means none.
            File.WriteAllText(inf, CStr(Funktionen.getInternalVersion() + 1))
            Assert.False(Funktionen.isNewestVersion())
            File.WriteAllText(inf, CStr(Funktionen.getInternalVersion()))
            Assert.True(Funktionen.isNewestVersion())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDownloadsAndStartsTheUpdater()
        Dim root As String = UpdateHost()
        ' Update.exe is served from the host folder, and Funktionen.update downloads it from
        ' there.
        File.Copy(EnterpriseTests.Data("..\Updater.exe"), Path.Combine(root, "Programme", "ELROREX Drucker", "Update.exe"))
        Dim work As String = UpdateHost(), before As String = Environment.CurrentDirectory
        ' Update.exe is downloaded into the current folder, and the updater writes Update.txt
        ' there too, so the test points both at a fresh folder and restores the old one
        ' afterwards.
        Environment.CurrentDirectory = work
        Try
            Using New WebServer(root, "http://updates.example:80/")
                Funktionen.update("--nach 1.0")
            End Using
            Helpers.WaitFor(Function() File.Exists(Path.Combine(work, "Update.txt")))
            Assert.True(File.Exists(Path.Combine(work, "Update.exe")))
            ' The argument given to update must reach the updater unchanged.
            Helpers.WaitFor(Function() File.ReadAllText(Path.Combine(work, "Update.txt")) = "Update gestartet mit: --nach 1.0")
        Finally
            Environment.CurrentDirectory = before
        End Try
    End Sub
End Class
