Imports System.IO

Public Class RosterTests
    <Fact>
    Public Sub SaveAndReopenKeepsRostersHolidaysAndNextRuns()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        Dim first As String = Path.GetTempFileName(), second As String = Path.GetTempFileName()
        ' Clearing this stop's ids before saving sets up the case checked below: the IBIS code
        ' must still survive the round trip.
        ent.getStationByInternalName("Markt_A").omsiid.Clear()
        ent.save(first)
        Dim copy As New Enterprise(first)

        ' A stop without ids keeps its IBIS code.
        Assert.Equal("MKT", copy.getStationByInternalName("Markt_A").ibis)

        ' Circulation links must survive the save. "5/01" points to "5/02", and "5/02" ends the
        ' chain.
        Assert.Same(copy.getCircByLineAndCirc("5", "02"), copy.getCircByLineAndCirc("5", "01").nextCirc)
        Assert.Null(copy.getCircByLineAndCirc("5", "02").nextCirc)
        ' A time of day on a holiday still counts as that holiday.
        Assert.True(copy.isHoliday(New Date(2026, 12, 25, 12, 0, 0)))
        Assert.False(copy.isHoliday(New Date(2026, 12, 28)))
        Assert.Equal({"W", "WE"}, copy.getDutys())
        Dim w As DutyShip = copy.getDutyById("W")
        Assert.Equal("31", w.drivedays.ToString)
        Assert.Equal({"5/01 06:00", "5/02 06:30", "7/01 08:00"}, w.dutys.Select(Function(d) d.circ.line & "/" & d.circ.circulation & " " & d.depart.ToString("HH:mm")))
        ' Departures are read onto today's date, whatever date they were saved with.
        Assert.Equal(Date.Today, w.dutys(0).depart.Date)
        Assert.Same(w, w.dutys(2).ds)
        Assert.Equal("96", copy.getDutyShipByID("WE").drivedays.ToString)
        ' Loading a roster must not mark it as modified.
        Assert.False(copy.getDutyById("WE").modified)

        copy.save(second)
        ' Saving the reloaded copy must give byte-identical text. This shows that loading loses
        ' nothing and that saving is deterministic.
        Assert.Equal(File.ReadAllText(first), File.ReadAllText(second))
    End Sub

    <Fact>
    Public Sub RostersDriveOnTheirWeekdays()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        Dim monday As New Date(2026, 12, 14)
        For i As Integer = 0 To 6
            ' Over seven days starting on a Monday, W drives on the first five and WE on the last
            ' two.
            Assert.Equal(i < 5, ent.getDutyById("W").isActualDrive(monday.AddDays(i)))
            Assert.Equal(i >= 5, ent.getDutyById("WE").isActualDrive(monday.AddDays(i)))
        Next
        ' A DutyShip built directly in code needs only a DrivingDay value to answer isActualDrive.
        Assert.True(New DutyShip("X", New List(Of Duty), ent) With {.drivedays = New DrivingDay(4)}.isActualDrive(monday.AddDays(2)))
    End Sub

    <Fact>
    Public Sub BoardListsTodaysRunsInTimeOrder()
        Dim ent As New Enterprise(EnterpriseTests.Data("company.ent"))
        ' The rosters are read onto today; put them on a Monday so that only the weekday roster drives.
        Dim monday As New Date(2026, 12, 14)
        ' Each departure keeps its time of day but moves onto the fixed Monday.
        For Each ds As DutyShip In ent.dutyShips
            For Each d As Duty In ds.dutys
                d.depart = monday.Add(d.depart.TimeOfDay)
            Next
        Next
        Dim markt As linestation = ent.getCircByLineAndCirc("5", "01").way(1)
        Dim times = Function(l As List(Of Connection)) l.Select(Function(c) c.departure.ToString("HH:mm"))

        ' With True, departures after the given time are listed in ascending order. 6.1 hours is
        ' 06:06, so the 06:05 run is left out.
        Assert.Equal({"06:37", "08:03"}, times(markt.getConnections(True, monday.AddHours(6.1))))
        ' With False, departures before 08:30 are listed in descending order.
        Assert.Equal({"08:03", "06:37", "06:05"}, times(markt.getConnections(False, monday.AddHours(8.5))))
        Assert.Equal("5", markt.getConnections(True, monday)(0).duty.circ.line)

        Dim bahnhof As linestation = ent.getCircByLineAndCirc("5", "01").way(0)
        Assert.Equal({"06:00"}, times(bahnhof.getConnections(True, monday)))
        ' At the first stop, the backward list from 23:00 yields times different from the forward
        ' list above.
        Assert.Equal({"08:08", "06:42"}, times(bahnhof.getConnections(False, monday.AddHours(23))))
    End Sub
End Class
