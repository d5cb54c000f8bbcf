Imports System.IO

''' <summary>
''' A sensor whose values are measured and stored, the counterpart of ComputedSensor. Its record
''' is the header (description, category, unit, interpolation mode, key), then the first time as
''' ToBinary, the time step in seconds, the number of values and the values.
''' </summary>
Public Class MeasuredSensor
    Inherits Sensor

    ''' <summary>
    ''' Points added here replace the series, at its time step, when the sensor is next written.
    ''' </summary>
    Public listOfPoints As New List(Of Point)

    Public Sub New()
    End Sub

    Public Sub New(ByVal Description As String, ByVal Category As SensorCategoryEnum, ByVal Unit As SensorUnitEnum)
        Me.Description = Description
        Me.Category = Category
        Me.Unit = Unit
    End Sub

    Public Sub New(ByVal Description As String, ByVal Category As SensorCategoryEnum, ByVal Unit As SensorUnitEnum, ByVal InterpolationMode As SensorInterpolationModeEnum)
        Me.New(Description, Category, Unit)
        Me.InterpolationMode = InterpolationMode
    End Sub

    Public Overrides ReadOnly Property Type As SensorTypeEnum
        Get
            Return SensorTypeEnum.Measured
        End Get
    End Property

    Public Overrides Property SchemaData As SensorSchemaData
        Get
            Dim parts() As String = {Description, Category.ToString, Unit.ToString, InterpolationMode.ToString}
            Return New SensorSchemaData With {.Type = SensorTypeEnum.Measured, .SubType = "", .Data = String.Join(",", parts)}
        End Get
        Set(ByVal Value As SensorSchemaData)
            Try
                If Value.Type <> SensorTypeEnum.Measured Then Exit Property
                Dim parts() As String = Value.Data.Split(",".ToCharArray)
                Description = parts(0)
                Category = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
                Unit = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
                InterpolationMode = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Overrides Function ValidateSchemaData(ByVal SchemaData As SensorSchemaData) As Boolean
        If SchemaData.Type <> SensorTypeEnum.Measured Then Return False
        Dim parts() As String = SchemaData.Data.Split(",".ToCharArray)
        Dim cat As SensorCategoryEnum = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
        Dim sensorUnit As SensorUnitEnum = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
        Dim interp As SensorInterpolationModeEnum = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))
        Return parts(0) = Description AndAlso cat = Category AndAlso sensorUnit = Unit AndAlso interp = InterpolationMode
    End Function

    Public Overrides Function Clone() As Sensor
        Dim lClone As New MeasuredSensor(Description, Category, Unit, InterpolationMode)
        lClone.init(Count, TimeStep, FirstTime)
        If Values IsNot Nothing Then lClone.Values = CType(Values.Clone(), Single())
        lClone.Key = Key
        Return lClone
    End Function

    ''' <summary>
    ''' Both ends are inclusive, from the sample at or before StartDate to the one at or before
    ''' EndDate.
    ''' </summary>
    Public Overrides Function ClonePartial(ByVal StartDate As Date, ByVal EndDate As Date) As Sensor
        Dim lClone As New MeasuredSensor(Description, Category, Unit, InterpolationMode)
        Dim i0 As Integer = indexlow(StartDate)
        lClone.init(indexlow(EndDate) - i0 + 1, TimeStep, Dates(i0))
        For i As Integer = 0 To lClone.Count - 1
            lClone.Values(i) = Values(i0 + i)
        Next
        lClone.Key = Key
        Return lClone
    End Function

    Private Sub WriteHeader(ByRef BW As BinaryWriter)
        BW.Write(Description)
        BW.Write(Category)
        BW.Write(Unit)
        BW.Write(InterpolationMode)
        BW.Write(Key)
        BW.Write(FirstTime.ToBinary)
        BW.Write(TimeStep)
        BW.Write(Count)
    End Sub

    Public Overrides Sub Write(ByRef BW As BinaryWriter)
        If listOfPoints.Count > 0 Then
            FillSensorConstantTimeStep(listOfPoints, TimeStep)
            listOfPoints.Clear()
        End If
        WriteHeader(BW)
        For i As Integer = 0 To Count - 1
            BW.Write(Values(i))
        Next
    End Sub

    ''' <summary>
    ''' Reads the header, then the values in single or double precision; files of version 1.002 or
    ''' older hold no key.
    ''' </summary>
    Private Sub ReadRecord(ByRef BR As BinaryReader, ByVal WithKey As Boolean, ByVal AsDouble As Boolean)
        Description = BR.ReadString
        Category = BR.ReadInt32
        Unit = BR.ReadInt32
        InterpolationMode = BR.ReadInt32
        If WithKey Then Key = BR.ReadString
        FirstTime = Date.FromBinary(BR.ReadInt64)
        TimeStep = BR.ReadInt32
        Dim n As Integer = BR.ReadInt32
        init(n)
        For i As Integer = 0 To n - 1
            Values(i) = If(AsDouble, CSng(BR.ReadDouble), BR.ReadSingle)
        Next
    End Sub

    ''' <summary>Single-precision record of version 1.004 on, as Write makes it.</summary>
    Public Sub Read(ByRef BR As BinaryReader)
        ReadRecord(BR, True, False)
    End Sub

    ''' <summary>
    ''' Single-precision record of older versions; a TimeStep other than 0 resamples the series to
    ''' that step.
    ''' </summary>
    Public Overrides Sub ReadFromSingle(ByRef BR As BinaryReader, ByVal Version As Single, Optional ByVal TimeStep As Integer = 0)
        ReadRecord(BR, Version > 1.002, False)
        Resample(TimeStep)
    End Sub

    ''' <summary>The same record with its values in double precision.</summary>
    Public Overrides Sub ReadFromDouble(ByRef BR As BinaryReader, ByVal Version As Single, Optional ByVal TimeStep As Integer = 0)
        ReadRecord(BR, Version > 1.002, True)
        Resample(TimeStep)
    End Sub

    Private Sub Resample(ByVal NewTimeStep As Integer)
        If NewTimeStep > 0 AndAlso NewTimeStep <> Me.TimeStep AndAlso Count > 1 Then
            ModifySensorWithOtherConstantTimeStep(FirstTime, NewTimeStep)
        End If
    End Sub
End Class
