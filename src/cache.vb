''' <summary>
''' One geocache as read from a gpx waypoint. The grid shows each property as a column.
''' </summary>
Public Class cache
    Public Property GCCode As String
    Public Property GCName As String
    Public Property GCType As String
    Public Property Lat As Single
    Public Property Lon As Single
End Class
