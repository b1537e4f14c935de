''' <summary>
''' Holiday period held as start and end DateTime values, loaded either from two yyyyMMdd strings or
''' from the "startTicks;endTicks" text that ToString writes, so a saved holiday reloads with
''' identical instants. isRightNow and wasYesterday test a moment against the period.
''' </summary>
Public Class Holiday
    Public startdate, enddate As DateTime
    Private ent As Enterprise

    Public Sub New(ByVal start As String, ByVal ende As String, ByVal ent As Enterprise)
        startdate = New DateTime(start.Substring(0, 4), start.Substring(4, 2), start.Substring(6, 2))
        enddate = New DateTime(ende.Substring(0, 4), ende.Substring(4, 2), ende.Substring(6, 2))
        Me.ent = ent
    End Sub

    Public Sub New(ByVal savefile As String, ByVal ent As Enterprise)
        startdate = New DateTime(CLng(savefile.Split(";")(0)))
        enddate = New DateTime(CLng(savefile.Split(";")(1)))
        Me.ent = ent
    End Sub

    Public Function isRightNow(ByVal now As DateTime) As Boolean
        ' Both bounds are exclusive: a moment equal to startdate or enddate counts as outside.
        If startdate < now And now < enddate Then Return True Else Return False
    End Function

    Public Function wasYesterday(ByVal now As DateTime) As Boolean
        If startdate < now.AddDays(-1) And now.AddDays(-1) < enddate Then Return True Else Return False
    End Function

    Public Overrides Function ToString() As String
        Return startdate.Ticks & ";" & enddate.Ticks
    End Function
End Class
