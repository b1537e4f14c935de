''' <summary>
''' One stop time of a duty, ordered by time elapsed since starttime.
''' </summary>
Public Class Connection
    Implements IComparable

    ''' <summary>
    ''' Stop at which this time applies; it is stored here and not used by the comparison.
    ''' </summary>
    Public linestation As linestation

    Public departure As Date

    Public duty As Duty

    ''' <summary>
    ''' Chooses the sort direction in CompareTo: True sorts by ascending elapsed time and False by
    ''' descending.
    ''' </summary>
    Private depart As Boolean = False
    ''' <summary>
    ''' Reference time against which departure is measured; each Connection carries its own.
    ''' </summary>
    Private starttime As Date

    Public Sub New(ByVal ls As linestation, ByVal dp As Date, ByVal d As Duty, ByVal st As Date, ByVal depart As Boolean)
        Me.linestation = ls
        Me.departure = dp
        Me.duty = d
        Me.starttime = st
        Me.depart = depart
    End Sub

    Function CompareTo(ByVal o As Object) As Integer Implements IComparable.CompareTo
        If Not (TypeOf o Is Connection) Then
            ' Any argument that is not a Connection, including Nothing, throws instead of
            ' returning an order.
            Throw New System.ArgumentException("o muss vom Typ 'MeinTyp'" & _
            "sein, ist aber vom Typ '" & _
            TypeName(o) + "'.")
        End If

        Dim compObij As Connection = CType(o, Connection)

        Dim diff1 As TimeSpan

        ' Times before the start count as the next day. For example, start 22:00 and departure
        ' 01:00 give 3 hours.
        If compObij.departure < compObij.starttime Then
            ' Adds exactly one day, so a departure more than a day before the start still yields a
            ' negative span.
            diff1 = compObij.departure.AddDays(1) - compObij.starttime
        Else
            diff1 = compObij.departure - compObij.starttime
        End If

        Dim diff2 As TimeSpan

        ' The same wrap rule, applied to this instance.
        If departure < starttime Then
            diff2 = departure.AddDays(1) - starttime
        Else
            diff2 = departure - starttime
        End If

        If diff1 = diff2 Then
            Return 0
        ElseIf (diff1 < diff2 And depart) Or (diff1 > diff2 And depart = False) Then
            Return 1
        Else
            Return -1
        End If
    End Function 'CompareTo
End Class
