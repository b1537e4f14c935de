''' <summary>
''' One stop on a circulation's route, holding the Station, the minute offset from the trip start
''' (difference), a busstieg string and the owning Circulation. switch_over_opportunities scans the
''' enterprise's circulations for other lines that stop here. getConnections scans active duty ships
''' for trips passing this station. Both match stations by reference identity on omsiinternal and
''' reach the enterprise through station.enterprise, so station must be set before either is called.
''' </summary>
<Serializable()> _
Public Class linestation
    Private v_busstieg As String
    Private v_difference As Double
    Private v_station As Station
    Private v_circulation As Circulation
    Private v_departure As DateTime

    Public Sub New(ByVal station As Station, ByVal difference As Integer, ByVal busstieg As String, ByVal circ As Circulation)
        Me.station = station
        Me.difference = difference
        Me.busstieg = busstieg
        circulation = circ
    End Sub

    ''' <summary>
    ''' showmode 0 returns an empty list, 1 lists visible line names, and any other value appends "
    ''' -&gt; " and the destination's internal name; duplicate strings are added once.
    ''' </summary>
    Public Function switch_over_opportunities(ByVal showmode As Integer) As List(Of String)
        If showmode = 0 Then
            Return New List(Of String)
        End If
        Dim ret As New List(Of String)
        For Each Circ As Circulation In station.enterprise.circulations
            Dim contianed As Boolean = False
            For Each SL As linestation In Circ.way
                ' A stop counts only if it is not the circulation's final stop, where LastIndexOf
                ' equals Count - 1; in a four-stop way a match at index 3 is ignored.
                If SL.station.omsiinternal Is station.omsiinternal And Circ.way.LastIndexOf(SL) <> Circ.way.Count - 1 Then contianed = True : Exit For
            Next
            ' Circulations of this stop's own line are skipped, as are service drives.
            If Circ.line = circulation.line Then Continue For
            If Circ.servicedrive = False And contianed = True Then
                Dim entersentance As String = ""
                If showmode = 1 Then
                    entersentance = Circ.visibleline
                Else
                    entersentance = Circ.visibleline & " -> " & Circ.destination.destination_intern
                End If
                Dim contains As Boolean = False
                For Each iinsert As String In ret
                    If entersentance = iinsert Then contains = True : Exit For
                Next
                If contains = False Then
                    ret.Add(entersentance)
                End If
            End If
        Next
        Return ret
    End Function

    Public Function getConnections(ByVal departure As Boolean, ByVal searchtime As DateTime, Optional ByVal count As Integer = 6) As List(Of Connection)
        Dim ret As New List(Of Connection)
        For Each ds As DutyShip In station.enterprise.dutyShips
            If ds.isActualDrive(searchtime) Then
                For Each dut As Duty In ds.dutys
                    For Each ls As linestation In dut.circ.way
                        If ls.station.omsiinternal Is station.omsiinternal Then
                            ' A departure needs a time after searchtime and a stop before the
                            ' last; an arrival needs a time before searchtime and a stop after the
                            ' first. Depart 10:00 with difference 7 gives 10:07, a departure for a
                            ' 10:05 search.
                            If departure And dut.depart.AddMinutes(ls.difference) > searchtime And dut.circ.way.IndexOf(ls) < dut.circ.way.Count - 1 Then
                                ret.Add(New Connection(ls, dut.depart.AddMinutes(ls.difference), dut, v_departure, True))
                            ElseIf departure = False And dut.depart.AddMinutes(ls.difference) < searchtime And dut.circ.way.IndexOf(ls) > 0 Then
                                ret.Add(New Connection(ls, dut.depart.AddMinutes(ls.difference), dut, v_departure, False))
                            End If
                        End If
                    Next
                Next
            End If
        Next
        ret.Sort()
        Return ret
    End Function

    Public Property busstieg() As String
        Get
            Return v_busstieg
        End Get
        Set(ByVal value As String)
            v_busstieg = value
        End Set
    End Property

    Public Property difference() As Double
        Get
            Return v_difference
        End Get
        Set(ByVal value As Double)
            v_difference = value
        End Set
    End Property

    Public Property station() As Station
        Get
            Return v_station
        End Get
        Set(ByVal value As Station)
            v_station = value
        End Set
    End Property

    Public Property circulation() As Backend.Circulation
        Get
            Return v_circulation
        End Get
        Set(ByVal value As Backend.Circulation)
            v_circulation = value
        End Set
    End Property

    Public Property departure() As Date
        Get
            Return v_departure
        End Get
        Set(ByVal value As Date)
            v_departure = value
        End Set
    End Property
End Class
