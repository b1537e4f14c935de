Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Ein Netzwerkclient zu einem Server
''' </summary>
Public Class ServerClient
    '1. Connection
    Dim stream As NetworkStream
    ''' <summary>
    ''' The writer and reader share one network stream; every send is followed by Flush because
    ''' StreamWriter buffers until flushed.
    ''' </summary>
    Dim streamw As StreamWriter, streamr As StreamReader
    Dim client As New TcpClient
    'Funktionsweise des Servers: Tokenfolge.

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald die Verbindung sicher hergestellt wurde
    ''' </summary>
    Event ConnectionEstablished()
    ''' <summary>
    ''' Dieses Event wird geworfen, sobald die Verbindung zum Server verloren geht oder geschlossen wird
    ''' </summary>
    ''' <remarks>Die Verbindung sollte daraufhin geschlossen werden</remarks>
    Event ConnectionLost()
    ''' <summary>
    ''' Dieses Event wird geworfen, sobald bei der Verbindung ein Fehler auftritt
    ''' </summary>
    ''' <remarks>A failure while New connects comes before any handler can be added, so each handler
    ''' added later is told of it at once.</remarks>
    Custom Event Failure As FailureEventHandler
        AddHandler(value As FailureEventHandler)
            failureHandlers = CType([Delegate].Combine(failureHandlers, value), FailureEventHandler)
            If initFailure IsNot Nothing Then value(initFailure)
        End AddHandler
        RemoveHandler(value As FailureEventHandler)
            failureHandlers = CType([Delegate].Remove(failureHandlers, value), FailureEventHandler)
        End RemoveHandler
        RaiseEvent(message As String)
            If failureHandlers IsNot Nothing Then failureHandlers(message)
        End RaiseEvent
    End Event
    Delegate Sub FailureEventHandler(message As String)
    Private failureHandlers As FailureEventHandler, initFailure As String

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald eine neue Liste an Stationen übermittelt wurde
    ''' </summary>
    ''' <param name="newenterprisename">Der neue Name des Unternehmens</param>
    Event EnterpriseLoad(newenterprisename As String)

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald der Server eine neue Linie übermittelt
    ''' </summary>
    ''' <param name="newlinecirc">Die neue Linie</param>
    Event LineCircLoad(newlinecirc As Circulation)

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald die Uhrzeit vom Server an diesen Client übertragen wird
    ''' </summary>
    ''' <param name="newtime">Die zu übermittelnde Uhrzeit</param>
    Event TimeRefreshed(newtime As Date)

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald erneut die Position gesendet wird
    ''' </summary>
    ''' <param name="newposition">Die neue Position</param>
    Event positionChanged(newposition As Integer)

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald eine neue Zielrichtung zu dieser Linie gehört
    ''' </summary>
    ''' <param name="newdestination">Ein Fahrtziel</param>
    Event DestinationChanged(newdestination As Destination)

    ''' <summary>
    ''' Dieses Event wird geworfen, sobald der Server eine neue Verspätung übermittelt
    ''' </summary>
    ''' <param name="newdelay"></param>
    Event DelayChanged(newdelay As String)

    Private Delegate Sub DAddItem(s As String)

    Private destination As Destination
    Private stations As List(Of Station)
    Public Function getDestination() As Destination
        Return destination
    End Function

    Private position As Integer = 0
    Private delay As String = ""
    Public Function getPosition() As Integer
        Return position
    End Function

    Public Function getDelay() As String
        Return delay
    End Function

    Private line As Circulation
    Dim ent As Enterprise

    Public Function getLine() As Circulation
        Return line
    End Function

    Dim datum As Date = Now

    ''' <summary>
    ''' Gibt die aktuelle Haltestelle zurück
    ''' </summary>
    ''' <param name="pos">Die Haltestellen-Position -1=AusgewählteHaltestelle</param>
    ''' <returns></returns>
    Public Function getStop(Optional pos As Integer = -1) As linestation
        ' Passing -1 selects the current position; any other value indexes line.way directly. line
        ' stays Nothing until a /circ line has arrived.
        If pos = -1 Then Return line.way(Me.position) Else Return line.way(pos)
    End Function

    Private IP_ As String
    Function getIP() As String
        Return IP_
    End Function
    Private port_ As Integer
    Function getPort() As Integer
        Return Me.port_
    End Function
    ''' <summary>
    ''' Handshake order: skip lines until "/version", answer with the own version, then expect a
    ''' reply starting with "/ok". Only after that are data tokens read.
    ''' </summary>
    Sub initClient()
        Try
            client.Connect(IP_, port_)
            If client.Connected Then
                stream = client.GetStream
                streamw = New StreamWriter(stream)
                streamr = New StreamReader(stream)
                ' Once the server has closed, ReadLine gives Nothing and Equals throws, so the loop
                ' ends in Failure like the other reads below.
                While Not (streamr.ReadLine.Equals("/version")) : End While
                streamw.WriteLine("/version " & getInternalVersion())
                streamw.Flush()
                ' Any reply not starting with "/ok" is treated as a version mismatch.
                If streamr.ReadLine.StartsWith("/ok") Then
                    Dim datapiece As String
                    ' A fresh Enterprise and station list, so every station parsed below shares
                    ' this one Enterprise.
                    ent = New Enterprise
                    stations = New List(Of Station)
                    While True
                        datapiece = streamr.ReadLine
                        ' The /circ branch uses the destination and stations received so far, so
                        ' the server has to send /stat and /dest lines before /circ.
                        If datapiece.StartsWith("/stat") Then
                            ' Replace removes every occurrence of "/stat ", not just the prefix.
                            stations.Add(parseStation(datapiece.Replace("/stat ", ""), ent))
                        ElseIf datapiece.StartsWith("/dest") Then
                            destination = New Destination(datapiece.Replace("/dest ", ""), ent)
                        ElseIf datapiece.StartsWith("/circ") Then
                            line = New Circulation(datapiece.Replace("/circ ", "").Replace("$", vbCr), destination, stations)
                        ElseIf datapiece.StartsWith("/pos") Then
                            position = CInt(datapiece.Replace("/pos ", ""))
                        ElseIf datapiece.StartsWith("/delay") Then
                            delay = datapiece.Replace("/delay ", "")
                            ' /delay is the last item of the server's handshake.
                            Exit While
                        ElseIf datapiece.StartsWith("/time") Then
                            ' The value is a tick count for the Date(Long) constructor, in
                            ' 100-nanosecond units since 1 January of year 1.
                            datum = New Date(CLng(datapiece.Replace("/time ", "")))
                        End If
                    End While
                    RaiseEvent ConnectionEstablished()
                    t.Start()
                    Exit Sub
                Else
                    ' The connection is closed and Failure raised after the message.
                    MsgBox("Client kann nicht initialisiert werden - Versionmismatch")
                    client.Close()
                    initFailure = "Versionmismatch"
                    RaiseEvent Failure(initFailure)
                    Exit Sub
                End If
            End If
            ' Reached when Connect returned without a connection.
            RaiseEvent ConnectionLost()
        Catch ex As Exception
            ' Parse errors from CInt or CLng also end up here, as Failure with the exception
            ' message, and the connection is closed.
            client.Close()
            initFailure = ex.Message
            RaiseEvent Failure(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Erstellt einen neuen Client und verbindet sich sofort mit dem Server
    ''' </summary>
    ''' <param name="programmname">Euer Client - Name</param>
    ''' <param name="address">Die Server-IP-Adresse</param>
    ''' <param name="port">Der Port (Standard 21352) (Optional)</param>
    Sub New(programmname As String, address As String, Optional port As Integer = 21352)
        ' Gives for example "Drucker@PC1" for programmname "Drucker" on machine "PC1".
        nick = programmname & "@" & My.Computer.Name
        IP_ = address
        port_ = port
        initClient()
    End Sub

    Private t As New Thread(AddressOf Listen)
    Dim nick As String = My.Computer.Name

    ''' <summary>
    ''' Erstellt eine Station aus dem vom Server übermittelten Speicherstring
    ''' </summary>
    Private Shared Function parseStation(data As String, ent As Enterprise) As Station
        ' Expected layout: city$station$name1~name2$flag$paymentarea$id1;id2$ibis. Items 0 to 4
        ' are required; items 5 and 6 may be missing.
        Dim items As String() = data.Split("$"c)
        Dim internal As New List(Of String)
        For Each i As String In items(2).Trim.Split("~"c)
            internal.Add(i.Trim("~"c))
        Next
        Dim s As New Station(items(0).Trim, items(1).Trim, int2Bool(CInt(items(3))), CInt(items(4)), ent)
        s.omsiinternal = internal
        ' A failure here is swallowed. Ids parsed before the failure are kept, and ibis stays
        ' empty. An empty id field gives no ids.
        Try
            For Each i As String In items(5).Trim.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                s.omsiid.Add(CInt(i))
            Next
            s.ibis = items(6).Trim
        Catch ex As Exception
        End Try
        ' Reset last because the setters above mark the station as modified, but a station
        ' received from the server counts as unchanged.
        s.modified = False
        Return s
    End Function

    Private Sub ReciveItem(s As String)
        ' Example: "/pos 3" gives befehl "pos" and klasse "3". For a line without a space, klasse
        ' keeps the whole line.
        Dim befehl As String = s.Split(" "c)(0).Replace("/", "")
        Dim klasse As String = s.Replace("/" & befehl & " ", "")
        Select Case befehl
            Case "time"
                datum = New Date(CLng(klasse))
                RaiseEvent TimeRefreshed(datum)
            Case "delay"
                delay = klasse
                RaiseEvent DelayChanged(klasse)
            Case "dest"
                ' Unlike the /dest branch in initClient, the Enterprise is not passed here.
                destination = New Destination(klasse.Replace("$", vbCr))
                RaiseEvent DestinationChanged(destination)
            Case "pos"
                position = CInt(klasse)
                RaiseEvent positionChanged(CInt(klasse))
            Case "circ"
                ' Built from the current destination and stations, so /dest and /stat must come
                ' before /circ.
                line = New Circulation(klasse.Replace("$", vbCr), destination, stations)
                RaiseEvent LineCircLoad(line)
            Case "entchg"
                ' The lines after /entchg are read directly from the stream, up to "/end". Each is
                ' a station line, and klasse is the new enterprise name. The existing ent is
                ' reused.
                Dim datapiece As String
                stations = New List(Of Station)
                While True
                    datapiece = streamr.ReadLine
                    If datapiece = "/end" Then Exit While
                    stations.Add(parseStation(datapiece.Replace("/stat ", ""), ent))
                End While
                RaiseEvent EnterpriseLoad(klasse)
        End Select
    End Sub

    Private Sub Listen()
        ' Exceptions are reported and the loop continues, so one bad line does not stop listening.
        ' The end of the stream, once the server closes the connection, raises ConnectionLost once
        ' and ends the loop.
        While client.Connected
            Try
                Dim item As String = streamr.ReadLine
                If item Is Nothing Then
                    RaiseEvent ConnectionLost()
                    Exit While
                End If
                ReciveItem(item)
            Catch ex As Exception
                RaiseEvent Failure(ex.Message)
            End Try
        End While
    End Sub

    Sub weiterschalten()
        streamw.WriteLine("/next")
        streamw.Flush()
    End Sub
    Sub zurückschalten()
        streamw.WriteLine("/last")
        streamw.Flush()
    End Sub

    Sub IBIS()
        streamw.WriteLine("/ibis")
        streamw.Flush()
    End Sub
    Sub sendOK(msg As String)
        streamw.WriteLine("/msg" & msg)
        streamw.Flush()
    End Sub
    Sub closeServer()
        ' Writing /close can throw if the stream is gone or was never opened. It is ignored so
        ' that client.Close always runs.
        Try
            streamw.WriteLine("/close")
            streamw.Flush()
        Catch
        End Try
        client.Close()
    End Sub

End Class
