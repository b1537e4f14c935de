''' <summary>
''' Eine hochgeladene Station
''' </summary>
Public Class Station
    Friend enterprise As Enterprise

    ''' <summary>
    ''' Läd eine existierende Station aus einer Datei
    ''' </summary>
    ''' <param name="savefile">Der Pfad bzw. String, der aus der Datei einer Station raus gelesen werden kann</param>
    ''' <param name="ent">Das dazugehörige Unternehmen</param>
    ''' <remarks>Individueller Speicherstring</remarks>
    Sub New(savefile As String, ent As Enterprise)
        ' If the argument names an existing file, its contents are split on vbCr, matching the
        ' vbCrLf lines written by ToString. Trim removes the leftover line feeds. Otherwise the
        ' argument is read as a $-separated line.
        Dim items As String()
        If My.Computer.FileSystem.FileExists(savefile) Then
            items = My.Computer.FileSystem.ReadAllText(savefile).Split(vbCr)
        Else
            items = savefile.Split("$"c)
        End If
        city = items(0).Trim
        station = items(1).Trim
        ' This goes through the setters, which set modified. The flag is reset at the end.
        omsiinternal = New List(Of String)
        For Each i As String In items(2).Trim.Split("~"c)
            omsiinternal.Add(i.Trim("~"c))
        Next
        mainstation = int2Bool(CInt(items(3)))
        ' At this point enterprise is still Nothing, so the recalculation in the paymentarea
        ' setter fails and is ignored.
        paymentarea = CInt(items(4))
        Try
            For Each i As String In items(5).Trim.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' omsiid is created at declaration, so Add works here. Items 5 and 6 are optional;
                ' a failure leaves the ids read so far and an empty ibis. An empty id field gives
                ' no ids.
                omsiid.Add(CInt(i))
            Next
            v_ibis = items(6).Trim
        Catch ex As Exception
        End Try
        enterprise = ent
        modified = False
    End Sub

    ''' <summary>
    ''' Hinzufügen einer Station ohne Datei --- aus fehlerhaftem Objekt
    ''' </summary>
    ''' <param name="hof">Die Stationsdaten</param>
    ''' <param name="start">Startposition in den Stationsdaten</param>
    ''' <param name="ent">Das dazugehörige Unternehmen</param>
    Sub New(hof() As String, start As Integer, ent As Enterprise)
        ' Reads the fields at offsets 1, 3, 4 and 5 from start; offset 2 is skipped. Example:
        ' start = 10 reads hof(11), hof(13), hof(14) and hof(15).
        city = hof(start + 3).Trim
        station = hof(start + 4).Trim
        v_ibis = hof(start + 5).Trim
        v_omsiinternal = New List(Of String)
        v_omsiinternal.Add(hof(start + 1).Trim)
        mainstation = False
        paymentarea = 0
        enterprise = ent
        modified = True
    End Sub

    ''' <summary>
    ''' Hinzufügen einer Station ohne Datei --- aus Dateidaten
    ''' </summary>
    ''' <param name="hofdata">Die Stationsdaten</param>
    ''' <param name="ent">Das dazugehörige Unternehmen</param>
    Sub New(hofdata() As String, ent As Enterprise)
        ' If hofdata is too short, the remaining fields stay Nothing and the station is still
        ' created.
        Try
            v_omsiinternal = New List(Of String)
            v_omsiinternal.Add(hofdata(0).Trim)
            city = hofdata(2).Trim
            station = hofdata(3).Trim
            v_ibis = hofdata(4).Trim
        Catch ex As Exception
        End Try
        mainstation = False
        paymentarea = 0
        enterprise = ent
        modified = True
    End Sub

    ''' <summary>
    ''' Vollständige(re) erstellung als Neustation
    ''' </summary>
    ''' <param name="city">Der Zielort</param>
    ''' <param name="station">Der Zielhof</param>
    ''' <param name="mainstation">Der Status: ist Kernhof</param>
    ''' <param name="paymentarea">Die Bezahlgrenze (jedes Fahrtziel enthält einen festen Schritt (noch konfigurierbar), um den Minimalfahrpreis zu errechnen</param>
    ''' <param name="ent">Das dazugehörige Unternehmen</param>
    Sub New(city As String, station As String, mainstation As Boolean, paymentarea As Integer, ent As Enterprise)
        Me.city = city
        Me.station = station
        Me.mainstation = mainstation
        Me.paymentarea = paymentarea
        ' Left empty; the getter then supplies "city station" as the default name.
        omsiinternal = New List(Of String)
        enterprise = ent
        modified = True
    End Sub

    ''' <summary>
    ''' Gibt als Objekt mit Endungen zurück
    ''' </summary>
    ''' <returns>String</returns>
    Public Overrides Function ToString() As String
        ' Seven lines joined by vbCrLf, in the order the file constructor reads them. Example: ids
        ' {3, 7} are written as "3;7".
        Dim ids As String = ""
        For Each et As Integer In omsiid
            If ids = "" Then ids = CStr(et) Else ids = ids & ";" & CStr(et)
        Next
        Dim intrn As String = ""
        ' The getter returns the names sorted and without duplicates, so they are saved in that
        ' form.
        For Each et As String In omsiinternal
            If intrn = "" Then intrn = et Else intrn = intrn & "~" & et
        Next
        Return city & vbCrLf & station & vbCrLf & intrn & vbCrLf & CStr(bool2Int(mainstation)) & vbCrLf & CStr(paymentarea) & vbCrLf & ids & vbCrLf & v_ibis
    End Function


    Private v_city As String
    ''' <summary>
    ''' Die Ortschaft, in der die Haltestelle liegt
    ''' </summary>
    ''' <returns></returns>
    Public Property city() As String
        Get
            Return v_city
        End Get
        Set(value As String)
            v_city = value
            modified = True
        End Set
    End Property

    Private v_omsiid As New List(Of Integer)
    ''' <summary>
    ''' Alle auf das Haltestellen-Objekt matchenden Ids - abwärtskompatibel mit omsiinternal - daher getrennt
    ''' </summary>
    ''' <returns></returns>
    Public Property omsiid() As List(Of Integer)
        Get
            ' This returns the live list; adding to it does not set modified.
            Return v_omsiid
        End Get
        Set(value As List(Of Integer))
            v_omsiid = value
            modified = True
        End Set
    End Property

    Private v_ibis As String = ""
    Public Property ibis() As String
        Get
            Return v_ibis
        End Get
        Set(value As String)
            v_ibis = value
            modified = True
        End Set
    End Property

    Private v_mainstation As Boolean
    ''' <summary>
    ''' Ist die Haltestelle ein Kernhaltestelle?
    ''' </summary>
    ''' <returns></returns>
    Public Property mainstation() As Boolean
        Get
            Return v_mainstation
        End Get
        Set(value As Boolean)
            v_mainstation = value
            modified = True
        End Set
    End Property


    Private v_modified As Boolean
    Public Property modified() As Boolean
        Get
            Return v_modified
        End Get
        Set(value As Boolean)
            v_modified = value
        End Set
    End Property

    Private v_omsiinternal As List(Of String)
    ''' <summary>
    ''' Die interne Bezeichnung in OMSI 2
    ''' </summary>
    ''' <returns></returns>
    Public Property omsiinternal() As List(Of String)
        Get
            ' The getter changes the stored list. An empty list gets "city station" as its default
            ' name, then the list is sorted and adjacent duplicates are removed. modified is not
            ' set.
            If v_omsiinternal.Count = 0 Then v_omsiinternal.Add((v_city & " " & v_station).Trim)
            v_omsiinternal.Sort()
            Dim last_item As String = ""
            ' Iterates backwards so that RemoveAt does not shift entries not yet visited.
            For n As Integer = v_omsiinternal.Count - 1 To 1 Step -1
                If v_omsiinternal(n) = v_omsiinternal(n - 1) Then v_omsiinternal.RemoveAt(n)
            Next
            Return v_omsiinternal
        End Get
        Set(value As List(Of String))
            v_omsiinternal = value
            modified = True
        End Set
    End Property

    Private v_paymentarea As Integer


    ''' <summary>
    ''' Die Bezahlgrenze dieser Station
    ''' </summary>
    ''' <returns></returns>
    Public Property paymentarea() As Integer
        Get
            Return v_paymentarea
        End Get
        Set(value As Integer)
            v_paymentarea = value
            modified = True
            ' Recalculates the enterprise's payment steps on each change. If enterprise is Nothing
            ' or the recalculation fails, the exception is ignored.
            Try
                enterprise.generatePaymentSteps()
            Catch ex As Exception
            End Try
        End Set
    End Property

    Private v_station As String

    ''' <summary>
    ''' Die Kernhof-Bezeichnung
    ''' </summary>
    ''' <returns></returns>
    Public Property station() As String
        Get
            Return v_station
        End Get
        Set(value As String)
            v_station = value
            modified = True
        End Set
    End Property

End Class
