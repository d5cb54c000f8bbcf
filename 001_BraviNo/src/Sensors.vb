''' <summary>
''' Wraps the list of Sensor objects that belong to one Station, and provides lookups and bulk value
''' changes over it. The owning Station assigns itself through the Friend Station property, and Add
''' then stamps that station onto each sensor it stores, so the station must be set before sensors
''' are added. Every Find overload scans in insertion order and returns the first match, or Nothing.
''' </summary>
Public Class Sensors
    Implements IEnumerable(Of Sensor)

    Private mList As New List(Of Sensor)
    Private mStation As Station

    Friend Property Station() As Station
        Get
            Return mStation
        End Get
        Set(ByVal Value As Station)
            mStation = Value
        End Set
    End Property

    Public Sub Add(ByVal Sensor As Sensor)
        Sensor.Station = mStation
        mList.Add(Sensor)
    End Sub

    Public Sub Remove(ByVal Sensor As Sensor)
        mList.Remove(Sensor)
    End Sub

    Public Sub Clear()
        mList.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property


    Public Property Item(ByVal Index As Integer) As Sensor
        Get
            Return mList(Index)
        End Get
        Set(ByVal Value As Sensor)
            mList(Index) = Value
        End Set
    End Property

    Function Find(ByVal Description As String) As Sensor
        For Each Sensor As Sensor In mList
            If Sensor.Description = Description Then Return Sensor
        Next
        Return Nothing
    End Function


    Function Find(ByVal Category As SensorCategoryEnum) As Sensor
        For Each Sensor As Sensor In mList
            If Sensor.Category = Category Then Return Sensor
        Next
        Return Nothing
    End Function


    Function Find(ByVal Category As SensorCategoryEnum, ByVal Unit As SensorUnitEnum) As Sensor
        For Each Sensor As Sensor In mList
            If Sensor.Category = Category And Sensor.Unit = Unit Then Return Sensor
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Whether a sensor matches is decided entirely by that sensor's own ValidateSchemaData.
    ''' </summary>
    Public Function Find(ByVal SchemaData As SensorSchemaData) As Sensor
        For Each Sensor As Sensor In mList
            If Sensor.ValidateSchemaData(SchemaData) Then
                Return Sensor
            End If
        Next
        Return Nothing
    End Function

    Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of Sensor) Implements System.Collections.Generic.IEnumerable(Of Sensor).GetEnumerator
        Return mList.GetEnumerator
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mList.GetEnumerator
    End Function

    Sub MultiplyValues(ByVal Value As Single, ByVal SensorCategory As SensorCategoryEnum)
        For Each sensor As Sensor In mList
            If sensor.Category = SensorCategory Then
                sensor.MultiplyYValues(Value)
            End If
        Next
    End Sub

    Sub AddToValues(ByVal Value As Single, ByVal SensorCategory As SensorCategoryEnum)
        For Each sensor As Sensor In mList
            If sensor.Category = SensorCategory Then
                ' An exception from one sensor is swallowed, so the remaining sensors of the
                ' category are still adjusted.
                Try
                    sensor.AddToYValues(Value)
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    Public Sub Close()
        ' Walks backwards so that removing an entry does not shift the indices still to be
        ' visited. Each sensor is reset with init(0) before it leaves the list, and the list ends
        ' up empty.
        For SensorIndex As Integer = mList.Count - 1 To 0 Step -1
            mList(SensorIndex).init(0)
            mList.Remove(mList(SensorIndex))
        Next
    End Sub
End Class
