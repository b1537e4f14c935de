''' <summary>
''' Holds one fare step: a start station, an end station and a payment step. It is read from and
''' written as a semicolon-separated line, so "3;7;2" gives start 3, end 7 and step 2, and ToString
''' gives that line back. Each setter marks the entry modified. Setting the payment step also makes
''' the owning Enterprise regenerate its ticket costs, so ent must be assigned before any property
''' is set, as both constructors do.
''' </summary>
<Serializable()>
Public Class PaymentStep
    Private ent As Enterprise
    Public Sub New(infoline As String, enterprise As Enterprise)
        ent = enterprise
        Dim split As String() = infoline.Split(";")
        Me.startstation = CInt(split(0))
        Me.endstation = CInt(split(1))
        Me.paymentstep = CInt(split(2))
        ' Parsing goes through the setters, which set modified to True. Resetting it here leaves
        ' an entry that was just read from its line unmodified.
        modified = False
    End Sub
    Public Sub New(start As Integer, halt As Integer, pmstep As Integer, enterprise As Enterprise)
        ent = enterprise
        Me.startstation = start
        Me.endstation = halt
        Me.paymentstep = pmstep
        modified = True
    End Sub
    Public Overrides Function ToString() As String
        Return CStr(startstation) & ";" & CStr(endstation) & ";" & CStr(paymentstep)
    End Function

    Public Property endstation As Integer
        Get
            Return v_endstation
        End Get
        Set(value As Integer)
            v_endstation = value
            Me.modified = True
        End Set
    End Property
    Public Property paymentstep As Integer
        Get
            Return v_paymentstep
        End Get
        Set(value As Integer)
            v_paymentstep = value
            ent.generateTicketCosts()
            Me.modified = True
        End Set
    End Property

    Public Property startstation As Integer
        Get
            Return v_startstation
        End Get
        Set(value As Integer)
            v_startstation = value
            Me.modified = True
        End Set
    End Property
    Private v_endstation As Integer
    Private v_paymentstep As Integer
    Private v_startstation As Integer
    Public Property modified As Boolean
        Get
            Return v_modified
        End Get
        Set(value As Boolean)
            v_modified = value
        End Set
    End Property
    Private v_modified As Boolean
End Class
