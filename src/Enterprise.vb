' Holds one transport company in memory as lists of stations, destinations, circulations, duty
' ships, payment steps, ticket names, ticket costs and holidays, and reads and writes them in
' several text formats. The constructors load from a folder of item files, from a single tagged
' file written by save, or from an array of tagged lines; decrypt unzips an archive into a
' temporary folder and then uses the folder constructor. addTimeTableData and
' addExtendedStationData add data to an instance that already exists. Payment steps are derived
' from the stations' payment areas, and ticket costs from ticket names crossed with payment-step
' values, so generatePaymentSteps runs last during loading. Property setters and the Friend
' *Changed methods raise the matching events, and the station and payment-step paths also rebuild
' the derived lists.
Imports Ionic.Zip
Imports System.IO
Imports ELROREX.Drucker.Backend.Funktionen
<Serializable()>
Public Class Enterprise
#Region "Variables"
    ''' <summary>
    ''' The lists below are set directly by the folder and file constructors, so filling them raises
    ''' no events until the lists are complete.
    ''' </summary>
    Private v_circulations As List(Of Circulation)
    Private v_destinations As List(Of Destination)
    Private v_dutyShips As List(Of DutyShip)
    Private v_longname As String
    Private v_paymentSteps As List(Of PaymentStep)
    Private v_shortname As String
    Private v_stations As List(Of Station)
    Private v_ticketCosts As List(Of TicketCost)
    ''' <summary>
    ''' Ticket names in load order. generateTicketCosts combines each name with each distinct
    ''' payment-step value.
    ''' </summary>
    Private v_ticketName As List(Of String)
    ''' <summary>
    ''' Holiday periods that isHoliday checks one by one through each period's isRightNow.
    ''' </summary>
    Private v_holidays As List(Of Holiday)
    ''' <summary>
    ''' Single dates that isHolidayDay compares by calendar day. Unlike the other lists, this one is
    ''' created inline rather than in a constructor.
    ''' </summary>
    Private v_holiday As New List(Of Date)
    ''' <summary>
    ''' Set only when the ticketName property is given a new list. Adding to or removing from the
    ''' existing list leaves it False. hasAnythingChanged returns it as its last check.
    ''' </summary>
    Private v_ticketNameChanged As Boolean
    ''' <summary>
    ''' Written by save as an integer. The file constructor sets it to True for files whose version
    ''' value is below the threshold it tests.
    ''' </summary>
    Private v_busTerminates As Boolean
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Assigns every list through its property, so order matters. The stations setter runs
    ''' generatePaymentSteps while paymentSteps and ticketName are still Nothing. That only works
    ''' because no stations exist yet, and generateTicketCosts catches the resulting exception.
    ''' Events raised here reach no handler, because none can be attached before New returns.
    ''' </summary>
    Public Sub New()
        circulations = New List(Of Circulation)
        stations = New List(Of Station)
        destinations = New List(Of Destination)
        dutyShips = New List(Of DutyShip)
        paymentSteps = New List(Of PaymentStep)
        ticketName = New List(Of String)
        ticketCosts = New List(Of TicketCost)
        v_holidays = New List(Of Holiday)
        RaiseEvent changed()
    End Sub

    ''' <summary>
    ''' Loads from a folder when place is a directory, and otherwise from a single file in the
    ''' format that save writes. When client is True, built-in service destinations and line "999"
    ''' circulations are added after loading.
    ''' </summary>
    Public Sub New(ByVal place As String, Optional ByVal client As Boolean = False)
        v_paymentSteps = New List(Of PaymentStep)
        v_ticketName = New List(Of String)
        v_circulations = New List(Of Circulation)
        v_stations = New List(Of Station)
        v_destinations = New List(Of Destination)
        v_dutyShips = New List(Of DutyShip)
        v_ticketCosts = New List(Of TicketCost)
        v_ticketName = New List(Of String)
        v_holidays = New List(Of Holiday)
        ' Every matching file under place, including subfolders, becomes one item. Stations,
        ' destinations and circulations are read in this order, and duty ships are read after the
        ' circulations.
        If My.Computer.FileSystem.DirectoryExists(place) Then
            For Each file As String In My.Computer.FileSystem.GetFiles(place, FileIO.SearchOption.SearchAllSubDirectories, "*.fphstat")
                stations.Add(New Station(file, Me))
            Next
            For Each file As String In My.Computer.FileSystem.GetFiles(place, FileIO.SearchOption.SearchAllSubDirectories, "*.fphdest")
                destinations.Add(New Destination(file, Me))
            Next
            For Each file As String In My.Computer.FileSystem.GetFiles(place, FileIO.SearchOption.SearchAllSubDirectories, "*.fphcirc")
                circulations.Add(New Circulation(file, Me))
            Next
            ' lookForNextCirc runs only after every circulation file has been added, so each call
            ' works on the complete list.
            For Each x As Circulation In circulations
                x.lookForNextCirc()
            Next
            For Each file As String In My.Computer.FileSystem.GetFiles(place, FileIO.SearchOption.SearchAllSubDirectories, "*.fphduty")
                Me.dutyShips.Add(New DutyShip(file, Me))
            Next

            Dim pms() As String
            ' The text is split on CR alone, so each piece after the first keeps the LF of a CRLF
            ' pair at its start. Pieces without ";", such as an empty last piece, are skipped.
            pms = My.Computer.FileSystem.ReadAllText(Path.Combine(place, "data.fphpms")).Split(ChrW(13))
            For Each x As String In pms
                If x.Contains(";") Then
                    Me.paymentSteps.Add(New PaymentStep(x, Me))
                End If
            Next
            Dim tik() As String
            ' Every piece is added as it stands, including its leading LF and an empty piece after
            ' a final line break. Cost lookup trims names, so the stored form still matches.
            tik = My.Computer.FileSystem.ReadAllText(Path.Combine(place, "data.fphtik")).Split(ChrW(13))
            For Each x As String In tik
                Me.ticketName.Add(x)
            Next
            Dim cost() As String
            cost = My.Computer.FileSystem.ReadAllText(Path.Combine(place, "data.fphcost")).Split(ChrW(13))
            For Each x As String In cost
                If x.Contains(";") Then
                    Me.ticketCosts.Add(New TicketCost(x, Me))
                End If
            Next
            Dim f() As String
            f = My.Computer.FileSystem.ReadAllText(Path.Combine(place, "data.fphentinfo")).Split(ChrW(13))
            ' Runs after stations, payment steps and ticket names are loaded, so pairs that were
            ' stored keep their loaded PaymentStep and TicketCost objects.
            Me.generatePaymentSteps()
            Me.shortname = f(1).Trim
            Me.longname = f(0).Trim
        Else

            Dim fi() As String
            ' Header layout is: marker, version, short name, long name and, in newer files, the
            ' busTerminates flag. Sections start after the header.
            fi = My.Computer.FileSystem.ReadAllText(place).Split(ChrW(13))
            If Not fi(0).Trim = "ELROREX Drucker Unternehmen" Then
                Throw New System.IO.InvalidDataException()
            Else
                shortname = fi(2).Trim
                longname = fi(3).Trim
                Dim i As Integer = 5
                ' The version line is compared as a number. Below 1411011 there is no flag line,
                ' so scanning starts at index 4 and the flag defaults to True. At or above it,
                ' index 4 holds the flag and sections start at 5.
                If fi(1).Trim < 1411011 Then
                    i = 4
                    busTerminates = True
                Else
                    busTerminates = Funktionen.int2Bool(fi(4).Trim)
                End If
                ' Outer scan over the lines. Each section loop stops on its end marker, and the i
                ' += 1 below then steps past it. Lines outside known sections are ignored. A
                ' section without its end marker runs past the array and throws
                ' IndexOutOfRangeException.
                Do Until i = fi.Length
                    If fi(i).Trim = "{stations}" Then
                        i += 1
                        ' Trim removes the LF left by the CR split. For example, "{stations}"
                        ' followed by CRLF and "A$B" splits into "{stations}" and LF + "A$B", and
                        ' the second piece trims to "A$B".
                        Do Until fi(i).Trim = "{end stations}"
                            ' save replaced the newlines inside each station's text with "$", so
                            ' one line here is one whole station.
                            v_stations.Add(New Station(fi(i).Trim, Me))
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{destinations}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end destinations}"
                            v_destinations.Add(New Destination(fi(i).Trim, Me))
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{circulations}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end circulations}"
                            v_circulations.Add(New Circulation(fi(i).Trim, Me))
                            i += 1
                        Loop
                        ' Linking runs again after the circulation section, once all of its
                        ' circulations have been read.
                        For Each x As Circulation In circulations
                            x.lookForNextCirc()
                        Next
                    ElseIf fi(i).Trim = "{dutyship}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end dutyship}"
                            v_dutyShips.Add(New DutyShip(fi(i).Trim, Me))
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{pms}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end pms}"
                            ' Payment-step lines were written with ";" in place of newlines.
                            Me.paymentSteps.Add(New PaymentStep(fi(i).Trim, Me))
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{tickets}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end tickets}"
                            Me.ticketName.Add(fi(i).Trim)
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{costs}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end costs}"
                            Me.ticketCosts.Add(New TicketCost(fi(i).Trim, Me))
                            i += 1
                        Loop
                    ElseIf fi(i).Trim = "{holidays}" Then
                        i += 1
                        Do Until fi(i).Trim = "{end holidays}"
                            v_holidays.Add(New Holiday(fi(i).Trim, Me))
                            i += 1
                        Loop
                    End If
                    i += 1
                Loop
                ' Runs after all sections, so stored steps and costs are reused for matching pairs
                ' and pairs without a stored entry are created.
                Me.generatePaymentSteps()
            End If
        End If
        ' Built-in entries are appended after loading. getDestinationByID returns the first match,
        ' so a loaded destination with the same code listed earlier would be picked instead of the
        ' built-in one.
        If client Then
            destinations.Add(New Destination(99901, "Leerfahrt. Bitte nicht einsteigen.", "nicht einsteigen", "Leerfahrt. Bitte", "nicht einsteigen", False, Me))
            destinations.Add(New Destination(99902, Me.shortname & " - Werkstattfahrt", "Werkstattfahrt", "", "", False, Me))
            destinations.Add(New Destination(99903, Me.shortname & " - Testfahrt", "Testfahrt", "", "", False, Me))
            destinations.Add(New Destination(99904, "Fahrschule", "Fahrschule", "", "", False, Me))
            destinations.Add(New Destination(99905, "Sonderfahrt", "Sonderfahrt", "", "", False, Me))

            destinations.Add(New Destination(99910, "Ruhepause", "Ruhepause", "", "", False, Me))

            destinations.Add(New Destination(99921, "Frohe Weihnachten", "Frohe Weihnachten", "", "", False, Me))
            destinations.Add(New Destination(99922, "Guten Rutsch!", "Guten Rutsch!", "", "", False, Me))
            destinations.Add(New Destination(99923, "Frohe Ostern", "Frohe Ostern", "", "", False, Me))

            destinations.Add(New Destination(99931, "Schwimmbadbus", "Schwimmbadbus", "", "", False, Me))
            destinations.Add(New Destination(99932, "Herzlichen Glückwunsch", "Herzlichen", "Glückwunsch", "", False, Me))
            destinations.Add(New Destination(99933, "Ersatzverkehr", "Ersatzverkehr", "", "", False, Me))
            destinations.Add(New Destination(99935, "Fahrradbus", "Fahrradbus", "", "", False, Me))


            ' The display text is built from My.Settings values at load time, so it reflects the
            ' running program's settings rather than any stored data.
            destinations.Add(New Destination(99997, "ELROREX Drucker - Version " & My.Settings.Programversion & " vom " & My.Settings.Erstelldatum, "ELROREX Drucker", "ELROREX Drucker", "Version " & My.Settings.update_version, True, Me))
            destinations.Add(New Destination(99999, "Bus endet hier", "Bus endet hier", "", "", False, Me))


            'LINIE 999/01: LEERFAHRT
            circulations.Add(New Circulation("999", "01", New List(Of linestation), True, Me.getDestinationByID(99901), Nothing, 0, shortname, Me))
            ' Each built-in circulation has line "999", an empty way list and a destination
            ' fetched by the code added above. "06" reuses 99901 and "34" reuses 99933. The string
            ' before Me is the short name for some entries and a symbol for others.
            circulations.Add(New Circulation("999", "02", New List(Of linestation), True, Me.getDestinationByID(99902), Nothing, 0, shortname, Me))
            circulations.Add(New Circulation("999", "03", New List(Of linestation), True, Me.getDestinationByID(99903), Nothing, 0, shortname, Me))
            circulations.Add(New Circulation("999", "04", New List(Of linestation), True, Me.getDestinationByID(99904), Nothing, 0, shortname, Me))
            circulations.Add(New Circulation("999", "05", New List(Of linestation), True, Me.getDestinationByID(99905), Nothing, 0, shortname, Me))
            circulations.Add(New Circulation("999", "06", New List(Of linestation), True, Me.getDestinationByID(99901), Nothing, 0, "🚌", Me))

            circulations.Add(New Circulation("999", "10", New List(Of linestation), True, Me.getDestinationByID(99910), Nothing, 0, "☕", Me))

            circulations.Add(New Circulation("999", "21", New List(Of linestation), True, Me.getDestinationByID(99921), Nothing, 0, "🎄", Me))
            circulations.Add(New Circulation("999", "22", New List(Of linestation), True, Me.getDestinationByID(99922), Nothing, 0, "🎆", Me))
            circulations.Add(New Circulation("999", "23", New List(Of linestation), True, Me.getDestinationByID(99923), Nothing, 0, "🐰", Me))

            circulations.Add(New Circulation("999", "31", New List(Of linestation), True, Me.getDestinationByID(99931), Nothing, 0, "♒", Me))
            circulations.Add(New Circulation("999", "32", New List(Of linestation), True, Me.getDestinationByID(99932), Nothing, 0, "🎂", Me))
            circulations.Add(New Circulation("999", "33", New List(Of linestation), True, Me.getDestinationByID(99933), Nothing, 0, "🚄", Me))
            circulations.Add(New Circulation("999", "34", New List(Of linestation), True, Me.getDestinationByID(99933), Nothing, 0, "🚊", Me))
            circulations.Add(New Circulation("999", "35", New List(Of linestation), True, Me.getDestinationByID(99935), Nothing, 0, "🚲", Me))

            circulations.Add(New Circulation("999", "97", New List(Of linestation), True, Me.getDestinationByID(99997), Nothing, 0, "", Me))
        End If
    End Sub

    ''' <summary>
    ''' Parses an array of tagged lines. It first edits the caller's array in place, then scans for
    ''' tags, and finally links each circulation to its destination.
    ''' </summary>
    Public Sub New(ByVal hof() As String)
        circulations = New List(Of Circulation)
        stations = New List(Of Station)
        destinations = New List(Of Destination)
        dutyShips = New List(Of DutyShip)
        paymentSteps = New List(Of PaymentStep)
        ticketName = New List(Of String)
        ticketCosts = New List(Of TicketCost)
        v_holidays = New List(Of Holiday)
        ' Drops the first character and any trailing tabs from each line; for example, "X[name]"
        ' followed by two tabs becomes "[name]". An empty line throws in Substring(1) and the
        ' empty Catch leaves it unchanged. An empty array throws later, at hof(0) in the tag scan.
        Dim l As Integer = 0
        Do
            Try
                hof(l) = hof(l).Substring(1).TrimEnd(vbTab)
            Catch
            End Try
            l += 1
        Loop Until l >= hof.Length
        l = 0
        Do
            ' The long name is the next line. This format sets no short name.
            If hof(l).StartsWith("[name]") Then
                longname = hof(l + 1).TrimEnd()
            ElseIf hof(l).StartsWith("[addterminus_allexit]") Or hof(l).StartsWith("[addterminus]") Then
                Me.destinations.Add(New Destination(hof, l, Me))
            ElseIf hof(l).StartsWith("[addterminus_list]") Then
                ' One tab-separated item per line until "[end]". l ends on the "[end]" line, and
                ' the outer increment moves past it. A list without "[end]" runs off the array and
                ' throws.
                Do
                    l += 1
                    If hof(l).StartsWith("[end]") Then Exit Do
                    Me.destinations.Add(New Destination(hof(l).Split(vbTab), Me))
                Loop
            ElseIf hof(l).StartsWith("[addbusstop]") Then
                Me.stations.Add(New Station(hof, l, Me))
            ElseIf hof(l).StartsWith("[addbusstop_list]") Then
                Do
                    l += 1
                    If hof(l).StartsWith("[end]") Then Exit Do
                    Me.stations.Add(New Station(hof(l).Split(vbTab), Me))
                Loop
            ElseIf hof(l).StartsWith("[infosystem_trip]") Then
                Me.circulations.Add(New Circulation(hof, l, Me))
                For Each circ As Circulation In circulations
                    circ.lookForDestination()
                Next
            End If
            l += 1
        Loop Until l >= hof.Length
        ' Runs after the whole array is read, so every circulation can find destinations declared
        ' after it.
        For Each circ As Circulation In circulations
            circ.lookForDestination()
        Next
    End Sub

#End Region

#Region "Import"

    ''' <summary>
    ''' Second pass over a tag array to fill ibis on stations that already exist. It expects lines
    ''' stripped the way the array constructor strips them; passing the same array after that
    ''' constructor meets this, because the constructor edits the array in place.
    ''' </summary>
    Public Sub addExtendedStationData(ByVal hof() As String)
        Dim l As Integer = 0
        Do
            If hof(l).StartsWith("[addbusstop]") Then
                ' For a single block, the internal name is at l+1 and the value at l+5. If no
                ' station has that name, the lookup returns Nothing and the assignment throws
                ' NullReferenceException.
                Me.getStationByInternalName(hof(l + 1)).ibis = hof(l + 5)
            ElseIf hof(l).StartsWith("[addbusstop_list]") Then
                Do
                    l += 1
                    If hof(l).StartsWith("[end]") Then Exit Do
                    ' For list lines, column 0 is the internal name and column 4 is the ibis
                    ' value.
                    Me.getStationByInternalName(hof(l).Split(vbTab)(0)).ibis = hof(l).Split(vbTab)(4)
                Loop
            End If
            l += 1
        Loop Until l >= hof.Length
    End Sub

    ''' <summary>
    ''' Imports timetable files from a folder in four stages: stop ids from Busstops.cfg, trip
    ''' timings from *.ttp files into matching circulations, tours from *.ttl files into new duty
    ''' ships, and a message box after each stage. It returns False when the user declines or
    ''' Busstops.cfg is missing, and True otherwise.
    ''' </summary>
    Public Function addTimeTableData(ByVal ttdata As String, Optional ByVal msg As Boolean = True) As Boolean
        If msg Then
            If MsgBox("Diese Funktion ist höchst experimentell und kann das gesamte Unternehmen beschädigen. Auf jeden Fall wird sie (einige) Zeiten In den Kursen überschreiben und alle Schichten durch neue ersetzen." & vbNewLine & "Ich bin mir dem Risiko bewusst und bestätige, dass ich eine Sicherung der Daten vorgenommen haben.", MsgBoxStyle.YesNo) = vbNo Then Return False
        End If
        ' The path is built by appending a backslash and a file name to ttdata.
        If Not My.Computer.FileSystem.FileExists(ttdata & "\Busstops.cfg") Then Return False
        'OMSI Haltestellen
        Dim stops As New List(Of KeyValuePair(Of Integer, String))
        ' All import files are read with code page 1250 and split on CR.
        Dim cfgstops() As String = My.Computer.FileSystem.ReadAllText(ttdata & "\Busstops.cfg", System.Text.Encoding.GetEncoding(1250)).Split(ChrW(13))
        Dim d = 0
        ' For each "[busstop]" tag, the name is at +1 and the numeric id at +3. A non-numeric id
        ' throws when converted to Integer. The scan stops before the last element, and a tag
        ' within the last three lines reads past the array.
        Do
            If cfgstops(d).Contains("[busstop]") Then
                stops.Add(New KeyValuePair(Of Integer, String)(cfgstops(d + 3).Trim, cfgstops(d + 1).Trim))
            End If
            d += 1
        Loop Until d >= cfgstops.Length - 1
        'Haltestellen verknüpfen
        For Each x As KeyValuePair(Of Integer, String) In stops
            ' Stations are matched by internal name. An unmatched name opens a selection dialog.
            ' If the dialog's ret is Nothing, the Add throws and the empty Catch skips that stop.
            Dim h As Station = getStationByInternalName(x.Value)
            If h Is Nothing Then
                Dim g As New Haltestellenauswahl(x.Value, Me)
                g.ShowDialog()
                h = g.ret
                g.Dispose()
            End If
            Try
                h.omsiid.Add(x.Key)
            Catch
            End Try
        Next
        MsgBox("Haltestellen geladen")
        'Linien iterieren
        For Each ttp As String In My.Computer.FileSystem.GetFiles(ttdata, FileIO.SearchOption.SearchTopLevelOnly, "*.ttp")
            Dim points As New List(Of String)
            Dim cancleStation As New List(Of Integer)
            Dim timeprofile As New List(Of KeyValuePair(Of Integer, Double))
            Dim ttpsplit() As String = My.Computer.FileSystem.ReadAllText(ttp, System.Text.Encoding.GetEncoding(1250)).Split(ChrW(13))
            d = 0
            Dim endzeit As Double = 0
            Dim name As String = "", tripnumber As String = "", ziel As String = "", line As String = ""
            Do
                ' The lines after "[trip]" hold the name, destination and line number, in that
                ' order.
                If ttpsplit(d).Contains("[trip]") Then
                    name = ttpsplit(d + 1).Trim
                    tripnumber = Path.GetFileNameWithoutExtension(ttp)
                    ziel = ttpsplit(d + 2).Trim
                    line = ttpsplit(d + 3).Trim
                ElseIf ttpsplit(d).Contains("[station]") Then
                    points.Add(ttpsplit(d + 3).Trim)
                ElseIf ttpsplit(d).Contains("[station_typ2]") Then
                    ' A numeric stop code is turned into names through the stop list. Each stop
                    ' entry with that code adds a point.
                    Dim stationcode As Integer = ttpsplit(d + 1).Trim
                    For Each x As KeyValuePair(Of Integer, String) In stops
                        If x.Key = stationcode Then
                            points.Add(x.Value)
                        End If
                    Next
                ElseIf ttpsplit(d).Contains("[profile]") Then
                    ' The value at +2 divided by 1000 is later written to the difference of the
                    ' last way point.
                    endzeit = ttpsplit(d + 2).Trim / 1000
                ElseIf ttpsplit(d).Contains("[profile_man_arr_time]") Then
                    ' "." is replaced by "," before the text is converted to Double with the
                    ' current culture, so a value such as "12.5" reads as 12.5 under a culture
                    ' whose decimal separator is a comma.
                    timeprofile.Add(New KeyValuePair(Of Integer, Double)(ttpsplit(d + 1).Trim, ttpsplit(d + 2).Trim.Replace(".", ",")))
                ElseIf ttpsplit(d).Contains("[profile_man_dep_time]") Then
                    timeprofile.Add(New KeyValuePair(Of Integer, Double)(ttpsplit(d + 1).Trim, ttpsplit(d + 2).Trim.Replace(".", ",")))
                ElseIf ttpsplit(d).Contains("[profile_otherstopping]") Then
                    ' A stop is marked for removal when the line at +2 contains "2". The stop
                    ' index comes from +1.
                    If ttpsplit(d + 2).Contains("2") Then cancleStation.Add(ttpsplit(d + 1).Trim)
                End If
                d += 1
            Loop Until d >= ttpsplit.Length - 1
            'Versatz ausrechnen
            Dim versatz As Double = 0.0
            ' All times are shifted so that the first profile entry becomes 0. For example, 3.5, 5
            ' and 8 give an offset of 3.5 and a profile of 0, 1.5 and 4.5. With an empty profile,
            ' Item(0) throws, the Catch keeps the offset at 0 and nothing is shifted.
            Try
                versatz = timeprofile.Item(0).Value
            Catch ex As Exception
            End Try
            For i As Integer = 0 To timeprofile.Count - 1
                timeprofile(i) = New KeyValuePair(Of Integer, Double)(timeprofile(i).Key, (timeprofile(i).Value - versatz))
            Next
            'Nicht-Halte streichen
            'From stationlist
            Dim index As Integer = cancleStation.Count - 1, ltd As New List(Of Integer), tdll As New List(Of KeyValuePair(Of Integer, Double))
            ' Cancelled stops are handled from the last recorded one backwards. Each removal drops
            ' that point and its profile entry, and renumbers higher keys down by one so keys
            ' still name the same remaining points. For example, with points A, B, C, D, keys 1,
            ' 2, 3 and stop 1 cancelled, B and key 1 go and keys 2 and 3 become 1 and 2.
            Do Until index = -1
                points.RemoveAt(cancleStation(index))
                For Each x As KeyValuePair(Of Integer, Double) In timeprofile
                    If x.Key > cancleStation(index) Then
                        ltd.Add(timeprofile.IndexOf(x))
                        tdll.Add(New KeyValuePair(Of Integer, Double)(x.Key - 1, x.Value))
                    ElseIf x.Key = cancleStation(index) Then
                        ltd.Add(timeprofile.IndexOf(x))
                    End If
                Next
                ' The indexes were collected in ascending list order and are removed from the
                ' highest down, so each removal leaves the remaining indexes valid. The renumbered
                ' pairs are then appended at the end.
                Dim tind As Integer = ltd.Count - 1
                Do Until tind < 0
                    timeprofile.RemoveAt(ltd(tind))
                    tind -= 1
                Loop
                For Each x As KeyValuePair(Of Integer, Double) In tdll
                    timeprofile.Add(x)
                Next
                ltd = New List(Of Integer)
                tdll = New List(Of KeyValuePair(Of Integer, Double))
                index -= 1
            Loop
            'Linie
            'Suche das richtige Ziel
            Dim linie As Circulation = Nothing
            ' Candidates are circulations whose destination internal name equals the trip
            ' destination. They are then narrowed by first stop, by all stops and by line number,
            ' and the first survivor is taken.
            Dim targets As New List(Of Circulation)
            For Each crc As Circulation In circulations
                If crc.destination.destination_intern = ziel Then targets.Add(crc)
            Next
            If targets.Count = 0 Then
                MsgBox("Keine Linie für " & tripnumber & " gefunden." & vbCrLf & "Keine Linie mit diesem Ziel. " & vbCrLf & "Dies muss kein Fehler sein.")
            ElseIf targets.Count = 1 Then
                linie = targets(0)
            Else
                'Zuerst Haltestelle
                Dim c As Integer = 0
                Do
                    Try
                        ' A candidate is kept only if its first way station lists the trip's first
                        ' point. A candidate whose check throws, for example because its way or
                        ' the trip points are empty, is kept.
                        If Not targets(c).way(0).station.omsiinternal.Contains(points.Item(0)) Then
                            targets.RemoveAt(c)
                        Else
                            c += 1
                        End If
                    Catch
                        c += 1
                    End Try
                Loop Until c >= targets.Count
                If targets.Count = 0 Then
                    MsgBox("Keine Linie für " & tripnumber & " gefunden." & vbCrLf & "Erste Haltestelle stimmt mit keiner Linie überein. " & vbCrLf & "Dies muss kein Fehler sein.")
                ElseIf targets.Count = 1 Then
                    linie = targets(0)
                Else
                    'Dann Punkte
                    c = 0
                    Do
                        Try
                            ' A candidate is dropped when any of its way stations has no internal
                            ' name among the trip points. The c -= 1 then c += 1 makes the next
                            ' pass re-check the index the removal shifted into.
                            For Each haltestelle In targets(c).way
                                Dim gefunden As Boolean = False
                                For Each omsipoint As String In haltestelle.station.omsiinternal
                                    If points.Contains(omsipoint) Then
                                        gefunden = True
                                    End If
                                Next
                                If Not gefunden Then
                                    targets.RemoveAt(c)
                                    c -= 1
                                    Exit For
                                End If
                            Next
                            c += 1
                        Catch
                            c += 1
                        End Try
                    Loop Until c >= targets.Count
                    If targets.Count = 0 Then
                        MsgBox("Keine Linie für " & tripnumber & " gefunden." & vbCrLf & "Keine Linie mit den vorgebenen Haltestellen. " & vbCrLf & "Dies muss kein Fehler sein.")
                    ElseIf targets.Count = 1 Then
                        linie = targets(0)
                    Else
                        'Nummer
                        c = 0
                        Do
                            Try
                                ' This is a substring test, so trip line "112" keeps circulations
                                ' with line "12" or "1".
                                If Not line.Contains(targets(c).line) Then
                                    targets.RemoveAt(c)
                                Else
                                    c += 1
                                End If
                            Catch
                                c += 1
                            End Try
                        Loop Until c >= targets.Count
                        If targets.Count = 0 Then
                            MsgBox("Keine Linie für " & tripnumber & " gefunden." & vbCrLf & "Keine Linie mit dieser Liniennummer. " & vbCrLf & "Dies muss kein Fehler sein.")
                        ElseIf targets.Count = 1 Then
                            linie = targets(0)
                        Else
                            ' When several candidates remain, list order decides.
                            linie = targets(0)
                        End If
                    End If
                End If
            End If
            'ZWISCHENSTAND ABSPEICHERN
            If linie Is Nothing Then
                Continue For
            Else
                ' The offset, visible line and trip number are stored. getCircByTTPName later
                ' finds the circulation by that trip number during the .ttl stage.
                linie.starttimeoffset = versatz
                linie.visibleline = line
                linie.ttpName.Add(tripnumber)
                ' Each profile value becomes the difference of the way point with the same index.
                ' Keys outside the way list are skipped by the Catch.
                For Each x As KeyValuePair(Of Integer, Double) In timeprofile
                    Try
                        linie.way(x.Key).difference = x.Value
                    Catch : End Try
                Next
                ' In a non-empty way, the last point always gets endzeit, overwriting any profile
                ' value for it.
                If linie.way.Count = 0 Then
                    Continue For
                Else : linie.way(linie.way.Count - 1).difference = endzeit
                End If
            End If
        Next
        MsgBox("Linien geladen")
        'Suche Papier-Schichten
        For Each ttl As String In My.Computer.FileSystem.GetFiles(ttdata, FileIO.SearchOption.SearchTopLevelOnly, "*.ttl")
            Dim reink As Boolean = False
            Dim sps As New List(Of DutyShip)
            Dim ttlsplit() As String = My.Computer.FileSystem.ReadAllText(ttl, System.Text.Encoding.GetEncoding(1250)).Split(ChrW(13))
            d = 0
            Do
                If ttlsplit(d).Trim.Contains("[userallowed]") Then
                    reink = True
                ElseIf ttlsplit(d).Trim = "[newtour]" Then
                    ' The id is the file name, "-" and the line after the tag. The driving days
                    ' come from the integer at +3.
                    Dim id As String = Path.GetFileNameWithoutExtension(ttl) & "-" & ttlsplit(d + 1).Trim
                    Dim days As New DrivingDay(CInt(ttlsplit(d + 3).Trim))
                    Dim pieces As New List(Of Duty)
                    ' Collects "[addtrip]" entries until the next "[newtour]" or the end of the
                    ' file.
                    d += 1
                    Do
                        If ttlsplit(d).Trim = "[addtrip]" Then
                            ' The start is today at midnight plus the minutes at +3, plus the
                            ' circulation's start offset when the trip is known. For example,
                            ' "425.5" with an offset of 3.5 gives 07:09:00. An unknown trip still
                            ' adds a Duty with no circulation.
                            Dim linie As Circulation = getCircByTTPName(ttlsplit(d + 1).Trim)
                            Dim s As Date = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                            s = s.AddMinutes(CDbl(ttlsplit(d + 3).Trim.Replace(".", ",")))
                            If linie IsNot Nothing Then
                                s = s.AddMinutes(linie.starttimeoffset)
                            End If
                            pieces.Add(New Duty(linie, s, Nothing))
                        ElseIf ttlsplit(d).Trim = "[newtour]" Then
                            ' Steps back so that, after the outer increments, the outer scan
                            ' reaches this "[newtour]" line again and starts the next tour.
                            d -= 2
                            Exit Do
                        End If
                        d += 1
                    Loop Until d >= ttlsplit.Length - 1
                    Dim duty As New DutyShip(id, pieces, Me)
                    duty.drivedays = days
                    sps.Add(duty)
                End If
                d += 1
            Loop Until d >= ttlsplit.Length - 1
            If reink = True Then
                ' New duty ships are appended to the existing list in place, so the dutyChanged
                ' event is not raised and no ship is removed.
                Me.dutyShips.AddRange(sps)
            End If
        Next
        MsgBox("Erfolgreich importiert")
        Return True
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by the property setters and the Friend methods below. changed covers the two name
    ''' properties.
    ''' </summary>
    Public Event changed()
    Public Event statChanged()
    Public Event destChanged()
    Public Event circChanged()
    Public Event dutyChanged()
    Public Event costChanged()
    Public Event ticketChanged()
    Public Event pmsChanged()
#End Region

#Region "Functions"

    ''' <summary>
    ''' Unpacks an archive into a fixed temporary folder, loads it with the folder constructor
    ''' (without built-in entries) and deletes the folder.
    ''' </summary>
    Public Shared Function decrypt(ByVal entfile As String) As Enterprise
        Dim temp As String = Path.GetTempPath() & "\ELROREX Drucker\tempent"
        Dim x As Enterprise
        ' The base is normalised and ends with a separator, so a sibling folder such as "tempent2"
        ' cannot pass the prefix test.
        Dim baseFull As String = Path.GetFullPath(temp)
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFull &= Path.DirectorySeparatorChar
        ' Files left by an earlier load that failed must not become part of this company.
        If My.Computer.FileSystem.DirectoryExists(temp) Then
            My.Computer.FileSystem.DeleteDirectory(temp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        ' The Using block releases the archive before the folder is read.
        Using zip As ZipFile = ZipFile.Read(entfile)
            Dim e As ZipEntry
            For Each e In zip
                ' Each entry's resolved target must lie under the base. An entry name such as
                ' "../x" resolves outside it and throws before that entry is written.
                Dim target As String = Path.GetFullPath(Path.Combine(temp, e.FileName))
                If Not target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                    Throw New System.IO.InvalidDataException()
                End If
                e.Extract(temp, ExtractExistingFileAction.OverwriteSilently)
            Next e
        End Using
        x = New Enterprise(temp, False)
        ' If the constructor throws, this line is not reached and the extracted files remain until
        ' the next load.
        My.Computer.FileSystem.DeleteDirectory(temp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
        Return x
    End Function

    ''' <summary>
    ''' Called by child objects and only re-raises the event, with no regeneration.
    ''' </summary>
    Friend Sub circulationChanged()
        RaiseEvent circChanged()
    End Sub

    Friend Sub destinationChanged()
        RaiseEvent destChanged()
    End Sub

    Friend Sub dutyShipChanged()
        RaiseEvent dutyChanged()
    End Sub
    ''' <summary>
    ''' Returns distinct line values in order of first appearance, found by a linear search of the
    ''' results for each circulation.
    ''' </summary>
    Public Function getLines() As List(Of String)
        Dim result As New List(Of String)
        For Each crc As Circulation In Me.circulations
            Dim a As Boolean
            a = False
            For Each rt As String In result
                If rt = crc.line Then
                    a = True
                    Exit For
                End If
            Next
            If a = False Then
                result.Add(crc.line)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns distinct duty ship ids in order of first appearance, using the same linear duplicate
    ''' check as getLines.
    ''' </summary>
    Public Function getDutys() As List(Of String)
        Dim result As New List(Of String)

        For Each duty As DutyShip In Me.dutyShips
            Dim a As Boolean
            a = False
            For Each rt As String In result
                If rt = duty.id Then
                    a = True
                    Exit For
                End If
            Next
            If a = False Then
                result.Add(duty.id)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns circulation values for one line in list order. Duplicates are kept, and an unknown
    ''' line gives an empty list.
    ''' </summary>
    Public Function getCircs(line As String) As List(Of String)
        Dim result As New List(Of String)

        For Each circ As Circulation In Me.circulations
            If circ.line = line Then result.Add(circ.circulation)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the first ship with an equal id, or Nothing. It reads the same list as
    ''' getDutyShipByID.
    ''' </summary>
    Public Function getDutyById(id As String) As DutyShip
        For Each duty As DutyShip In dutyShips
            If duty.id = id Then Return duty
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when any holiday period's isRightNow accepts the moment. An empty list gives False.
    ''' </summary>
    Public Function isHoliday(ByVal datetime As Date) As Boolean
        For Each h As Holiday In Me.v_holidays
            If h.isRightNow(datetime) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Only year, month and day are compared, so 24 Dec 10:30 matches a stored 24 Dec 00:00.
    ''' </summary>
    Public Function isHolidayDay(ByVal datetime As Date) As Boolean
        For Each h As Date In Me.v_holiday
            If h.Year = datetime.Year And h.Month = datetime.Month And h.Day = datetime.Day Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Builds a full matrix over the distinct payment areas of the stations. For areas 10 and 20
    ''' this makes four steps: (10,10) and (20,20) with 1, and the cross pairs with 0. Area 6500
    ''' paired with itself gets 13. Existing steps are kept for their pairs, and steps for areas no
    ''' station uses any more are dropped.
    ''' </summary>
    Public Sub generatePaymentSteps()
        Dim oldcodes As New List(Of Integer)
        For Each x As Station In Me.stations
            Dim a As Boolean
            a = False
            For Each rt As Integer In oldcodes
                If rt = x.paymentarea Then
                    a = True
                    Exit For
                End If
            Next
            If a = False Then
                oldcodes.Add(x.paymentarea)
            End If
        Next
        Dim newsteps As New List(Of PaymentStep)
        For Each x As Integer In oldcodes
            For Each y As Integer In oldcodes
                ' The lookup reads the old list, which is replaced only after the loop ends.
                Dim d As PaymentStep = getPaymentStepByStartAndStop(x, y)
                If d Is Nothing Then
                    If x = y And Not x = 6500 Then
                        newsteps.Add(New PaymentStep(x, y, 1, Me))
                    ElseIf x = y Then
                        newsteps.Add(New PaymentStep(x, y, 13, Me))
                    Else
                        newsteps.Add(New PaymentStep(x, y, 0, Me))
                    End If
                Else
                    newsteps.Add(d)
                End If
            Next
        Next
        ' The setter raises pmsChanged and rebuilds ticket costs, and the next line rebuilds them
        ' once more.
        Me.paymentSteps = newsteps
        generateTicketCosts()
    End Sub

    ''' <summary>
    ''' Crosses every ticket name with every distinct payment-step value. Names "A" and "B" with
    ''' values 0 and 1 give four costs. Existing costs are reused, and costs for removed names or
    ''' values are dropped. Any exception leaves ticketCosts as it was.
    ''' </summary>
    Public Sub generateTicketCosts()
        Try

            Dim oldcodes As New List(Of Integer)
            For Each x As PaymentStep In Me.paymentSteps
                Dim a As Boolean
                a = False
                For Each rt As Integer In oldcodes
                    If x.paymentstep = rt Then
                        a = True
                        Exit For
                    End If
                Next
                If a = False Then
                    oldcodes.Add(x.paymentstep)
                End If
            Next
            Dim newsteps As New List(Of TicketCost)
            For Each x As String In Me.ticketName
                For Each y As Integer In oldcodes
                    Dim d As TicketCost = getTicketCostByTicketNameAndPaymentStep(x, y)
                    If d Is Nothing Then
                        newsteps.Add(New TicketCost(x, y, Me))
                    Else
                        newsteps.Add(d)
                    End If
                Next
            Next
            ' Goes through the setter, so costChanged is raised.
            Me.ticketCosts = newsteps
        Catch
        End Try
    End Sub

    Public Function getCircByLineAndCirc(line As String, circ As String) As Circulation
        For Each x As Circulation In v_circulations
            If x.circulation = circ And x.line = line Then
                Return x
            End If
        Next
        Return Nothing
    End Function
    Public Function getCircByLine(line As String) As List(Of Circulation)
        Dim erg As New List(Of Circulation)
        For Each x As Circulation In v_circulations
            If x.line = line Then
                erg.Add(x)
            End If
        Next
        Return erg
    End Function

    ''' <summary>
    ''' Returns the first circulation whose recorded trip file names include this one, or Nothing.
    ''' </summary>
    Public Function getCircByTTPName(ttpname As String) As Circulation
        For Each x As Circulation In v_circulations
            If x.ttpName.Contains(ttpname) Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first destination with this code. The built-in circulations rely on it.
    ''' </summary>
    Public Function getDestinationByID(id As Integer) As Destination
        For Each x As Destination In v_destinations
            If x.targetcode = id Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    Public Function getDutyShipByID(id As String) As DutyShip
        For Each x As DutyShip In v_dutyShips
            If x.id = id Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    Public Function getPaymentStepByStartAndStop(start As Integer, stopp As Integer) As PaymentStep
        For Each x As PaymentStep In paymentSteps
            If x.startstation = start And x.endstation = stopp Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Both names are trimmed, so names loaded with a leading line feed still match.
    ''' </summary>
    Public Function getTicketCostByTicketNameAndPaymentStep(ticketname As String, paymentstep As Integer) As TicketCost
        For Each x As TicketCost In ticketCosts
            If x.ticketname.Trim = ticketname.Trim And x.paymentstep = paymentstep Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The trimmed name must equal one entry of a station's internal-name list. The first such
    ''' station wins.
    ''' </summary>
    Public Function getStationByInternalName(name As String) As Station
        For Each x As Station In v_stations
            If x.omsiinternal.Contains(name.Trim) Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Both parts are compared with ordinary case-sensitive string equality.
    ''' </summary>
    Public Function getStationByCityAndStationName(city As String, station As String) As Station
        For Each x As Station In v_stations
            If x.city = city And x.station = station Then
                Return x
            End If
        Next
        Return Nothing
    End Function

    Public Function getStationsByCity(city As String) As List(Of Station)
        Dim result As New List(Of Station)
        For Each x As Station In stations
            If x.city = city Then
                result.Add(x)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds ticket costs after a payment-step edit, since the set of step values may have
    ''' changed.
    ''' </summary>
    Friend Sub paymentstepChanged()
        RaiseEvent pmsChanged()
        Me.generateTicketCosts()
    End Sub

    Friend Sub priceChanged()
        RaiseEvent costChanged()
    End Sub

    ''' <summary>
    ''' Speichern eines Unternehmens in eine data-Datei
    ''' </summary>
    ''' <param name="file">Die zu exportierende Datei</param>
    Public Sub save(ByVal file As String)
        ' Writes the header that the file constructor expects, then each section between its start
        ' and end markers. Newlines inside an item's text become "$", or ";" for payment steps,
        ' costs and holidays, so each item takes one line. The existing file is overwritten.
        Dim print As String = "ELROREX Drucker Unternehmen" & vbNewLine & getInternalVersion() & vbNewLine & shortname & vbNewLine & longname & vbNewLine & bool2Int(busTerminates)
        print = print & vbNewLine & "{stations}"
        For Each x As Station In Me.v_stations
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, "$")
        Next
        print = print & vbNewLine & "{end stations}"
        print = print & vbNewLine & "{destinations}"
        For Each x As Destination In Me.v_destinations
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, "$")
        Next
        print = print & vbNewLine & "{end destinations}"
        print = print & vbNewLine & "{circulations}"
        For Each x As Circulation In Me.v_circulations
            print = print & vbNewLine & x.ToString().Replace(vbNewLine, "$")
        Next
        print = print & vbNewLine & "{end circulations}"
        print = print & vbNewLine & "{dutyship}"
        For Each x As DutyShip In Me.v_dutyShips
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, "$")
        Next
        print = print & vbNewLine & "{end dutyship}"
        print = print & vbNewLine & "{pms}"
        For Each x As PaymentStep In Me.v_paymentSteps
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, ";")
        Next
        print = print & vbNewLine & "{end pms}"
        print = print & vbNewLine & "{tickets}"
        For Each x As String In Me.v_ticketName
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, "$")
        Next
        print = print & vbNewLine & "{end tickets}"
        print = print & vbNewLine & "{costs}"
        For Each x As TicketCost In Me.v_ticketCosts
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, ";")
        Next
        print = print & vbNewLine & "{end costs}"
        print = print & vbNewLine & "{holidays}"
        For Each x As Holiday In Me.v_holidays
            print = print & vbNewLine & x.ToString.Replace(vbNewLine, ";")
        Next
        print = print & vbNewLine & "{end holidays}"
        My.Computer.FileSystem.WriteAllText(file, print, False)
    End Sub

    ''' <summary>
    ''' A station edit can change payment areas, so payment steps, and through them ticket costs,
    ''' are rebuilt.
    ''' </summary>
    Friend Sub stationChanged()
        RaiseEvent statChanged()
        Me.generatePaymentSteps()
    End Sub

    Friend Sub tickChanged()
        RaiseEvent ticketChanged()
    End Sub

    ''' <summary>
    ''' Returns True at the first modified item. Holidays have no check, and ticket names count only
    ''' through the flag set by their setter.
    ''' </summary>
    Public Function hasAnythingChanged() As Boolean

        For Each x As Circulation In Me.circulations
            If x.modified = True Then Return True
        Next
        For Each x As Destination In Me.destinations
            If x.modified = True Then Return True
        Next
        For Each x As DutyShip In Me.dutyShips
            If x.modified = True Then Return True
        Next
        For Each x As PaymentStep In Me.paymentSteps
            If x.modified = True Then Return True
        Next
        For Each x As Station In Me.stations
            If x.modified = True Then Return True
        Next
        For Each x As TicketCost In Me.ticketCosts
            If x.modified = True Then Return True
        Next

        Return v_ticketNameChanged

    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Replacing a list raises its event. Changing the returned list in place raises nothing.
    ''' </summary>
    Public Property circulations As List(Of Circulation)
        Get
            Return v_circulations
        End Get
        Set(value As List(Of Circulation))
            v_circulations = value
            RaiseEvent circChanged()
        End Set
    End Property

    Public Property destinations As List(Of Destination)
        Get
            Return v_destinations
        End Get
        Set(value As List(Of Destination))
            v_destinations = value
            RaiseEvent destChanged()
        End Set
    End Property

    Public Property dutyShips As List(Of DutyShip)
        Get
            Return v_dutyShips
        End Get
        Set(value As List(Of DutyShip))
            v_dutyShips = value
            RaiseEvent dutyChanged()
        End Set
    End Property

    Public Property longname As String
        Get
            Return v_longname
        End Get
        Set(value As String)
            v_longname = value
            RaiseEvent changed()
        End Set
    End Property

    Public Property paymentSteps As List(Of PaymentStep)
        Get
            Return v_paymentSteps
        End Get
        Set(ByVal value As List(Of PaymentStep))
            ' The setter raises pmsChanged, then rebuilds ticket costs from the new steps.
            v_paymentSteps = value
            RaiseEvent pmsChanged()
            generateTicketCosts()
        End Set
    End Property

    Public Property shortname As String
        Get
            Return v_shortname
        End Get
        Set(value As String)
            v_shortname = value
            RaiseEvent changed()
        End Set
    End Property

    Public Property stations As List(Of Station)
        Get
            Return v_stations
        End Get
        Set(value As List(Of Station))
            ' Replacing stations rebuilds payment steps, which in turn rebuilds ticket costs.
            v_stations = value
            RaiseEvent statChanged()
            generatePaymentSteps()

        End Set
    End Property

    Public Property ticketCosts As List(Of TicketCost)
        Get
            Return v_ticketCosts
        End Get
        Set(value As List(Of TicketCost))
            v_ticketCosts = value
            RaiseEvent costChanged()
        End Set
    End Property

    Public Property ticketName As List(Of String)
        Get
            Return v_ticketName
        End Get
        Set(value As List(Of String))
            ' Marks ticket names as changed for hasAnythingChanged, then rebuilds costs for the
            ' new names.
            v_ticketName = value
            RaiseEvent ticketChanged()
            v_ticketNameChanged = True
            generateTicketCosts()
        End Set
    End Property

    Public Property busTerminates As Boolean
        Get
            Return v_busTerminates
        End Get
        Set(value As Boolean)
            ' Unlike the other setters, this one raises no event.
            v_busTerminates = value
        End Set
    End Property
#End Region

End Class
