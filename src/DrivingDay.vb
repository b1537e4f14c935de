''' <summary>
''' The days a duty roster drives on, as the simulator's tour value: one bit a weekday, Monday 1,
''' Tuesday 2, Wednesday 4, Thursday 8, Friday 16, Saturday 32 and Sunday 64. For example, 31 is
''' Monday to Friday.
''' </summary>
Public Class DrivingDay
    Private v_value As Integer

    Public Sub New(ByVal value As Integer)
        v_value = value
    End Sub

    Public Function isDrivingDay(ByVal day As Date) As Boolean
        ' DayOfWeek counts from Sunday 0, so Monday becomes bit 0 and Sunday bit 6.
        Return (v_value And (1 << ((day.DayOfWeek + 6) Mod 7))) <> 0
    End Function

    Public Overrides Function ToString() As String
        Return CStr(v_value)
    End Function
End Class
