Imports BraviNo

''' <summary>Builds the small datasets the engine tests save and read back.</summary>
Public Module BraviNoHelpers
    ''' <summary>
    ''' Fills a sensor with one value per argument on a 3600-second step, so index i falls at first
    ''' plus i hours. For example, values 1 and 2 starting 2020-01-01 give points at 00:00 and
    ''' 01:00.
    ''' </summary>
    Public Function HourlySensor(ByVal name As String, ByVal category As SensorCategoryEnum, ByVal first As Date, ByVal ParamArray values() As Single) As MeasuredSensor
        Dim s As New MeasuredSensor(name, category, SensorUnitEnum.None)
        ' init receives the count, step and start before Values is written, so the loop can fill
        ' every index from 0 to Length - 1 in order.
        s.init(values.Length, 3600, first)
        For i As Integer = 0 To values.Length - 1
            s.Values(i) = values(i)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Builds a one-day dataset holding a single station with one hourly Temperature sensor made
    ''' from the given values.
    ''' </summary>
    Public Function OneStationDataSet(ByVal description As String, ByVal ParamArray values() As Single) As DataSet
        Dim ds As New DataSet(description, New Date(2020, 1, 1), New Date(2020, 1, 2))
        Dim st As New Station("Sion", "SIO", "Meteo", 593000, 118000, 482)
        st.Sensors.Add(HourlySensor("Temperature", SensorCategoryEnum.Temperature, New Date(2020, 1, 1), values))
        ds.Stations.Add(st)
        Return ds
    End Function

    ''' <summary>A new XML catalogue in the folder with one group "OBS".</summary>
    Public Function NewDataBaseWithGroup(ByVal folder As TempFolder) As DataBase
        Dim db As DataBase = New Engine().NewDataBase(folder.File("db.xml"))
        ' Tests that use this helper build their full sensor paths on the group name OBS, as in
        ' "OBS;Run 1;Sion;Cumul".
        db.Groups.Add(New Groupe("OBS", "hydro", GroupeCategoryEnum.Real))
        Return db
    End Function

    ''' <summary>A dataset file in the legacy double-precision layout, one station, one sensor.</summary>
    Public Sub WriteLegacyDoubleFile(ByVal file As String, ByVal ParamArray values() As Double)
        ' The fields are written in the exact order and types the reader expects. Writing an
        ' Integer where a Double belongs, or swapping two fields, shifts every later field.
        Using bw As New BinaryWriter(IO.File.Create(file))
            bw.Write("guid") : bw.Write("pc") : bw.Write("user") : bw.Write(Now.ToBinary)
            bw.Write(1.003R)
            bw.Write(1)
            bw.Write("Sion") : bw.Write("SIO") : bw.Write("Meteo")
            bw.Write(593000.0R) : bw.Write(118000.0R) : bw.Write(482.0R)
            bw.Write("station-key")
            ' Sensor count, then the sensor's type name as text, then its name, category, two
            ' integer fields and key.
            bw.Write(1)
            bw.Write("BraviNo.MeasuredSensor")
            bw.Write("Rain") : bw.Write(CInt(SensorCategoryEnum.Precipitation)) : bw.Write(0) : bw.Write(0) : bw.Write("sensor-key")
            ' Start date as binary, a 600-second step, the value count, then each value as an
            ' 8-byte Double.
            bw.Write(New Date(2020, 1, 1).ToBinary) : bw.Write(600) : bw.Write(values.Length)
            For Each v In values
                bw.Write(v)
            Next
        End Using
    End Sub
End Module
