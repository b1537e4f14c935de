Imports System.IO
Imports System.Net
Imports Ionic.Zip

''' <summary>
''' Funktionen, die nicht in die Klassen eingeordnet werden können.
''' </summary>
<Serializable> _
Public Class Funktionen
    ''' <summary>
    ''' Konvertiert einen Boolean in einen Integer
    ''' </summary>
    ''' <param name="bool">Zu konvertierender Boolean</param>
    ''' <returns>0 bei False; 1 bei True</returns>
    Public Shared Function bool2Int(ByVal bool As Boolean) As Integer
        If bool = True Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Konvertiert einen Integer in einen Boolean
    ''' </summary>
    ''' <param name="int">Zu konvertierender Integer</param>
    ''' <returns>Bei 1 = True; Bei 0 = False</returns>
    Public Shared Function int2Bool(ByVal int As Integer) As Boolean
        If int = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Konvertiert einen Boolean in einen String
    ''' </summary>
    ''' <param name="bool">Zu konvertierender Boolean</param>
    ''' <returns>"true" bei True; "false" bei False</returns>
    Public Shared Function bool2str(ByVal bool As Boolean) As String
        If bool = True Then
            Return "true"
        Else
            Return "false"
        End If
    End Function

    ''' <summary>
    ''' Konvertiert einen String in einen Boolean
    ''' </summary>
    ''' <param name="str">Der zu konvertierende String. Muss "true" oder "false" enthalten</param>
    ''' <returns>True bei "true"; False bei "false"</returns>
    Public Shared Function str2Bool(ByVal str As String) As Boolean
        If str = "true" Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Gibt die Programmversion als String zurück
    ''' </summary>
    ''' <returns>Versionsnummer</returns>
    Public Shared Function getVersionNumber() As String
        Return My.Settings.Programversion
    End Function

    Public Shared Function getInternalVersion() As Integer
        Return My.Settings.update_version
    End Function

    ''' <summary>
    ''' Gibt das Erstelldatum als String zurück
    ''' </summary>
    ''' <returns>Erstelldatum</returns>
    Public Shared Function getBuildDate() As String
        Return My.Settings.Erstelldatum
    End Function

    Public Shared Function isNewestVersion() As Boolean
        Try
            Dim wc As New WebClient
            Dim onlineversionnumber As String = wc.DownloadString("http://updates.example/Programme/ELROREX Drucker/Update/version.inf")
            If onlineversionnumber > getInternalVersion() Then Return False
            Return True
        Catch
            Return True
        End Try
    End Function

    Public Shared Sub update(Optional ByVal arg As String = "")
        Try
            My.Computer.FileSystem.DeleteFile(Environment.CurrentDirectory & "\Update.exe")
        Catch ex As Exception

        End Try
        My.Computer.Network.DownloadFile("http://updates.example/Programme/ELROREX Drucker/Update.exe", Environment.CurrentDirectory & "\Update.exe")
        Process.Start(Environment.CurrentDirectory & "\Update.exe", arg)
    End Sub

    Public Shared ReadOnly Property datapath() As String
        Get
            Return Path.GetDirectoryName(Environment.GetCommandLineArgs(0)) & "\Data\"
        End Get
    End Property

    Public Shared Function leadingZero(ByVal int As Integer) As String
        If int < 10 And int > -10 Then
            Return "0" & int
        Else
            Return int
        End If
    End Function

    Public Shared Function getMonthName(ByVal int As Integer) As String
        Select Case int
            Case 1
                Return "Januar"
            Case 2
                Return "Februar"
            Case 3
                Return "März"
            Case 4
                Return "April"
            Case 5
                Return "Mai"
            Case 6
                Return "Juni"
            Case 7
                Return "Juli"
            Case 8
                Return "August"
            Case 9
                Return "September"
            Case 10
                Return "Oktober"
            Case 11
                Return "November"
            Case 12
                Return "Dezember"
            Case Else
                Return "Monat falsch"
        End Select
    End Function

    Public Shared Function getDayOfWeekString(ByVal dow As DayOfWeek) As String
        Select Case dow
            Case DayOfWeek.Monday
                Return "Montag"
            Case DayOfWeek.Tuesday
                Return "Dienstag"
            Case DayOfWeek.Wednesday
                Return "Mittwoch"
            Case DayOfWeek.Thursday
                Return "Donnerstag"
            Case DayOfWeek.Friday
                Return "Freitag"
            Case DayOfWeek.Saturday
                Return "Samstag"
            Case DayOfWeek.Sunday
                Return "Sonntag"
            Case Else
                Return "Tag ungültig"
        End Select
    End Function
End Class
