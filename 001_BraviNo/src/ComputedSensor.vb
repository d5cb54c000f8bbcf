' Base for sensors whose values come from Compute rather than from a file; it always reports its
' type as Computed and leaves SubType and Compute to subclasses. Persistence handles only the
' header fields (description, category, unit, interpolation mode, key) and never the values. Write
' and Read use the same field order, so both must change together. Clone and ClonePartial return a
' MeasuredSensor holding a copy of the values present at that moment.
Partial Public MustInherit Class ComputedSensor
    Inherits Sensor

    Protected mIsComputed As Boolean

#Region "Properties"
    Public Overrides ReadOnly Property Type() As BraviNo.SensorTypeEnum
        Get
            Return SensorTypeEnum.Computed
        End Get
    End Property
    Public MustOverride ReadOnly Property SubType() As String

#End Region

#Region "Methods"
    Public MustOverride Overloads Sub Compute()

    Protected Sub New()
        ' Starts uncomputed; no code in this class sets the flag to True.
        mIsComputed = False
    End Sub

    Public Overrides Function Clone() As Sensor
        Dim lClone As New MeasuredSensor
        lClone.Description = Description
        lClone.Category = Category
        lClone.Unit = Unit
        lClone.InterpolationMode = InterpolationMode
        lClone.init(Count, TimeStep, FirstTime)
        For i As Integer = 0 To Count - 1
            lClone.Values(i) = Values(i)
        Next
        lClone.Key = Key
        Return lClone
    End Function 'Clone (as MeasuredSensor)
    Public Overrides Function ClonePartial(ByVal StartDate As Date, ByVal EndDate As Date) As Sensor
        Dim lClone As New MeasuredSensor
        lClone.Description = Description
        lClone.Category = Category
        lClone.Unit = Unit
        lClone.InterpolationMode = InterpolationMode
        ' Both ends are inclusive: if StartDate maps to index 3 and EndDate to index 7, five
        ' values are copied into clone indices 0 to 4.
        Dim lNewCount As Integer = indexlow(EndDate) - indexlow(StartDate) + 1
        lClone.init(lNewCount, TimeStep, Me(indexlow(StartDate)))
        Dim lIndex As Integer = 0
        For i As Integer = indexlow(StartDate) To indexlow(EndDate)
            lClone.Values(lIndex) = Values(i)
            lIndex += 1
        Next
        lClone.Key = Key
        Return lClone
    End Function

    Public Overrides Overloads Sub ReadFromDouble(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, Optional ByVal TimeStep As Integer = 0)
        Description = BR.ReadString
        Category = BR.ReadInt32
        Unit = BR.ReadInt32
        InterpolationMode = BR.ReadInt32
        ' Only streams with a version above 1.002 contain a key, so older files leave Key
        ' unchanged.
        If Version > 1.002 Then
            Key = BR.ReadString
        End If
    End Sub
    Public Overrides Overloads Sub ReadFromSingle(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, Optional ByVal timestep As Integer = 0)
        Description = BR.ReadString
        Category = BR.ReadInt32
        Unit = BR.ReadInt32
        InterpolationMode = BR.ReadInt32
        If Version > 1.002 Then
            Key = BR.ReadString
        End If
    End Sub

    Public Overridable Sub Read(ByRef BR As System.IO.BinaryReader)
        Description = BR.ReadString
        Category = BR.ReadInt32
        Unit = BR.ReadInt32
        InterpolationMode = BR.ReadInt32
        ' Unlike the versioned readers, this always reads a key, which matches the field order of
        ' Write.
        Key = BR.ReadString
    End Sub
    Public Overrides Sub Write(ByRef BW As System.IO.BinaryWriter)
        BW.Write(Description)
        BW.Write(Category)
        BW.Write(Unit)
        BW.Write(InterpolationMode)
        BW.Write(Key)
    End Sub
#End Region 'Methods

End Class
