Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' These tests cover building a company from a map file and merging in timetable data.
''' </summary>
Public Class ImportTests
    <Fact>
    Public Sub ImportsMapFileAndIbisData()
        ' Single entries take one field per line: internal name, a number, city, station, and IBIS
        ' code. List sections take tab-separated rows up to [end]. Trip 501 names terminus 200,
        ' which is defined later, and lists three stops, one of which no station has.
        Dim map As String = String.Join(vbCrLf, {
            "Karte", "[name]", "Musterstadt Karte",
            "[addbusstop]", "Bahnhof_A", "0", "Musterstadt", "Bahnhof", "BHF",
            "[addbusstop_list]", "Markt_A" & vbTab & "0" & vbTab & "Musterstadt" & vbTab & "Markt" & vbTab & "MKT", "Kirche_N" & vbTab & "0" & vbTab & "Neudorf" & vbTab & "Kirche" & vbTab & "KIR", "[end]",
            "[infosystem_trip]", "501", "Linie 5", "200",
            "[infosystem_busstop_list]", "3", "Bahnhof_A", "Unbekannt", "Kirche_N",
            "[addterminus]", "200", "Neudorf Kirche", "0", "Neudorf", "Kirche", "Neudorf Kirche",
            "[addterminus_list]", "0" & vbTab & "100" & vbTab & "Bahnhof" & vbTab & "Musterstadt Bahnhof", "[end]", ""})
        ' Splitting on CR alone leaves a line feed at the start of each later line. The results
        ' show that the import reads past it.
        Dim ent As New Enterprise(map.Split(ChrW(13)))
        Assert.Equal("Musterstadt Karte", ent.longname)
        Assert.Equal({"Bahnhof", "Markt", "Kirche"}, ent.stations.Select(Function(s) s.station))
        Assert.Equal("KIR", ent.getStationByInternalName("Kirche_N").ibis)
        Assert.Equal("Musterstadt Bahnhof", ent.getDestinationByID(100).destination_oneline)
        Dim run As Circulation = ent.getCircByLineAndCirc("5", "01")
        ' The trip is listed before its terminus, and the unknown stop is dropped.
        Assert.Equal("Neudorf", run.destination.destination_twoline_top)
        Assert.Equal({"Bahnhof", "Kirche"}, run.way.Select(Function(ls) ls.station.station))

        ' The same stop sections given again overwrite the IBIS codes of existing stations, both
        ' in the single form and in the list form.
        ent.addExtendedStationData({"[addbusstop]", "Bahnhof_A", "0", "Musterstadt", "Bahnhof", "BHF2",
                                    "[addbusstop_list]", "Markt_A" & vbTab & "0" & vbTab & "Musterstadt" & vbTab & "Markt" & vbTab & "MKT2", "[end]"})
        Assert.Equal("BHF2", ent.getStationByInternalName("Bahnhof_A").ibis)
        Assert.Equal("MKT2", ent.getStationByInternalName("Markt_A").ibis)
    End Sub

    <Fact>
    Public Sub ImportsTimetablesWithStopChoice()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        Dim rathaus As Station = ent.getStationByInternalName("Rathaus_A")
        ' Two more runs to the Bahnhof from the Rathaus: the import tells them apart by their stops and line.
        For Each extra In {New String() {"8", "Bahnhof_A"}, New String() {"9", "Kirche_N"}}
            ' Each extra run goes from the Rathaus to its own end stop, 4 minutes later.
            Dim way As New List(Of linestation) From {New linestation(rathaus, 0, "", Nothing), New linestation(ent.getStationByInternalName(extra(1)), 4, "", Nothing)}
            ent.circulations.Add(New Circulation(extra(0), "01", way, False, ent.getDestinationByID(100), Nothing, 0, extra(0), ent))
        Next

        ' dialogs collects the search text of each stop-choice window in order. boxes counts every
        ' other modal window.
        Dim dialogs As New List(Of String), boxes As Integer = 0
        ' The import blocks in modal windows. A Forms timer still ticks in their message loop, so
        ' it can answer them from the same thread.
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf f Is Haltestellenauswahl Then
                        Dim wanted As String = f.Controls.Find("txt_stop_search", True)(0).Text
                        dialogs.Add(wanted)
                        ' The Marktplatz is matched by hand to the Rathaus and confirmed with
                        ' Button4. Every other name is answered with Button1.
                        If wanted = "Unbekannt Marktplatz" Then
                            f.Controls.Find("cmb_city", True)(0).Text = "Musterstadt"
                            f.Controls.Find("cmb_stations", True)(0).Text = "Rathaus"
                            CType(f.Controls.Find("Button4", True)(0), Button).PerformClick()
                        Else
                            CType(f.Controls.Find("Button1", True)(0), Button).PerformClick()
                        End If
                    ElseIf f.Modal Then
                        boxes += 1
                        f.Close()
                    End If
                Next
            End Sub
        answer.Start()
        Assert.True(ent.addTimeTableData(EnterpriseTests.Data("timetable"), False))
        answer.Stop()

        Assert.Equal({"Unbekannt Marktplatz", "Nirgendwo"}, dialogs)
        ' Stops loaded, no run for 9_01, runs loaded, done.
        Assert.Equal(4, boxes)
        ' Timetable ids are added to a station's own list, so one station can carry several ids.
        Assert.Equal({101, 1001}, ent.getStationByInternalName("Bahnhof_A").omsiid)
        Assert.Equal({103, 1003}, rathaus.omsiid)

        ' Timetable names use an underscore and resolve to the run already loaded, not to a new
        ' object.
        Dim run As Circulation = ent.getCircByTTPName("5_01")
        Assert.Same(ent.getCircByLineAndCirc("5", "01"), run)
        ' The import overwrites the run's start offset and its minute differences.
        Assert.Equal(1.5, run.starttimeoffset)
        Assert.Equal({0.0, 5.0, 12.0}, run.way.Select(Function(ls) ls.difference))
        Assert.Same(ent.getCircByLineAndCirc("7", "01"), ent.getCircByTTPName("7_01"))
        ' The import also sets the visible line, 7E here, which the transfer checks in
        ' CompanyTests expect.
        Assert.Equal("7E", ent.getCircByTTPName("7_01").visibleline)
        Assert.Equal(9.0, ent.getCircByTTPName("7_01").way(2).difference)

        Dim early As DutyShip = ent.getDutyShipByID("Dienst-Frueh")
        ' The first date is a Friday and the second a Saturday, so this roster drives on weekdays
        ' only.
        Assert.True(early.isActualDrive(New Date(2026, 12, 18)))
        Assert.False(early.isActualDrive(New Date(2026, 12, 19)))
        ' Departures are times of day put on today: 362 minutes is 6:02 and 420 minutes is 7:00.
        Assert.Equal({Date.Today.AddMinutes(362), Date.Today.AddMinutes(420)}, early.dutys.Select(Function(d) d.depart))
        Assert.Same(run, early.dutys(0).circ)
        ' Imported rosters start out modified, unlike rosters read from a file.
        Assert.True(early.modified)
        Assert.NotNull(ent.getDutyShipByID("Dienst-Wochenende"))
        Assert.Null(ent.getDutyShipByID("Ohne-Verworfen"))
        ' Two rosters from the file plus the two imported ones make 4.
        Assert.Equal(4, ent.dutyShips.Count)
    End Sub
End Class
