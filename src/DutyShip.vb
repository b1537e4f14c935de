''' <summary>
''' A duty roster: an id, the days it drives on and the runs it drives with their departures.
''' Every property setter sets modified to True, which also notifies the enterprise.
''' </summary>
Public Class DutyShip

    Private v_id As String
    Private v_drivedays As DrivingDay
    Private v_dutys As List(Of Duty)
    Private v_modified As Boolean

    Private enterprise As Enterprise

    ''' <summary>
    ''' The argument is either an existing save file or a single record separated by "$". Field
    ''' order: 0 id, 1 driving-day value, 2 duties as "line;run;departure" joined by "~". The runs
    ''' are looked up in the enterprise, so they must be loaded first. The departure is a time of
    ''' day and is put on today's date.
    ''' </summary>
    Public Sub New(ByVal savefile As String, ByVal ent As Enterprise)
        enterprise = ent

        Dim temp() As String
        If My.Computer.FileSystem.FileExists(savefile) Then
            temp = My.Computer.FileSystem.ReadAllText(savefile).Split(New Char() {CChar(vbCr)})
        Else
            temp = savefile.Split(New Char() {"$"c})
        End If

        id = temp(0).Trim
        drivedays = New DrivingDay(CInt(temp(1)))
        Dim pieces As New List(Of Duty)
        For Each tem As String In temp(2).Trim.Split(New Char() {"~"c})
            Dim lst() As String = tem.Trim.Split(New Char() {";"c})
            If lst.Length = 3 Then
                pieces.Add(New Duty(ent.getCircByLineAndCirc(lst(0), lst(1)), Date.Today.Add(TimeSpan.Parse(lst(2), Globalization.CultureInfo.InvariantCulture)), Nothing))
            End If
        Next
        dutys = pieces
        modified = False
    End Sub

    Public Sub New(ByVal id As String, ByVal dutys As List(Of Duty), ByVal ent As Enterprise)
        enterprise = ent
        Me.id = id
        Me.dutys = dutys
        modified = True
    End Sub

    ''' <summary>
    ''' True when the weekday of day is one of the driving days.
    ''' </summary>
    Public Function isActualDrive(ByVal day As Date) As Boolean
        Return drivedays.isDrivingDay(day)
    End Function

    ''' <summary>
    ''' Builds the CR LF record read by the file constructor.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim pieces As String = ""
        For Each d As Duty In dutys
            ' A duty without a run, as the timetable import leaves an unknown trip, keeps empty fields.
            Dim piece As String = ";;"
            If d.circ IsNot Nothing Then piece = d.circ.line & ";" & d.circ.circulation & ";"
            piece &= d.depart.TimeOfDay.ToString
            If pieces = "" Then pieces = piece Else pieces &= "~" & piece
        Next
        Return id & vbCrLf & drivedays.ToString & vbCrLf & pieces
    End Function

    Public Property id() As String
        Get
            Return v_id
        End Get
        Set(ByVal value As String)
            v_id = value
            modified = True
        End Set
    End Property
    Public Property drivedays() As DrivingDay
        Get
            Return v_drivedays
        End Get
        Set(ByVal value As DrivingDay)
            v_drivedays = value
            modified = True
        End Set
    End Property
    Public Property dutys() As List(Of Duty)
        Get
            Return v_dutys
        End Get
        Set(ByVal value As List(Of Duty))
            ' Every duty is pointed back at this roster. The value must not be Nothing.
            v_dutys = value
            For Each d As Duty In v_dutys
                d.ds = Me
            Next
            modified = True
        End Set
    End Property
    Public Property modified() As Boolean
        Get
            Return v_modified
        End Get
        Set(ByVal value As Boolean)
            v_modified = value
            ' Fails when there is no enterprise, and the error is ignored.
            Try
                enterprise.dutyShipChanged()
            Catch ex As Exception
            End Try
        End Set
    End Property
End Class
