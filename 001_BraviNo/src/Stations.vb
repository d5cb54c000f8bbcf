''' <summary>
''' Holds the ordered stations of one DataSet and answers lookups by name and coordinates, plus
''' nearest-station queries. Add stamps the collection's DataSet onto each station, so the Friend
''' DataSet property should be assigned before stations are added. The proximity searches use
''' squared planar distance from X and Y and ignore Z. They wrap each result in a SuperStation
''' carrying that squared distance and either -1 or the station's position in the list. Sort
''' replaces the stored objects with clones ordered by name.
''' </summary>
Public Class Stations
    Implements IEnumerable(Of Station)

    Private mList As New List(Of Station)
    Private mDS As DataSet

    Friend Property DataSet() As DataSet
        Get
            Return mDS
        End Get
        Set(ByVal Value As DataSet)
            mDS = Value
        End Set
    End Property

    ''' <summary>
    ''' The given Station object itself is stored, and its DataSet is overwritten with this
    ''' collection's.
    ''' </summary>
    Public Sub Add(ByVal Station As Station)
        Station.DataSet = Me.mDS
        mList.Add(Station)
    End Sub


    ''' <summary>
    ''' Reuses a station only when its name and all three coordinates compare exactly equal as
    ''' Singles; otherwise a new station is created and added. For example, an existing station at
    ''' (1, 2, 0) does not match 1, 2.0001, 0.
    ''' </summary>
    Function FindOrAdd(ByVal Name As String, ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Station
        Dim myStation As Station = Me.Find(Name, X, Y, Z)
        If myStation Is Nothing Then
            myStation = New Station(Name, X, Y, Z)
            Me.Add(myStation)
        End If
        Return myStation
    End Function

    ''' <summary>
    ''' Removes at most one station: the last one in the list whose name equals the given station's
    ''' name, which need not be the same object.
    ''' </summary>
    Public Sub Remove(ByVal Station As Station)
        For Index As Integer = mList.Count - 1 To 0 Step -1
            If Station.Name = mList(Index).Name Then
                mList.Remove(mList(Index))
                Exit For
            End If
        Next
    End Sub

    Public Sub Clear()
        mList.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property

    Public Property Item(ByVal Index As Integer) As Station
        Get
            Return mList(Index)
        End Get
        Set(ByVal Value As Station)
            mList(Index) = Value
        End Set
    End Property

    Public Function Find(ByVal Name As String) As Station
        For Each Station As Station In mList
            If Station.Name = Name Then Return Station
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches from the incoming Index onward and, on a hit, writes the match's position back into
    ''' Index, so calling again with Index + 1 finds the next station of the same name. When nothing
    ''' matches, Index is left unchanged.
    ''' </summary>
    Public Function Find(ByVal Name As String, ByRef Index As Integer) As Station
        For Counter As Integer = Index To mList.Count - 1
            If mList(Counter).Name = Name Then
                Index = Counter
                Return mList(Counter)
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the position of the first station with that name, or -1 if there is none.
    ''' </summary>
    Function FindInteger(ByVal Name As String) As Integer
        For Index As Integer = 0 To mList.Count - 1
            If mList(Index).Name = Name Then Return Index
        Next
        Return -1
    End Function

    Function Find(ByVal Name As String, Code As String) As Station
        For Each Station As Station In mList
            If Station.Name = Name AndAlso Station.Code = Code Then Return Station
        Next
        Return Nothing
    End Function

    Public Function Find(ByVal Name As String, ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Station
        For Each Station As Station In mList
            If Station.Name = Name AndAlso Station.X = X AndAlso Station.Y = Y AndAlso Station.Z = Z Then
                Return Station
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first sensor matching both category and unit is checked. The station qualifies when
    ''' that sensor's data starts on or before StartDate and ends on or after EndDate.
    ''' </summary>
    Function Find(ByVal Name As String, ByVal SensorCategory As SensorCategoryEnum, ByVal Unit As SensorUnitEnum, ByVal StartDate As Date, ByVal EndDate As Date) As Station
        For Each Station As Station In mList
            If Station.Name = Name Then
                Dim Sensor As Sensor = Station.Sensors.Find(SensorCategory, Unit)
                If Sensor Is Nothing = False Then
                    If Sensor.FirstTime <= StartDate And Sensor.LastTime >= EndDate Then Return Station
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Squared distance is compared with Radius squared, so no square root is needed. With X=0, Y=0
    ''' and Radius=5, a station at (3,4) has d=25, which equals 25, so it is included, and its
    ''' SuperStation receives 25, not 5. Results follow list order, not distance.
    ''' </summary>
    Public Function FindBySearchRadius(ByVal X As Single, ByVal Y As Single, ByVal Radius As Single, _
                                       ByVal SensorCategory As SensorCategoryEnum, ByVal SensorUnit As SensorUnitEnum, _
                                       ByVal StartDate As Date, ByVal EndDate As Date) As List(Of SuperStation)
        Dim myList As New List(Of SuperStation)
        For Each myStation As Station In mList
            Dim d As Single = CSng((X - myStation.X) ^ 2 + (Y - myStation.Y) ^ 2)
            If d <= Radius ^ 2 Then
                Dim Sensor As Sensor = myStation.Sensors.Find(SensorCategory, SensorUnit)
                If Sensor Is Nothing = False Then
                    If Sensor.FirstTime <= StartDate And Sensor.LastTime >= EndDate Then
                        Dim SuperStation As New SuperStation(myStation, d, -1)
                        myList.Add(SuperStation)
                    End If
                End If
            End If
        Next
        Return myList
    End Function

    Public Function FindByNumberOfClosest(ByVal X As Single, ByVal Y As Single, ByVal CountStations As Integer, _
                                          ByVal SensorCategory As SensorCategoryEnum, ByVal SensorUnit As SensorUnitEnum, _
                                          ByVal StartDate As Date, ByVal EndDate As Date) As List(Of SuperStation)
        Dim myList As New List(Of SuperStation)
        If mList.Count > 0 Then
            ' Both arrays are sized for every station but filled only with qualifying ones; Index
            ' counts how many were stored.
            Dim Stations(mList.Count - 1) As Station
            Dim Distances(mList.Count - 1) As Single
            Dim Index As Integer = 0
            For Each myStation As Station In mList
                Dim Sensor As Sensor = myStation.Sensors.Find(SensorCategory, SensorUnit)
                If Sensor Is Nothing = False Then
                    If Sensor.FirstTime <= StartDate AndAlso Sensor.LastTime >= EndDate Then
                        Distances(Index) = CSng((X - myStation.X) ^ 2 + (Y - myStation.Y) ^ 2)
                        Stations(Index) = myStation
                        Index += 1
                    End If
                End If
            Next
            ' Trims both arrays to the filled part; when nothing qualified, Index is 0 and they
            ' become empty arrays.
            ReDim Preserve Stations(Index - 1)
            ReDim Preserve Distances(Index - 1)
            ' Sorts Distances ascending and applies the same reordering to Stations, so each
            ' station stays paired with its distance.
            Array.Sort(Distances, Stations)
            ' Returns the smaller of CountStations and Index entries, nearest first. For example,
            ' 3 qualifying stations with CountStations 5 give all 3, while CountStations 0 gives
            ' none.
            If Index >= CountStations Then
                For n As Integer = 0 To CountStations - 1
                    Dim SuperStation As New SuperStation(Stations(n), Distances(n), -1)
                    myList.Add(SuperStation)
                Next
            Else
                For n As Integer = 0 To Index - 1
                    Dim SuperStation As New SuperStation(Stations(n), Distances(n), -1)
                    myList.Add(SuperStation)
                Next
            End If
            Stations = Nothing
            Distances = Nothing
        Else

        End If
        Return myList
    End Function


    ''' <summary>
    ''' Uses the same nearest-first selection as FindByNumberOfClosest, but a station qualifies by
    ''' having any sensor of the category, with no unit or date check.
    ''' </summary>
    Public Function FindSnow(ByVal X As Single, ByVal Y As Single, ByVal CountStations As Integer, _
                                          ByVal SensorCategory As SensorCategoryEnum) As List(Of SuperStation)
        Dim myList As New List(Of SuperStation)
        If mList.Count > 0 Then
            Dim Stations(mList.Count - 1) As Station
            Dim Distances(mList.Count - 1) As Single
            Dim Index As Integer = 0
            For Each myStation As Station In mList
                Dim Sensor As Sensor = myStation.Sensors.Find(SensorCategory)
                If Sensor Is Nothing = False Then
                    Distances(Index) = CSng((X - myStation.X) ^ 2 + (Y - myStation.Y) ^ 2)
                    Stations(Index) = myStation
                    Index += 1
                End If
            Next
            ReDim Preserve Stations(Index - 1)
            ReDim Preserve Distances(Index - 1)
            Array.Sort(Distances, Stations)
            If Index >= CountStations Then
                For n As Integer = 0 To CountStations - 1
                    Dim SuperStation As New SuperStation(Stations(n), Distances(n), -1)
                    myList.Add(SuperStation)
                Next
            Else
                For n As Integer = 0 To Index - 1
                    Dim SuperStation As New SuperStation(Stations(n), Distances(n), -1)
                    myList.Add(SuperStation)
                Next
            End If
            Stations = Nothing
            Distances = Nothing
        Else
        End If
        Return myList
    End Function

    ''' <summary>
    ''' Ranks every station by squared distance, with no sensor or date filter, and keeps the first
    ''' numberOfTakenStations. OrderBy is stable, so equal distances keep list order, and Take
    ''' returns fewer items when the list is shorter. Each SuperStation carries the station's list
    ''' position instead of -1.
    ''' </summary>
    Public Function FindGridStations(ByVal X As Single, ByVal Y As Single, ByVal numberOfTakenStations As Integer, Optional ratioRadar As Single = 0) As List(Of SuperStation)
        Dim stationList As List(Of Tuple(Of Station, Integer, Single)) = GetStationsAndIndexesBySquaredDistance(X, Y, ratioRadar)
        Dim topStations As List(Of Tuple(Of Station, Integer, Single)) = stationList.OrderBy(Function(tuple) tuple.Item3).Take(numberOfTakenStations).ToList()
        Dim myList = New List(Of SuperStation)
        For Each topStation As Tuple(Of Station, Integer, Single) In topStations
            Dim superStation = New SuperStation(topStation.Item1, topStation.Item3, topStation.Item2)
            myList.Add(superStation)
        Next
        Return myList
    End Function


    ''' Returns the list of stations and their index.
    ''' The order of the considerer stations remains the same as originally, so the index of the station represents its position in the list of stations.
    Private Function GetStationsAndIndexesBySquaredDistance(ByVal X As Single, ByVal Y As Single,
                                                            Optional ratioradar As Single = 0) As List(Of Tuple(Of Station, Integer, Single))
        Dim myList As New List(Of Tuple(Of Station, Integer, Single))
        For i As Integer = 0 To mList.Count - 1
            Dim myStation As Station = mList(i)
            ' GetSquaredDistance returns its Single result boxed as Object, so CSng turns it back
            ' into a Single.
            Dim d As Single = CSng(GetSquaredDistance(myStation, X, Y, ratioradar))
            myList.Add(New Tuple(Of Station, Integer, Single)(myStation, i, d))
        Next
        Return myList
    End Function

    ''' <summary>
    ''' A positive ratioRadar divides both offsets before squaring, which shrinks the result by
    ''' ratioRadar squared. For example, offsets 6 and 8 give 100 unscaled; with ratioRadar 2 they
    ''' become 3 and 4, giving 25.
    ''' </summary>
    Private Function GetSquaredDistance(ByVal station As Station, ByVal X As Single, ByVal Y As Single, Optional ratioRadar As Single = 0) As Object
        If ratioRadar <= 0 Then
            Return (X - station.X) * (X - station.X) + (Y - station.Y) * (Y - station.Y)
        ElseIf ratioRadar > 0 Then
            Dim dx As Single = (X - station.X) / ratioRadar
            Dim dy As Single = (Y - station.Y) / ratioRadar
            Return dx * dx + dy * dy
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches exact Single equality on X and Y only, ignoring name and Z; the first match in list
    ''' order wins.
    ''' </summary>
    Public Function Find(ByVal X As Single, ByVal Y As Single) As Station
        For Each Station As Station In Me
            If Station.X = X And Station.Y = Y Then Return Station
        Next
        Return Nothing
    End Function

    Public Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of Station) Implements System.Collections.Generic.IEnumerable(Of Station).GetEnumerator
        Return mList.GetEnumerator
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mList.GetEnumerator
    End Function

    Public Sub MultiplyValues(ByVal Value As Single, ByVal SensorCategory As SensorCategoryEnum)
        For Each Station As Station In Me
            ' Each station's Sensors changes only the sensors of the given category.
            Station.Sensors.MultiplyValues(Value, SensorCategory)
        Next
    End Sub

    Public Sub AddValues(ByVal Value As Single, ByVal SensorCategory As SensorCategoryEnum)
        For Each Station As Station In Me
            ' Sensors.AddToValues swallows an exception per sensor, so one failing sensor does not
            ' stop the others.
            Station.Sensors.AddToValues(Value, SensorCategory)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the list from clones ordered by name, so references to the former Station
    ''' objects no longer belong to this collection. Keys survive because Clone copies them, and
    ''' stations of the same name keep their order.
    ''' </summary>
    Public Sub Sort()
        Dim mySortList As New List(Of String)
        For i As Integer = 0 To mList.Count - 1
            mySortList.Add(mList(i).Name)
        Next
        ' List(Of String).Sort with the default comparer orders the names by the current culture's
        ' string comparison.
        mySortList.Sort()
        Dim newList As New List(Of Station)
        For i As Integer = 0 To mySortList.Count - 1
            ' Find returns the first remaining station with this name. Removing it after cloning
            ' makes the next repeat of the same name pick up the following station, which is how
            ' duplicates keep their order.
            Dim mystation As Station = Me.Find(mySortList(i))
            Dim myNewStation As Station = mystation.Clone
            ' Clone does not carry DataSet over, so it is reassigned here.
            myNewStation.DataSet = Me.mDS
            newList.Add(myNewStation)
            mList.Remove(mystation)
        Next
        ' Drops anything still left in the old list before it is replaced by the sorted one.
        For i As Integer = mList.Count - 1 To 0 Step -1
            mList.Remove(mList(i))
        Next
        mList = newList
    End Sub
End Class
