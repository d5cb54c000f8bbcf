''' <summary>
''' Holds a sensor's type, subtype and a free-form data string, and converts them to and from a
''' single comma-separated line whose first field is the enum's integer value.
''' </summary>
Public Class SensorSchemaData
    Private mType As SensorTypeEnum
    Private mSubType As String
    Private mData As String

    Public Property Type() As SensorTypeEnum
        Get
            Return mType
        End Get
        Set(ByVal value As SensorTypeEnum)
            mType = value
        End Set
    End Property

    Public Property SubType() As String
        Get
            Return mSubType
        End Get
        Set(ByVal value As String)
            mSubType = value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return mData
        End Get
        Set(ByVal value As String)
            mData = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim myStrings(2) As String
        myStrings(0) = CStr(CInt(mType))
        myStrings(1) = mSubType
        myStrings(2) = mData
        Return String.Join(",", myStrings)
    End Function

    ''' <summary>
    ''' Expects at least six fields: a numeric type, the subtype and four data fields, which are
    ''' joined back with commas. For example, "n,PrecFromCumul,a,b,c,d" with a numeric n gives Data
    ''' "a,b,c,d". Fewer fields make Array.Copy throw, and fields after the sixth are dropped.
    ''' </summary>
    Public Sub FromString(ByVal S As String)
        Dim mySN() As String = S.Split(",".ToCharArray)
        mType = CType(CInt(mySN(0)), SensorTypeEnum)
        mSubType = mySN(1)
        Dim myData(3) As String
        Array.Copy(mySN, 2, myData, 0, 4)
        mData = String.Join(",", myData)

    End Sub

    Sub New()
    End Sub

    Sub New(ByVal type As String, ByVal subType As String, ByVal data As String)
        Me.Type = CType(CInt(type), SensorTypeEnum)
        Me.SubType = subType
        Me.Data = data
    End Sub
End Class
