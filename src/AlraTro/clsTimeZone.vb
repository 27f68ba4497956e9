' Holds a time zone name with hour and minute offsets; ParseTimeZone stores the given name and
' resets both offsets to zero.
Namespace AlraTro
Public Class clsTimeZone
    Inherits clsRecordDoc

    Public Property TimeZone As String
    Public Property TimeZoneHour As Integer
    Public Property TimeZoneMinutes As Integer

    Public Sub ParseTimeZone(ByVal Zone As String)


        TimeZone = Zone
        TimeZoneHour = 0
        TimeZoneMinutes = 0
    End Sub
End Class
End Namespace
