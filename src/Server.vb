Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A server that accepts connections by clients.
''' </summary>
Public Class Server
    ''' <summary>
    ''' Every event is raised on the reading thread of the client that sent the command, not on the
    ''' thread that created the server, so handlers run on that thread.
    ''' </summary>
    Event nextStation()
    Event lastStation()
    Event loadLine(ByVal line As String, ByVal circ As String)
    Event setTime(ByVal time As Date)
    Event ibis()

    Private listener As TcpListener
    Private client As New TcpClient
    ''' <summary>
    ''' Listens on port 21352 on every local address.
    ''' </summary>
    Private ipendpoint As New IPEndPoint(IPAddress.Any, 21352)
    Private list As New List(Of Connection)
    ''' <summary>
    ''' The list removes a connection by value, which matches the entry whose stream, reader, writer
    ''' and nick fields hold the same references.
    ''' </summary>
    Private Structure Connection
        Dim stream As NetworkStream
        Dim streamw As System.IO.StreamWriter
        Dim streamr As System.IO.StreamReader
        Dim nick As String
    End Structure

    ''' <summary>
    ''' Each line is flushed at once. A write error on one client is swallowed so the rest still get
    ''' the line; that client's own reading thread removes it.
    ''' </summary>
    Private sub sendToAllClients(ByVal s as string)
        ' The list is shared with the accept thread and every client's thread, so each use of it
        ' holds its lock.
        SyncLock list
            For Each x As Connection In list
                Try
                    x.streamw.writeline(s)
                    x.streamw.Flush()
                Catch
                End Try
            Next
        End SyncLock
    End sub


    Private Sub listenToConnection(ByVal con As Connection)
        While True
            Try
                ' When the client disconnects, ReadLine gives Nothing, no command matches, and the
                ' StartsWith call throws, which ends in the Catch below.
                Dim s As String = con.streamr.ReadLine()
                If s = "/next" Then
                    RaiseEvent nextStation()
                ElseIf s = "/last" Then
                    RaiseEvent lastStation()
                ElseIf s = "/ibis" Then
                    RaiseEvent ibis()
                ElseIf s = "/line" Then
                    ' Multi-line text is sent on one protocol line, with "$" in place of each line
                    ' break.
                    con.streamw.writeline("/line " & me.actLineCirc.ToString.Replace(vbcrlf, "$"))
                    con.streamw.flush()
                ElseIf s = "/dest" Then
                    con.streamw.writeline("/dest " & me.actLineCirc.Destination.ToString.Replace(vbcrlf, "$"))
                    con.streamw.flush()


                ElseIf s.startswith("/line") Then
                    RaiseEvent loadLine(s.Split(" "c)(1), s.Split(" "c)(2))

                ElseIf s.StartsWith("/time") Then
                    ' The number is read as ticks, which are 100-nanosecond units. Text that is
                    ' not a number throws, and the client is dropped.
                    RaiseEvent setTime(new date(cLng(S.Split(" "c)(1))))
                Else
                    con.streamw.WriteLine("/fail Command not recognized " & s)
                    con.streamw.Flush()
                End If
            Catch
                ' Any error while reading or answering a command removes the client and ends its
                ' thread.
                SyncLock list
                    list.Remove(con)
                End SyncLock
                con.stream.Close()
                Exit While
            End Try
        End while

    End Sub


    ''' <summary>
    ''' The property setters below also broadcast to clients, but the list is still empty here, so
    ''' only the fields are set.
    ''' </summary>
    Public Sub New(ByVal ent As Enterprise, ByVal linecirc As Circulation, ByVal actpos As Integer)
        actEnterprise = ent
        Me.actLineCirc = linecirc
        Me.actPosition = actpos

        ' The listener must be started before the accept thread runs, since that thread calls
        ' AcceptTcpClient on it.
        listener = New TcpListener(ipendpoint)
        listener.start()

        rt.start()
    End Sub

    ''' <summary>
    ''' Returns True only after the client sent a matching version and got the full current state.
    ''' On False the stream is already closed.
    ''' </summary>
    Private Function initClient(ByVal con As Connection) As Boolean
        con.streamw.WriteLine("/inithandshake")
        con.streamw.Flush()
        con.streamw.WriteLine("/ig Willkommen auf dem Plugininterface des ELROREX Druckers")
        con.streamw.Flush()
        con.streamw.WriteLine("/ig Um Hilfe nach dem Handshake zu bekommen, geben sie bitte /help ein.")
        con.streamw.Flush()
        con.streamw.WriteLine("/ig Geben sie nun bitte ""/version " & Funktionen.getInternalVersion() & """ ein.")
        con.streamw.Flush()
        con.streamw.WriteLine("/version")
        con.streamw.Flush()
        Dim s As String = con.streamr.ReadLine()

        If Not s.StartsWith("/version") Then
            con.streamw.WriteLine("/error Protocolmismatch. Terminating Connection")
            con.streamw.Flush()
            con.stream.Close()
            Return False
        End If

        ' "/version 1.5" gives the number 1.5, which must equal the internal version. Text that is
        ' not a number throws to the caller in init.
        If CDbl(s.Replace("/version ", "")) = Funktionen.getInternalVersion() Then
            con.streamw.WriteLine("/ok Version is okay. Beginning sending actual content")
            con.streamw.Flush()
            For Each x As Station In Me.actEnterprise.stations
                con.streamw.WriteLine("/stat " & x.ToString.Replace(vbCrLf, "$"))
                con.streamw.Flush()
            Next
            con.streamw.WriteLine("/dest " & v_actlinecirc.destination.ToString.Replace(vbcrlf, "$"))
            con.streamw.flush()
            con.streamw.WriteLine("/circ " & me.actLineCirc.ToString.Replace(vbcrlf, "$"))
            con.streamw.Flush()
            ' The client's clock is the server's Now shifted by timeDiff, sent as ticks.
            con.streamw.WriteLine("/time " & (Now+timediff).Ticks)
            con.streamw.flush()
            con.streamw.WriteLine("/pos " & me.actPosition)
            con.streamw.flush()
            con.streamw.WriteLine("/delay "&delay)
            con.streamw.flush()
            Return True

        Else
            con.streamw.WriteLine("/error Versionmismatch. Terminating Connection")
            con.streamw.Flush()
            con.stream.Close()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs forever on the rt thread. Because the handshake runs here, the next client is accepted
    ''' only when the current handshake is over.
    ''' </summary>
    Private Sub init()
        Do
            client = listener.AcceptTcpClient()
            Dim con As New Connection

            con.stream = client.GetStream
            con.streamr = New System.IO.StreamReader(con.stream)
            con.streamw = New System.IO.StreamWriter(con.stream)


            ' A client that leaves during the handshake or sends a version that is no number is
            ' dropped, and the server goes on accepting.
            Try
                If initClient(con) Then
                    SyncLock list
                        list.Add(con)
                    End SyncLock
                    ' Each client that passed the handshake gets its own thread, which blocks on
                    ' ReadLine.
                    Dim t As New Thread(AddressOf Me.listentoconnection)
                    t.start(con)
                End If
            Catch
                con.stream.Close()
            End Try

        Loop
    End Sub

    Private rt As New Thread(AddressOf Me.init)

    ''' <summary>
    ''' Starts at about zero, so clients get the server's own clock until an offset is set.
    ''' </summary>
    Private v_timedif as TimeSpan = Now-Now
    Public Property timeDiff as TimeSpan
        Get
            return v_timedif
        End Get
        Set(ByVal value As TimeSpan)
            v_timedif = value
            ' Every change sends the new shifted time to all clients.
            sendToAllClients("/time " & (Now+value).Ticks)
        End Set
    End Property

    Private v_actposition As Integer
    Public Property actposition As Integer
        Get
            Return v_actposition
        End Get
        Set(value As Integer)
            v_actposition = value
            sendToAllClients("/pos " + value.ToString)
        End Set
    End Property

    Private v_actlinecirc As Circulation
    Public Property actLineCirc As Circulation
        Get
            Return v_actLineCirc
        End Get
        Set(ByVal value As Circulation)
            v_actlinecirc = value
            ' Setting Nothing still stores it. The exception from reading its destination is
            ' caught, and nothing is sent.
            Try
                sendToAllClients("/dest "&value.destination.tostring.replace(vbcrlf, "$"))
                sendToAllClients("/circ "&value.tostring.replace(vbcrlf, "$"))
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private v_actenterprise as Enterprise
    Public Property actEnterprise As Enterprise
        Get
            Return v_actEnterprise
        End Get
        Set(value As Enterprise)
            v_actenterprise = value
            ' An enterprise change is announced by its long name, followed by the full station
            ' list.
            sendToAllClients("/entchg "&value.longname)
            sendClientsStations
        End Set
    End Property

    Private v_delay as String
    Public Property delay as string
        Get
            return v_delay
        End Get
        Set(value as string)
            v_delay = value
            sendToAllClients("/delay "&value)
            ' A delay change also sends the station list again.
            sendClientsStations()
        End Set
    End Property


    ''' <summary>
    ''' Sends one "/stat" line per station, then "/end" so clients know the list is complete.
    ''' </summary>
    Public Sub sendClientsStations()
        For Each x As Station In Me.actEnterprise.stations
            sendToAllClients("/stat " & x.tostring.replace(vbcrlf, "$"))
        Next

        sendToAllClients("/end")
    End Sub

End Class
