''' <summary>
''' A binary serializer also serializes ent, so Enterprise must be serializable too.
''' </summary>
<Serializable()> Public Class TicketCost
    Private ent As Enterprise
    ''' <summary>
    ''' Format "name;step;cost", as written by ToString. CStr and CDbl both use the current culture,
    ''' so a line reads back correctly only under the same culture. The setters mark the cost as
    ''' modified, so a cost read from a line is reset to unmodified at the end.
    ''' </summary>
    Sub New(infoline As String, enterprise As Enterprise)
        Me.ent = enterprise
        Dim p() As String = infoline.Split(";"c)
        ticketname = p(0)
        paymentstep = CInt(p(1))
        cost = CDbl(p(2))
        modified = False
    End Sub
    Sub New(ticketname As String, pmstep As Integer, enterprise As Enterprise)
        Me.ent = enterprise
        Me.ticketname = ticketname
        Me.paymentstep = pmstep
        ' cost starts at -1 until it is assigned.
        cost = -1
        modified = True
    End Sub
    Public Overrides Function ToString() As String
        Return ticketname & ";" & CStr(paymentstep) & ";" & CStr(cost)
    End Function

    Private v_cost As Double
    ''' <summary>
    ''' Der Preis für ein Fahrtziel
    ''' </summary>
    ''' <returns></returns>
    Public Property cost() As Double
        Get
            Return v_cost
        End Get
        Set(value As Double)
            v_cost = value
            modified = True
        End Set
    End Property

    Private v_paymentstep As Integer
    ''' <summary>
    ''' Der Preisschritt für ein Fahrtziel
    ''' </summary>
    ''' <returns></returns>
    Public Property paymentstep() As Integer
        Get
            Return v_paymentstep
        End Get
        Set(value As Integer)
            v_paymentstep = value
            modified = True
        End Set
    End Property

    Private v_ticketname As String
    ''' <summary>
    ''' Der Name der Fahrkarte
    ''' </summary>
    ''' <returns></returns>
    Public Property ticketname() As String
        Get
            Return v_ticketname
        End Get
        Set(value As String)
            v_ticketname = value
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

End Class
