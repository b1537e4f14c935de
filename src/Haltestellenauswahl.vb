''' <summary>
''' Dialog that lets the user pick an existing station by city and then by station name, handing the
''' choice back through the public ret field. The constructor fills the city list from the
''' enterprise's stations. Choosing a city refills the station list, and confirming looks up the
''' matching Station before closing. Cancelling closes with ret set to Nothing, so callers read ret
''' after the form closes.
''' </summary>
Public Class Haltestellenauswahl

    Private ent As Enterprise
    Public ret As Station = Nothing

    Public Sub New(ByVal ttdataname As String, ByVal ent As Enterprise)
        Me.InitializeComponent()
        txt_stop_search.Text = ttdataname
        Me.ent = ent
        cmb_city.Items.Clear()
        ' Collects each city once by scanning the items already added; stations in cities A, B, A
        ' give the items A, B in first-seen order.
        For Each sta As Station In ent.stations
            Dim contained As Boolean = False
            For Each s As String In cmb_city.Items
                If s = sta.city Then contained = True : Exit For
            Next
            If contained = False Then cmb_city.Items.Add(sta.city)
        Next
    End Sub

    Private Sub cmb_city_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmb_city.TextChanged
        ' Only an exact match with a listed city refills the stations, so a partly typed name
        ' leaves the previous list in place.
        If cmb_city.Items.Contains(cmb_city.Text) Then
            cmb_stations.Items.Clear()
            For Each sta As Station In ent.getStationsByCity(cmb_city.Text)
                cmb_stations.Items.Add(sta.station)
            Next
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Free-typed text that matches no listed item is rejected with a message instead of being
        ' looked up.
        If cmb_city.Items.Contains(cmb_city.Text) And cmb_stations.Items.Contains(cmb_stations.Text) Then
            ret = ent.getStationByCityAndStationName(cmb_city.Text, cmb_stations.Text)
            Me.Close()
        Else
            MsgBox("Nicht möglich. Keine vorhandene Haltestelle.")
        End If
    End Sub

    Private Sub Haltestellenauswahl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ret = Nothing
        Me.Close()
    End Sub
End Class
