''' <summary>
''' Holds one bus run: its line and run number, the ordered stops with minute offsets, destination,
''' service-drive flag, following run, departure difference, shown line and ttp names. A run is
''' built from saved text (a file or a "$" record), from lines of a hof array, from given values, or
''' from text plus a station list. ToString writes the same newline-separated layout the text
''' constructors read. The next run and the destination are first held as keys and resolved later
''' through the enterprise by lookForNextCirc and lookForDestination, so the enterprise must hold
''' all runs and destinations before those calls. Every property setter raises modified, which also
''' notifies the enterprise.
''' </summary>
Public Class Circulation

    Private v_circulation As String

    Private v_departdifference As Integer

    Private v_destination As Destination
    ''' <summary>
    ''' Destination id that only the hof constructor sets; lookForDestination resolves it when no
    ''' destination object is held, and it is 0 otherwise.
    ''' </summary>
    Private dest As Integer

    Private v_line As String

    Private v_ttpName As New List(Of String)

    Private v_modified As Boolean
    Private v_nextCirc As Circulation
    ''' <summary>
    ''' Line and run of the following run as read from text. Only lookForNextCirc turns them into
    ''' nextCirc, and ToString writes nextCirc rather than these keys, so until then the link is
    ''' saved as 0 and 0.
    ''' </summary>
    Private nextC, nextL As String

    Private v_servicedrive As Boolean
    Private v_way As List(Of linestation)

    Private v_visibleline As String

    Public starttimeoffset As Double

    Private enterprise As Enterprise

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The argument is either an existing save file or a single record separated by "$". Field
    ''' order: 0 line, 1 run, 2 stops, 3 service drive as 0/1, 4 destination code, 5 and 6 next line
    ''' and run, 7 depart difference, 8 visible line, 9 the ttp names.
    ''' </summary>
    Public Sub New(ByVal savefile As String, ByVal ent As Enterprise)

        ' File text is split on CR only, so every field after the first still begins with the LF
        ' of the CRLF that ToString writes; the Trim calls remove it.
        If My.Computer.FileSystem.FileExists(savefile) Then
            Dim temp() As String = My.Computer.FileSystem.ReadAllText(savefile).Split(New Char() {CChar(vbCr)})

            ' Set before any property, because string2Way resolves stations through the enterprise
            ' and each setter notifies it.
            enterprise = ent

            line = temp(0)
            circulation = temp(1).Trim
            way = string2Way(temp(2).Trim)

            servicedrive = int2Bool(CInt(temp(3)))
            destination = ent.getDestinationByID(temp(4))

            ' A missing or non-numeric field 7 leaves the difference at 0.
            Try : departdifference = CInt(temp(7))
            Catch : End Try

            ' Kept as keys only, since the run they name may not be loaded yet.
            nextL = temp(5).Trim
            nextC = temp(6).Trim
            Try : visibleline = temp(8).Trim
            Catch : End Try
            ' Field 9 may be missing too. Blank ttp names are skipped.
            Try
                For Each ttpn As String In temp(9).Split(New Char() {";"c})
                    If ttpn.Trim <> "" Then ttpName.Add(ttpn.Trim)
                Next
            Catch : End Try

            ' A difference equal to the shown line text is cleared. Because visibleline falls back
            ' to line when unset, line "12" with difference 12 and no field 8 gives a difference
            ' of 0.
            If departdifference.ToString = visibleline Then departdifference = 0
            ' The setters above mark the run as modified; a run read from a file starts unmodified.
            modified = False
        Else
            ' Not a file, so the argument is parsed as one "$"-separated record.
            Dim temp() As String = savefile.Split(New Char() {"$"c})
            enterprise = ent

            line = temp(0)
            circulation = temp(1).Trim
            way = string2Way(temp(2).Trim)

            servicedrive = int2Bool(CInt(temp(3)))
            destination = ent.getDestinationByID(temp(4))

            Try : departdifference = CInt(temp(7))
            Catch : End Try

            nextL = temp(5).Trim
            nextC = temp(6).Trim
            nextCirc = Nothing

            ' Unlike the file branch, field 8 is stored untrimmed here.
            Try : visibleline = temp(8)
            Catch : End Try

            Try
                For Each ttpn As String In temp(9).Split(New Char() {";"c})
                    If ttpn.Trim = "" Then
                    Else
                        ttpName.Add(ttpn.Trim)
                    End If
                Next
            Catch ex As Exception
                ' A missing field 9 leaves the run with an empty ttp name list.
                ttpName = New List(Of String)
            End Try

            If departdifference.ToString = visibleline Then departdifference = 0
            modified = False
        End If

    End Sub

    Public Sub lookForNextCirc()
        ' Writes the backing field directly, so resolving the link does not mark the run modified.
        v_nextCirc = enterprise.getCircByLineAndCirc(nextL, nextC)
    End Sub

    Public Sub lookForDestination()
        ' Also bypasses the setter, so a lazy lookup from the destination getter does not mark the
        ' run modified.
        v_destination = enterprise.getDestinationByID(dest)
    End Sub

    Public Sub New(ByVal hof() As String, ByVal start As Integer, ByVal ent As Enterprise)

        enterprise = ent

        ttpName = New List(Of String)

        ' The line after start holds line and run together: the last two characters are the run
        ' and the rest is the line, so "10501" gives line "105" and run "01". A one-character
        ' value such as "7" makes both calls throw, which gives run "7" and line "".
        Dim le As String = hof(start + 1).Trim

        Try
            circulation = le.Substring(le.Length - 2)
        Catch ex As Exception
            circulation = le
        End Try
        Try
            line = le.Remove(le.Length - 2)
        Catch ex As Exception
            line = ""
        End Try

        dest = hof(start + 3)

        ' Scans forward from start to the first line starting with the stop-list tag; with no such
        ' line the index runs past the array and throws.
        Dim temp As Integer = 0
        Dim i As Integer = start
        Do Until temp

            If hof(i).StartsWith("[infosystem_busstop_list]") Then
                temp = i
            Else
                i += 1
            End If

        Loop

        ' The line after the tag holds the stop count and the stop names follow it: a tag at 40
        ' with count 3 puts stops at 42, 43 and 44, so last_station is 44.
        Dim last_station As Integer = temp + CDbl(hof(temp + 1)) + 1
        i = temp + 2

        way = New List(Of linestation)

        Do

            ' Stops whose name the enterprise cannot resolve are dropped; the others start with a
            ' difference of 0 and an empty busstieg.
            Dim newstat As New linestation(ent.getStationByInternalName(hof(i)), 0, "", Me)
            If newstat.station Is Nothing Then

            Else
                way.Add(newstat)
            End If

            i += 1

        Loop Until i > last_station

        ' The hof data carries no service drive, next run or difference, so defaults are set and
        ' the new run is marked modified.
        servicedrive = False
        nextCirc = Nothing
        departdifference = 0
        modified = True

    End Sub

    Public Sub New(ByVal line As String, ByVal circulation As String, ByVal way As List(Of linestation), ByVal servicedrive As Boolean, ByVal destination As Destination, ByVal nextCirc As Circulation, ByVal departdifference As Integer, ByVal visibleline As String, ByVal ent As Enterprise)

        ' way must not be Nothing, because its setter walks the list to make this run the owner of
        ' each stop.
        Me.line = line
        Me.circulation = circulation
        Me.way = way
        Me.servicedrive = servicedrive
        Me.destination = destination
        Me.nextCirc = nextCirc
        Me.departdifference = departdifference
        enterprise = ent
        Me.visibleline = visibleline

        modified = True
        ttpName = New List(Of String)
    End Sub

    ''' <summary>
    ''' Works without an enterprise: stations are matched in the given list, the destination is
    ''' taken as given and no next run is read.
    ''' </summary>
    Public Sub New(ByVal str As String, ByVal dest As Destination, ByVal stations As List(Of Station))

        Dim temp() As String = str.Split(New Char() {CChar(vbCr)})
        enterprise = Nothing

        ttpName = New List(Of String)

        line = temp(0)
        circulation = temp(1).Trim
        way = string2Way(temp(2).Trim, stations)

        servicedrive = int2Bool(CInt(temp(3).Trim))
        destination = dest

        Try : departdifference = CInt(temp(7).Trim)
        Catch : End Try

        nextL = Nothing
        nextC = Nothing
        nextCirc = Nothing

        Try : visibleline = temp(8).Trim
        Catch : End Try

        If departdifference.ToString = visibleline Then departdifference = 0
        ' The setters above mark the run as modified; a run read from text starts unmodified.
        modified = False
    End Sub

    Public Sub save(ByVal file As String)

        ' Runs whose line has exactly four characters and starts with "999" are never written:
        ' "9991" is skipped, while "999" or "99912" are saved.
        If line.Length = 4 And line.StartsWith("999") Then
            Exit Sub
        End If
        My.Computer.FileSystem.WriteAllText(file, Me.ToString, False)
    End Sub

    Public Overrides Function ToString() As String

        ' ttp names are joined with ";", the separator the constructors split on.
        Dim ttpN As String = ""
        Try
            For Each ttp As String In ttpName
                If ttpN = "" Then
                    ttpN = ttp
                Else
                    ttpN &= ";" & ttp
                End If
            Next
        Catch ex As Exception

        End Try

        ' Fields are joined by CRLF in the order the text constructors read them. destination goes
        ' through its getter, so a missing destination is written as target code 0.
        If nextCirc Is Nothing Then
            Return line & vbCrLf & _
            circulation & vbCrLf & _
            way2String(way) & vbCrLf & _
            bool2Int(servicedrive) & vbCrLf & _
            destination.targetcode & vbCrLf & _
            0 & vbCrLf & _
            0 & vbCrLf & _
            departdifference & vbCrLf & _
            visibleline & vbCrLf & ttpN
        Else
            Return line & vbCrLf & _
           circulation & vbCrLf & _
           way2String(way) & vbCrLf & _
           bool2Int(servicedrive) & vbCrLf & _
           destination.targetcode & vbCrLf & _
           nextCirc.line & vbCrLf & _
           nextCirc.circulation & vbCrLf & _
           departdifference & vbCrLf & _
           visibleline & vbCrLf & ttpN
        End If
    End Function

    Public Sub refreshWithNewStartTime(ByVal start As Date)

        ' Each stop's departure is start plus its difference in minutes: a start of 8:00 and a
        ' difference of 7 give 8:07.
        For Each ls As linestation In way
            ls.departure = start.AddMinutes(ls.difference)
        Next

    End Sub

    ''' <summary>
    ''' Stops are separated by "~" and each one is "name;difference;busstieg". Entries that do not
    ''' split into exactly three parts are skipped, and a non-numeric difference throws. Names are
    ''' looked up in the enterprise unless a station list is given, and a name that is not found
    ''' still yields a stop with no station.
    ''' </summary>
    Public Function string2Way(ByVal str As String, Optional ByVal stations As List(Of Station) = Nothing) As List(Of linestation)

        Dim retour As New List(Of linestation)

        Dim temp() As String = str.Split(New Char() {"~"c})
        For Each tem As String In temp

            Dim lst() As String = tem.Trim.Split(New Char() {";"c})
            If lst.Length = 3 Then
                If stations Is Nothing Then
                    retour.Add(New linestation(enterprise.getStationByInternalName(lst(0)), CInt(lst(1)), lst(2), Me))
                Else
                    retour.Add(New linestation(getStationByInternalName(lst(0), stations), CInt(lst(1)), lst(2), Me))
                End If
            End If

        Next

        Return retour
    End Function

    ''' <summary>
    ''' Returns the first station in the list whose omsiinternal contains the name, or Nothing.
    ''' </summary>
    Public Function getStationByInternalName(ByVal intName As String, ByVal stations As List(Of Station)) As Station
        For Each stat As Station In stations
            If stat.omsiinternal.Contains(intName) Then Return stat
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reverses string2Way: stops without a station are left out, and each stop is written with
    ''' element 0 of its station's omsiinternal, which need not be the value it was looked up by.
    ''' </summary>
    Public Function way2String(ByVal way As List(Of linestation)) As String
        Dim retour As String = ""

        For Each ls As linestation In way
            If ls.station Is Nothing Then

            Else
                If retour = "" Then
                    retour = ls.station.omsiinternal(0) & ";" & ls.difference & ";" & ls.busstieg
                Else
                    retour &= "~" & ls.station.omsiinternal(0) & ";" & ls.difference & ";" & ls.busstieg
                End If
            End If


        Next

        Return retour
    End Function

    Public Property circulation() As String
        Get
            Return v_circulation
        End Get
        Set(ByVal value As String)
            v_circulation = value
            modified = True
        End Set
    End Property
    Public Property departdifference() As Integer
        Get
            Return v_departdifference
        End Get
        Set(ByVal value As Integer)
            v_departdifference = value
            modified = True
        End Set
    End Property
    Public Property destination() As Destination
        Get
            ' The destination is looked up on first read. If it is still missing, a placeholder
            ' with target code 0 is returned but not stored, so each such read builds a new one.
            If v_destination Is Nothing Then

                lookForDestination()

                If v_destination Is Nothing Then
                    Return New Destination(0, "Ziel nicht vorhanden", "Ziel nicht vorhanden", "", "", False, enterprise)
                End If
            End If
            Return v_destination
        End Get
        Set(ByVal value As Destination)
            v_destination = value
            modified = True
        End Set
    End Property
    Public Property line() As String
        Get
            Return v_line
        End Get
        Set(ByVal value As String)
            v_line = value
            modified = True
        End Set
    End Property
    Public Property visibleline() As String
        Get
            ' In VB an empty string also equals Nothing, so an empty visible line falls back to
            ' line too.
            If v_visibleline = Nothing Then
                Return v_line
            Else
                Return v_visibleline
            End If
        End Get
        Set(ByVal value As String)
            v_visibleline = value
            modified = True
        End Set
    End Property

    Public Property ttpName() As List(Of String)
        Get
            Return v_ttpName
        End Get
        Set(ByVal value As List(Of String))
            v_ttpName = value
            modified = True
        End Set
    End Property

    Public Property modified() As Boolean
        Get
            Return v_modified
        End Get
        Set(ByVal value As Boolean)
            ' Every assignment, True or False, notifies the enterprise. Any exception there is
            ' swallowed, including the NullReferenceException raised when enterprise is Nothing.
            v_modified = value

            Try
                enterprise.circulationChanged()
            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property nextCirc() As Circulation
        Get
            Return v_nextCirc
        End Get
        Set(ByVal value As Circulation)
            v_nextCirc = value
            modified = True
        End Set
    End Property
    Public Property servicedrive() As Boolean
        Get
            Return v_servicedrive
        End Get
        Set(ByVal value As Boolean)
            v_servicedrive = value
            modified = True
        End Set
    End Property
    Public Property way() As List(Of linestation)
        Get
            Return v_way
        End Get
        Set(ByVal value As List(Of linestation))
            v_way = value

            ' Takes over the given list: the circulation of each stop is set to this run.
            For Each ls As linestation In v_way
                ls.circulation = Me
            Next
            modified = True
        End Set
    End Property

End Class
