Public Class OMSI_Client
    Dim time As Double = 0
    Dim dayofyear As Integer = 0
    Dim year As Integer = 0

    Dim stream As Net.Sockets.NetworkStream
    Dim streamw As IO.StreamWriter
    Dim streamr As IO.StreamReader
    Dim client As New Net.Sockets.TcpClient
    ''' <summary>
    ''' Listen runs on this thread, so every event below is raised off the UI thread, and Windows
    ''' Forms handlers must marshal back with Invoke.
    ''' </summary>
    Dim t As New Threading.Thread(AddressOf Listen)

    Dim nick As String = "unknown"
    ''' <summary>
    ''' A failed connect in New comes before any handler can be added, so each handler added later
    ''' is told activeChanged(False) at once.
    ''' </summary>
    Public Custom Event activeChanged As activeChangedEventHandler
        AddHandler(value As activeChangedEventHandler)
            activeChangedHandlers = CType([Delegate].Combine(activeChangedHandlers, value), activeChangedEventHandler)
            If connectFailed Then value(False)
        End AddHandler
        RemoveHandler(value As activeChangedEventHandler)
            activeChangedHandlers = CType([Delegate].Remove(activeChangedHandlers, value), activeChangedEventHandler)
        End RemoveHandler
        RaiseEvent(ByVal newstate As Boolean)
            If activeChangedHandlers IsNot Nothing Then activeChangedHandlers(newstate)
        End RaiseEvent
    End Event
    Public Delegate Sub activeChangedEventHandler(ByVal newstate As Boolean)
    Private activeChangedHandlers As activeChangedEventHandler, connectFailed As Boolean
    Public Event pauseChanged(ByVal newstate As Boolean)

    Public Event timeChanged(ByVal newoffset As Date)
    Public Event scheduleChanged(ByVal newstate As Boolean)
    ''' <summary>
    ''' A failed connect never throws out of New; it raises activeChanged(False) instead, also for
    ''' the handlers added once New has returned.
    ''' </summary>
    Public Sub New(ip As String, Optional port As Integer = 10351)
        Try
            client.Connect(ip, port)
            If client.Connected() Then
                stream = client.GetStream
                streamw = New IO.StreamWriter(stream)
                streamr = New IO.StreamReader(stream)

                ' The nick goes out as the first line. Flush is needed because StreamWriter
                ' buffers, so without it nothing would reach the simulator.
                streamw.WriteLine(nick)
                streamw.Flush()
                t.Start()
            Else
                connectFailed = True
                RaiseEvent activeChanged(False)
            End If
        Catch ex As Exception
            connectFailed = True
            RaiseEvent activeChanged(False)
        End Try
    End Sub

    Private Sub Listen()
        While client.Connected
            ' Each message is one line holding a slash command and a value, and unknown commands
            ' are ignored. A parse failure raises activeChanged(False), and the loop keeps reading
            ' while connected. The end of the stream, once the simulator closes the link, raises
            ' activeChanged(False) once and ends the loop.
            Try
                Dim newitem As String = streamr.ReadLine()
                If newitem Is Nothing Then
                    RaiseEvent activeChanged(False)
                    Exit While
                End If
                If newitem.StartsWith("/active") Then
                    If newitem = "/active 1" Then
                        RaiseEvent activeChanged(True)
                    Else
                        RaiseEvent activeChanged(False)
                    End If
                ElseIf newitem.StartsWith("/pause") Then
                    If newitem = "/pause 1" Then
                        RaiseEvent pauseChanged(True)
                    Else
                        RaiseEvent pauseChanged(False)
                    End If
                ElseIf newitem.StartsWith("/time") Then
                    ' CDbl parses with the current culture's decimal separator.
                    time = CDbl(newitem.Replace("/time ", ""))
                    calc_Time()
                ElseIf newitem.StartsWith("/doy") Then
                    dayofyear = CInt(newitem.Replace("/doy ", ""))
                    calc_Time()
                ElseIf newitem.StartsWith("/year") Then
                    year = CInt(newitem.Replace("/year ", ""))
                    calc_Time()
                ElseIf newitem.StartsWith("/schedule_active") Then
                    If newitem = "/schedule_active 1" Then
                        RaiseEvent scheduleChanged(True)
                    Else
                        RaiseEvent scheduleChanged(False)
                    End If
                End If
            Catch ex As Exception
                RaiseEvent activeChanged(False)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' time counts tenths of a second. For example, year 2024, dayofyear 32 and time 36000 give 1
    ''' February 2024 01:00:00. year must be at least 1, or AddYears throws.
    ''' </summary>
    Public Sub calc_Time()
        Dim year1 As New Date(1, 1, 1, 0, 0, 0)
        Dim currentYear As Date = year1.AddYears(year - 1)
        currentYear = currentYear.AddDays(dayofyear - 1)
        Dim currentTime As Date = currentYear.AddSeconds(time / 10)
        RaiseEvent timeChanged(currentTime)
    End Sub

End Class
