Imports System.IO

''' <summary>
''' Each test loads its own Enterprise from the sample company file, so changes made by one test
''' never reach another.
''' </summary>
Public Class CompanyTests
    <Fact>
    Public Sub FareTablesFollowPaymentAreas()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        ' Kirche_N was the only station in area 2. After the move, the fare tables are rebuilt
        ' from the areas still in use, 1 and 3. Each step reads "start;stop;step": a pair of equal
        ' areas gets step 1 and a pair of different areas step 0. Costs survive only for steps
        ' that still exist, and step 0 costs -1.
        ent.getStationByInternalName("Kirche_N").paymentarea = 3
        Assert.Equal({"1;1;1", "1;3;0", "3;1;0", "3;3;1"}, ent.paymentSteps.Select(Function(p) p.ToString))
        Assert.Equal({"Einzelfahrt;1;2,5", "Einzelfahrt;0;-1", "Tageskarte;1;6", "Tageskarte;0;-1"}, ent.ticketCosts.Select(Function(c) c.ToString))

        ' A new area 6500 gets step 13 to itself and 0 to area 1, and a step with no cost entry
        ' reports -1.
        ent.getStationByInternalName("Rathaus_A").paymentarea = 6500
        Assert.Equal(13, ent.getPaymentStepByStartAndStop(6500, 6500).paymentstep)
        Assert.Equal(0, ent.getPaymentStepByStartAndStop(6500, 1).paymentstep)
        Assert.Equal(-1, ent.getTicketCostByTicketNameAndPaymentStep("Tageskarte", 13).cost)

        ' The lookup returns the table's own entry, so setting it to 4 changes the table. No
        ' ticket has a cost for step 4.
        ent.getPaymentStepByStartAndStop(1, 3).paymentstep = 4
        Assert.Equal(-1, ent.getTicketCostByTicketNameAndPaymentStep("Einzelfahrt", 4).cost)
        ' Ticket names are matched after trimming leading spaces and trailing line feeds.
        Assert.Equal(2.5, ent.getTicketCostByTicketNameAndPaymentStep(" Einzelfahrt" & vbLf, 1).cost)
        ' Area 2 left the tables with the move above, so the pair 2-2 has no entry.
        Assert.Null(ent.getPaymentStepByStartAndStop(2, 2))
    End Sub

    <Fact>
    Public Sub LookUpsAndChangeTracking()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        Assert.Equal({"5", "7"}, ent.getLines())
        Assert.Equal({"01", "02"}, ent.getCircs("5"))
        Assert.Equal({"02"}, ent.getCircByLine("5").Skip(1).Select(Function(c) c.circulation))
        ' A run's ttpName list holds "line-run", so both lookups return the same object. Run 5/02
        ' carries no such name.
        Assert.Same(ent.getCircByLineAndCirc("5", "01"), ent.getCircByTTPName("5-01"))
        Assert.Null(ent.getCircByTTPName("5-02"))
        Assert.Equal("KIR", ent.getStationByCityAndStationName("Neudorf", "Kirche").ibis)
        Assert.Null(ent.getStationByCityAndStationName("Neudorf", "Markt"))
        Assert.Equal({"Bahnhof", "Markt", "Rathaus"}, ent.getStationsByCity("Musterstadt").Select(Function(s) s.station))
        Assert.Equal("Neudorf Kirche", ent.getDestinationByID(200).destination_intern)
        ' An unknown id gives Nothing rather than an error.
        Assert.Null(ent.getDestinationByID(300))

        ' Runs, next runs, rosters, fare steps and costs read from the file start unmodified.
        Assert.False(ent.hasAnythingChanged())
        ' nextCirc resolves to the loaded 5/02 object itself, and reading it does not count as a
        ' change.
        Assert.Same(ent.getCircByLineAndCirc("5", "02"), ent.getCircByLineAndCirc("5", "01").nextCirc)
        ' Setting a single run property is enough to mark the whole enterprise as changed.
        ent.getCircByLineAndCirc("7", "01").visibleline = "7"
        Assert.True(ent.hasAnythingChanged())
        ' A fresh load is needed because the first one is already marked. It shows that a cost
        ' change on its own also counts.
        Dim fresh As New Enterprise(EnterpriseTests.Data("company.ent"))
        fresh.getTicketCostByTicketNameAndPaymentStep("Tageskarte", 2).cost = 10
        Assert.True(fresh.hasAnythingChanged())
    End Sub

    <Fact>
    Public Sub RunsAndDestinationsSaveTimeAndConnect()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        ' A unique folder keeps repeated runs from reading each other's files.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "runs-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' These lines build the older folder layout: one .fphstat file per station, named after
        ' the station, and empty fare files.
        For Each s As Station In ent.stations
            File.WriteAllText(Path.Combine(folder, s.station & ".fphstat"), s.ToString)
        Next
        For Each name As String In {"data.fphpms", "data.fphtik", "data.fphcost"}
            File.WriteAllText(Path.Combine(folder, name), "")
        Next
        File.WriteAllText(Path.Combine(folder, "data.fphentinfo"), "Firma" & vbCrLf & "KVG")
        ' Destination 300 has a one-line text only. It is added to ent so that runs made below can
        ' point at it.
        Dim oben As New Destination(300, "Nur oben", "", "Oben", "", False, ent)
        ent.destinations.Add(oben)
        oben.save(Path.Combine(folder, "300.fphdest"))
        ent.getDestinationByID(200).save(Path.Combine(folder, "200.fphdest"))
        ent.getCircByLineAndCirc("5", "01").save(Path.Combine(folder, "501.fphcirc"))
        ' The fourth argument True makes this a service run, and saving a service run writes no
        ' file.
        Dim service As New Circulation("9991", "01", New List(Of linestation), True, oben, Nothing, 0, "", ent)
        service.save(Path.Combine(folder, "999101.fphcirc"))
        Assert.False(File.Exists(Path.Combine(folder, "999101.fphcirc")))

        ' The copy holds only what was written to the folder above.
        Dim copy As New Enterprise(folder)
        Assert.Equal({"Oben", ""}, {copy.getDestinationByID(300).destination_oneline, copy.getDestinationByID(300).destination_twoline_top})
        Dim run As Circulation = copy.getCircByLineAndCirc("5", "01")
        ' The stations of the saved way are found again by name in the station files.
        Assert.Equal({"Bahnhof", "Markt", "Kirche"}, run.way.Select(Function(ls) ls.station.station))
        Assert.Equal("Neudorf", run.destination.destination_twoline_top)
        Assert.Equal({"5-01"}, run.ttpName)

        ' Each departure is the new start plus the stop's difference in minutes: 8:00 plus 0, 5
        ' and 12 gives 08:00, 08:05 and 08:12.
        run.refreshWithNewStartTime(New Date(2026, 12, 14, 8, 0, 0))
        Assert.Equal({"08:00", "08:05", "08:12"}, run.way.Select(Function(ls) ls.departure.ToString("HH:mm")))
        ' Destination 200 is the target of the saved run 5/01. Destination 300 was given only to
        ' the service run, whose file was never written.
        Assert.True(copy.getDestinationByID(200).linetarget)
        Assert.False(copy.getDestinationByID(300).linetarget)

        ' At the Markt: line 7 goes on; a service run and a run that ends there are no transfer.
        Dim markt As Station = ent.getStationByInternalName("Markt_A"), rathaus As Station = ent.getStationByInternalName("Rathaus_A")
        ent.circulations.Add(New Circulation("8", "01", New List(Of linestation) From {New linestation(markt, 0, "", Nothing), New linestation(rathaus, 3, "", Nothing)}, True, oben, Nothing, 0, "8", ent))
        ent.circulations.Add(New Circulation("9", "01", New List(Of linestation) From {New linestation(rathaus, 0, "", Nothing), New linestation(markt, 3, "", Nothing)}, False, oben, Nothing, 0, "9", ent))
        Dim stop5 As linestation = ent.getCircByLineAndCirc("5", "01").way(1)
        ' With argument 0 the list is empty. With 1 it holds the visible line of each run that
        ' goes on from this stop, and with 2 it adds where that run heads.
        Assert.Empty(stop5.switch_over_opportunities(0))
        Assert.Equal({"7E"}, stop5.switch_over_opportunities(1))
        Assert.Equal({"7E -> Bahnhof"}, stop5.switch_over_opportunities(2))
        Assert.Equal({"5"}, ent.getCircByLineAndCirc("7", "01").way(1).switch_over_opportunities(1))
    End Sub
End Class
