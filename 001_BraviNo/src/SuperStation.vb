' Pairs a station with its squared distance, plus a radar flag that defaults to False and a grid
' point index that defaults to -1.
Option Strict On
Option Explicit On


Public Class SuperStation
    Public Property Station As Station
    Public Property DistanceAuCarre As Single
    Public Property isRadar As Boolean = False
    Public Property indexGridPoint As Integer = -1

    Public Sub New(station As Station, distanceAuCarre As Single, Optional indexGridPoint As Integer = -1)
        Me.Station = station
        Me.DistanceAuCarre = distanceAuCarre
        Me.indexGridPoint = indexGridPoint
    End Sub
End Class
