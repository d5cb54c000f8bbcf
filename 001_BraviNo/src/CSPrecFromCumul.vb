Option Strict Off
Option Explicit On
Imports CommonTools
Imports System.Math
Imports System.IO
Imports System.Data

''' <summary>
''' Turns a running-total gauge series into a rate series at the gauge's own time step, with one
''' output value per input sample.
''' </summary>
Public Class CSPrecFromCumul
    Inherits ComputedSensor

    ' INPUT needed to calculate
    Private mSensorPrec As Sensor
    ''' <summary>
    ''' Full path used to look up the cumulative sensor on first access; Write stores this path, not
    ''' the sensor object.
    ''' </summary>
    Private mSensorPrecFullPath As String = String.Empty

    ''' <summary>
    ''' Build a new sensor description for a computed sensor.
    ''' Need to define an indice which will be unique for a station
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Category = SensorCategoryEnum.Precipitation
        Unit = SensorUnitEnum.MillimetresHeure
    End Sub

    ''' <summary>
    ''' Returns a unique string
    ''' Defined by the user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SubType() As String
        Get
            return "PrecFromCumul"
        End Get
    End Property

    ''' <summary>
    ''' Reading FirstTime runs Compute when the values are stale, so the start comes from the
    ''' derived series.
    ''' </summary>
    Public Overrides Property FirstTime() As Date
        Get
            ' Need to calc values to get first time
            If Not mIsComputed Then Me.Compute()
            Return MyBase.Dates(0)
        End Get
        Set(ByVal NewTime As Date)
            MyBase.FirstTime = NewTime
        End Set
    End Property


    Public Overrides ReadOnly Property LastTime() As Date
        Get
            ' Need to calc values to get last time
            If Not mIsComputed Then Me.Compute()
            ' With fewer than two input samples Compute leaves the series empty, so this returns
            ' Date.MinValue.
            If MyBase.Count = 0 Then
                Return Date.MinValue
            Else
                Return MyBase.Dates(MyBase.Count - 1)
            End If
        End Get
    End Property


    ''' <summary>
    ''' The latest sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CumulativePrecSensor() As Sensor
        Get
            ' Late loading : the first time the sensor is asked, load it
            If mSensorPrec Is Nothing And mSensorPrecFullPath <> String.Empty Then
                Try
                    ' Lookup failures are swallowed, so the getter returns Nothing and Compute
                    ' exits without producing values.
                    mSensorPrec = Me.Station.DataSet.Groupe.DataBase.FindSensor(mSensorPrecFullPath)
                    If Not mSensorPrec Is Nothing Then
                        ' The derived series takes the interpolation mode of the source gauge.
                        Me.InterpolationMode = mSensorPrec.InterpolationMode
                    End If
                Catch ex As Exception

                End Try
            End If

            Return mSensorPrec
        End Get
        Set(ByVal value As Sensor)
            mSensorPrec = value
            ' Any change of source marks the values stale, so the next FirstTime or LastTime
            ' recomputes them.
            mIsComputed = False
        End Set
    End Property


    ''' <summary>
    ''' The latest sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CumulativePrecSensorFullpath() As String
        Get
            Return mSensorPrecFullPath
        End Get
        Set(ByVal value As String)
            mSensorPrecFullPath = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' Need to calculate the value if needed
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Compute()
        Dim XP As Sensor = Me.CumulativePrecSensor
        Dim coefToMm As Single = 1.0

        ' A rate needs two samples. On this exit mIsComputed stays False, so every FirstTime or
        ' LastTime call runs Compute again.
        If XP Is Nothing OrElse XP.Count <= 1 Then
            Exit Sub
        End If

        ' Conversion into mm
        Select Case XP.Unit
            Case SensorUnitEnum.Millimetres
                coefToMm = 1.0
            Case SensorUnitEnum.Metres
                coefToMm = 1000
        End Select


        ' Compute all data at XP timestep
        init(XP.Count, XP.TimeStep, XP.FirstTime)

        ' We consider the first value to 0 as we can not compute a rain intensity
        Me.Values(0) = 0F

        For i As Integer = 1 To XP.Count - 1
            Dim precCumul1 As Single = XP.values(i - 1)
            Dim t1 As Date = XP(i - 1)
            Dim precCumul2 As Single = XP.values(i)
            Dim t2 As Date = XP(i)

            Dim precInt As Single

            ' When the cumulative goes down to 0, we consider the sensor has been reinitialized
            If (precCumul2 < precCumul1) Then
                precInt = (precCumul2 * coefToMm) / ((t2 - t1).TotalHours)
                Values(i) = precInt

                ' a certain rate which a timestep and at the most, no rain, when the cumul is reinit
                If (precInt > 5 Or precInt < 0) Then
                    ' Fix 20060207, if the cumul count down the pint should be set to 0, not NaN
                    Values(i) = 0F
                End If

            Else
                ' Specific case : add only prec between t1 and t2
                precInt = ((precCumul2 - precCumul1) * coefToMm) / ((t2 - t1).TotalHours)
                Values(i) = precInt

                ' a certain rate which a timestep and at the most, no rain, 
                If (precInt > 100 Or precInt < 0) Then
                    ' Fix 20060207, if the cumul count down the pint should be set to 0, not NaN
                    Values(i) = 0F
                End If
            End If

        Next i


        ' Done
        mIsComputed = True
    End Sub


    ''' <summary>
    ''' Define or Return sensor schema data
    ''' For computed sensor :
    ''' Need to set the kind of computed sensor
    ''' Need to define sensor(s) needed
    ''' Data is used for ...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property SchemaData() As SensorSchemaData
        Get
            Dim tmp As New SensorSchemaData()

            tmp.Type = SensorTypeEnum.Computed
            tmp.SubType = "PrecFromCumul"

            Dim parts(3) As String
            parts(0) = Description
            parts(1) = Category.ToString
            parts(2) = Unit.ToString
            parts(3) = InterpolationMode.ToString

            tmp.Data = String.Join(",", parts)
            Return tmp
        End Get
        Set(ByVal Value As SensorSchemaData)
            Try
                If Value.Type <> SensorTypeEnum.Computed Then Exit Property
                If Value.SubType <> "PrecFromCumul" Then Exit Property

                ' Fields are read by position in the order the getter joins them. A parse error
                ' keeps the fields already set and leaves the rest as they were.
                Dim parts() As String = Value.Data.Split(",".ToCharArray)
                Me.Description = parts(0)
                Me.Category = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
                Me.Unit = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
                Me.InterpolationMode = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Check if schema data is ok for this type of sensor
    ''' If true, then, it is ok as data ...
    ''' </summary>
    ''' <param name="SchemaData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidateSchemaData(ByVal SchemaData As SensorSchemaData) As Boolean
        If SchemaData.Type <> SensorTypeEnum.Computed Then Return False
        If SchemaData.SubType <> "PrecFromCumul" Then Return False

        ' A bad enum name or a missing field throws here, to the caller.
        Dim parts() As String = SchemaData.Data.Split(",".ToCharArray)
        Dim descr As String = parts(0)
        Dim cat As SensorCategoryEnum = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
        Dim sensorUnit As SensorUnitEnum = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
        Dim interp As SensorInterpolationModeEnum = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))

        If descr = Me.Description AndAlso cat = Me.Category AndAlso sensorUnit = Me.Unit AndAlso interp = Me.InterpolationMode Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Save sensor in file
    ''' </summary>
    ''' <param name="BW">BinaryWriter used to save sensor in its file</param>
    ''' <remarks></remarks>
    Public Overrides Sub Write(ByRef BW As System.IO.BinaryWriter)
        MyBase.Write(BW)

        ' Add childs for this specific type of computed sensor
        BW.Write(mSensorPrecFullPath)
    End Sub

    ''' <summary>
    ''' Read sensor from save file for double type values
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <param name="Version">Version for binary saved file</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadFromDouble(ByRef BR As System.IO.BinaryReader, Version As Single, Optional TimeStep As Integer = 0)
        MyBase.ReadFromDouble(BR, Version)

        ' No need for timestep for String 
        mSensorPrecFullPath = BR.ReadString
    End Sub
    ''' <summary>
    ''' Read sensor from save file for sinle type values
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <param name="Version">Version for binary saved file</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadFromSingle(ByRef BR As System.IO.BinaryReader, Version As Single, Optional timestep As Integer = 0)
        MyBase.ReadFromSingle(BR, Version)

        ' No need for timestep for String 
        mSensorPrecFullPath = BR.ReadString
    End Sub

    ''' <summary>
    ''' Read sensor from save file
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <remarks></remarks>
    Public Overrides Sub Read(ByRef BR As System.IO.BinaryReader)
        MyBase.Read(BR)

        mSensorPrecFullPath = BR.ReadString()
    End Sub


End Class
