''' <summary>
''' One run inside a duty, with its departure. Unlike Circulation, the setters track no changes.
''' </summary>
<Serializable()> Public Class Duty

    ''' <summary>
    ''' Backing fields that are reached only through the public properties below.
    ''' </summary>
    Private v_circ As Circulation
    Private v_depart As Date
    Private v_ds As DutyShip

    Public Sub New(ByVal circ As Circulation, ByVal depart As Date, ByVal ds As DutyShip)
        ' The constructor stores through the property setters, which here assign directly with no
        ' checks, so Nothing is accepted for circ and ds.
        Me.circ = circ
        Me.depart = depart
        Me.ds = ds
    End Sub

    Public Property circ() As Circulation
        Get
            Return v_circ
        End Get
        Set(ByVal value As Circulation)
            v_circ = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the date as given. No relation to circ or ds is enforced on set.
    ''' </summary>
    Public Property depart() As Date
        Get
            Return v_depart
        End Get
        Set(ByVal value As Date)
            v_depart = value
        End Set
    End Property
    Public Property ds() As DutyShip
        Get
            Return v_ds
        End Get
        Set(ByVal value As DutyShip)
            v_ds = value
        End Set
    End Property

End Class
