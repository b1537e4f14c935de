Imports System.IO
Imports Ionic.Zip

' Repository and Enterprise.decrypt share one temporary folder, and the plug-in server one port.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests cover opening a company from a saved file, from the older folder layout and from a
''' zip archive, and opening it in client mode.
''' </summary>
Public Class EnterpriseTests
    ''' <summary>
    ''' Test data lies in a "data" folder beside the test assembly. The other test classes use this
    ''' helper too.
    ''' </summary>
    Friend Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(EnterpriseTests).Assembly.Location), "data", name)
    End Function

    <Fact>
    Public Sub OpensSavedCompanyFile()
        Dim ent As New Enterprise(Data("company.ent"))
        Assert.Equal("KVG", ent.shortname)
        Assert.Equal("Kreisverkehrsgesellschaft Musterstadt", ent.longname)
        Assert.False(ent.busTerminates)
        Assert.Equal(4, ent.stations.Count)
        Assert.Equal("MKT", ent.getStationByInternalName("Markt_A").ibis)
        Dim run As Circulation = ent.getCircByLineAndCirc("5", "01")
        Assert.Equal({"Bahnhof_A", "Markt_A", "Kirche_N"}, run.way.Select(Function(ls) ls.station.omsiinternal(0)))
        ' The difference is counted in minutes from the run's first stop. The Kirche comes 12
        ' minutes after the Bahnhof.
        Assert.Equal(12, run.way(2).difference)
        Assert.Equal("Neudorf", run.destination.destination_twoline_top)
        Assert.True(run.destination.destination_twoline_top_big)
        ' Fare step 2 lies between areas 1 and 2.
        Assert.Equal(2, ent.getPaymentStepByStartAndStop(1, 2).paymentstep)
        Assert.Equal({"Einzelfahrt", "Tageskarte"}, ent.ticketName)
        Assert.Equal(9.5, ent.getTicketCostByTicketNameAndPaymentStep("Tageskarte", 2).cost)
        Assert.Equal(2, ent.dutyShips.Count)

        ' A file below format 1411011 has no busTerminates line: the sections start one line earlier.
        Dim old As String = Path.GetTempFileName()
        ' The second line, 1410010, is the format number. It is below 1411011, so busTerminates
        ' falls back to True and the station section is read from the fifth line.
        File.WriteAllText(old, String.Join(vbCrLf, {"ELROREX Drucker Unternehmen", "1410010", "ALT", "Alte Firma", "{stations}", "Musterstadt$Markt$Markt_A$0$1$$", "{end stations}"}))
        Dim oldEnt As New Enterprise(old)
        Assert.True(oldEnt.busTerminates)
        ' Station records are "$"-separated, and the station name is the second field.
        Assert.Equal("Markt", oldEnt.stations(0).station)
    End Sub

    <Fact>
    Public Sub OpensInClientModeWithServiceRuns()
        Dim ent As New Enterprise(Data("company.ent"), True)
        Assert.Equal({"5", "7", "999"}, ent.getLines())
        Assert.Equal(16, ent.getCircs("999").Count)
        Assert.Equal("KVG - Werkstattfahrt", ent.getCircByLineAndCirc("999", "02").destination.destination_intern)
        Dim version As Destination = ent.getCircByLineAndCirc("999", "97").destination
        ' Run 97's destination carries the program's version number and build date.
        Assert.Equal("ELROREX Drucker - Version " & Funktionen.getVersionNumber() & " vom " & Funktionen.getBuildDate(), version.destination_intern)
        Assert.Equal("Version " & Funktionen.getInternalVersion(), version.destination_twoline_bottom)
    End Sub

    ''' <summary>
    ''' The folder and the archive must load to the same company, so both tests share these checks.
    ''' </summary>
    Private Shared Sub CheckFolderCompany(ent As Enterprise)
        Assert.Equal("KVG", ent.shortname)
        Assert.Equal("Kreisverkehrsgesellschaft Musterstadt", ent.longname)
        Assert.Equal(2, ent.stations.Count)
        ' Loading from files must leave nothing marked as changed.
        Assert.False(ent.hasAnythingChanged())
        Dim run As Circulation = ent.getCircByLineAndCirc("5", "01")
        Assert.Equal("5", run.visibleline)
        Assert.Equal("Neudorf Kirche", run.destination.destination_intern)
        Assert.Equal("Kirche_N", run.way(1).station.omsiinternal(0))
        Assert.Equal(2, ent.getPaymentStepByStartAndStop(2, 1).paymentstep)
        Assert.Equal(3.8, ent.getTicketCostByTicketNameAndPaymentStep("Einzelfahrt", 2).cost)
        ' The roster's duty points at the same run object that the lookup returns, not at a copy.
        Assert.Same(run, ent.getDutyShipByID("W").dutys(0).circ)
    End Sub

    <Fact>
    Public Sub OpensOlderFolderLayout()
        CheckFolderCompany(New Enterprise(Data("folder")))
    End Sub

    <Fact>
    Public Sub OpensZippedArchive()
        ' An archive that fails to load leaves nothing behind for the next one.
        Dim broken As String = Path.Combine(Path.GetTempPath(), "broken-test.zip")
        Using zip As New ZipFile()
            ' The archive holds just one station file under another name and no company data, so
            ' opening it fails.
            zip.AddEntry("Alt.fphstat", File.ReadAllBytes(Path.Combine(Data("folder"), "Kirche.fphstat")))
            zip.Save(broken)
        End Using
        Assert.Throws(Of FileNotFoundException)(Function() Enterprise.decrypt(broken))

        Dim archive As String = Path.Combine(Path.GetTempPath(), "company-test.zip")
        Using zip As New ZipFile()
            ' The archive holds the folder's files, so it has to load to the same company as the
            ' folder itself.
            zip.AddDirectory(Data("folder"))
            zip.Save(archive)
        End Using
        CheckFolderCompany(Enterprise.decrypt(archive))
    End Sub
End Class
