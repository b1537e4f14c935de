''' <summary>
''' Holds one destination display: a numeric target code, an internal name, a one-line text and a
''' two-line text with a flag for a big top line. It is built from saved text (a file or a "$"
''' record), from hof lines, from a hof string array, or from values. ToString writes the same
''' six-line layout the text constructors read. Every setter raises modified, which notifies the
''' enterprise, and save first normalises a two-line text that has only one line filled.
''' </summary>
Public Class Destination

    Private enterprise As Enterprise

    ''' <summary>
    ''' Fields are 0 target code, 1 internal name, 2 one-line text, 3 and 4 two-line top and bottom,
    ''' and 5 big top as 0/1. File text is split on CR only, so Trim removes the LF left at the
    ''' start of each later field.
    ''' </summary>
    Public Sub New(ByVal savefile As String, ByVal ent As Enterprise)
        ' Set first so that each setter below can notify the enterprise.
        enterprise = ent

        Dim temp() As String
        If My.Computer.FileSystem.FileExists(savefile) Then
            temp = My.Computer.FileSystem.ReadAllText(savefile).Split(New Char() {CChar(vbCr)})
        Else
            temp = savefile.Split(New Char() {"$"c})
        End If

        targetcode = CInt(temp(0))
        destination_intern = temp(1).Trim
        destination_oneline = temp(2).Trim
        destination_twoline_top = temp(3).Trim
        destination_twoline_bottom = temp(4).Trim
        destination_twoline_top_big = int2Bool(CInt(temp(5)))
        modified = False
    End Sub

    Public Sub New(ByVal hof() As String, ByVal start As Integer, ByVal ent As Enterprise)
        enterprise = ent
        ' Reads the lines after start; the line at start + 3 is not read, and the two-line texts
        ' come before the one-line text.
        targetcode = hof(start + 1).Trim
        destination_intern = hof(start + 2).Trim
        destination_twoline_top = hof(start + 4).Trim
        destination_twoline_bottom = hof(start + 5).Trim
        destination_oneline = hof(start + 6).Trim
        destination_twoline_top_big = False
        modified = True
    End Sub

    Public Sub New(ByVal hofstring() As String, ByVal ent As Enterprise)

        enterprise = ent

        ' A short array stops at the first missing index: the fields before it are kept and the
        ' rest stay unset.
        Try
            targetcode = hofstring(1).Trim
            destination_intern = hofstring(2).Trim
            destination_oneline = hofstring(3).Trim
            destination_twoline_top = hofstring(4).Trim
            destination_twoline_bottom = hofstring(5).Trim
        Catch ex As Exception
        End Try

        destination_twoline_top_big = False
        modified = True
    End Sub

    Public Sub New(ByVal targetcode As Integer, ByVal destination_intern As String, ByVal destination_oneline As String, ByVal destination_twoline_top As String, ByVal destination_twoline_bottom As String, ByVal destination_twoline_top_big As Boolean, ByVal ent As Enterprise)
        enterprise = ent

        Me.targetcode = targetcode
        Me.destination_intern = destination_intern
        Me.destination_oneline = destination_oneline
        Me.destination_twoline_bottom = destination_twoline_bottom
        Me.destination_twoline_top = destination_twoline_top
        Me.destination_twoline_top_big = destination_twoline_top_big

        modified = True
    End Sub

    Public Sub New(ByVal str As String)

        ' Same layout as the file format, but with no enterprise, so modified notifies nothing.
        Dim temp() As String = str.Split(New Char() {CChar(vbCr)})
        targetcode = CInt(temp(0))
        destination_intern = temp(1).Trim
        destination_oneline = temp(2).Trim
        destination_twoline_top = temp(3).Trim
        destination_twoline_bottom = temp(4).Trim
        destination_twoline_top_big = int2Bool(CInt(temp(5)))
        enterprise = Nothing
        modified = False
    End Sub

    Public Sub save(ByVal file As String)

        ' Normalising changes this object and marks it modified before it is written.
        checkForOnlyOneDestinationOnDualLineDestination()

        My.Computer.FileSystem.WriteAllText(file, Me.ToString, False)
    End Sub

    Public Sub checkForOnlyOneDestinationOnDualLineDestination()
        ' If only one two-line text is filled, it becomes the one-line text and is cleared: top
        ' "Hbf" with an empty bottom gives one-line "Hbf" and an empty top. If both are filled or
        ' both are empty, nothing changes. Nothing compares equal to "" here.
        If destination_twoline_bottom = "" And destination_twoline_top <> "" Then
            destination_oneline = destination_twoline_top
            destination_twoline_top = ""
        ElseIf destination_twoline_top = "" And destination_twoline_bottom <> "" Then
            destination_oneline = destination_twoline_bottom
            destination_twoline_bottom = ""
        End If

    End Sub

    Public Overrides Function ToString() As String

        Return targetcode & vbCrLf & _
                destination_intern & vbCrLf & _
                destination_oneline & vbCrLf & _
                destination_twoline_top & vbCrLf & _
                destination_twoline_bottom & vbCrLf & _
                bool2Int(destination_twoline_top_big)
    End Function

    Private v_destination_intern As String
    Private v_destination_oneline As String
    Private v_destination_twoline_bottom As String
    Private v_destination_twoline_top As String
    Private v_destination_twoline_top_big As Boolean

    Private v_modified As Boolean
    Private v_targetcode As Integer

    Public Property destination_intern() As String
        Get
            Return v_destination_intern
        End Get
        Set(ByVal value As String)
            v_destination_intern = value
            modified = True
        End Set
    End Property
    Property destination_oneline() As String
        Get
            Return v_destination_oneline
        End Get
        Set(ByVal value As String)
            v_destination_oneline = value
            modified = True
        End Set
    End Property
    Public Property destination_twoline_bottom() As String
        Get
            Return v_destination_twoline_bottom
        End Get
        Set(ByVal value As String)
            v_destination_twoline_bottom = value
            modified = True
        End Set
    End Property
    Public Property destination_twoline_top() As String
        Get
            Return v_destination_twoline_top
        End Get
        Set(ByVal value As String)
            v_destination_twoline_top = value
            modified = True
        End Set
    End Property
    Public Property destination_twoline_top_big() As Boolean
        Get
            Return v_destination_twoline_top_big
        End Get
        Set(ByVal value As Boolean)
            v_destination_twoline_top_big = value
            modified = True
        End Set
    End Property
    Public ReadOnly Property linetarget() As Boolean
        Get
            ' True when any run of the enterprise uses this target code. It needs an enterprise,
            ' so it throws on an object built from text alone. A run with no destination reports
            ' code 0 through its placeholder.
            For Each cir As Circulation In enterprise.circulations
                If cir.destination.targetcode = targetcode Then Return True
            Next

            Return False

        End Get
    End Property
    Public Property modified() As Boolean
        Get
            Return v_modified
        End Get
        Set(ByVal value As Boolean)
            ' Notifies on every assignment and swallows any exception, so without an enterprise it
            ' only stores the flag.
            v_modified = value
            Try
                enterprise.destinationChanged()
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property targetcode() As Integer
        Get
            Return v_targetcode
        End Get
        Set(ByVal value As Integer)
            v_targetcode = value
            modified = True
        End Set
    End Property
End Class
