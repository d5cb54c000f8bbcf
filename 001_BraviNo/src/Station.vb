''' <summary>
''' Describes one measuring station (name, code, concern, coordinates, key and offset) and owns its
''' Sensors collection. Every constructor chains to New(), which registers the station as owner of
''' its Sensors, so sensors added later point back to it. The Clone methods build new stations
''' through the six-argument constructor. Each copy therefore gets a fresh sensor collection and,
''' unless Key is copied explicitly, a fresh Guid key. DataSet is not copied; Stations.Add or
''' Stations.Sort assigns it.
''' </summary>
Public Class Station
    Private mDS As DataSet

    Private mCode As String = ""
    Private mName As String = "New Station"
    Private mConcern As String = ""
    Private mX As Single
    Private mY As Single
    Private mZ As Single
    ''' <summary>
    ''' Each new instance gets its own Guid string; among the clone methods, only Clone() carries an
    ''' existing key over.
    ''' </summary>
    Private mKey As String = System.Guid.NewGuid.ToString
    Private mSensors As New Sensors
    Private mIsRadar As Boolean
    Private mOffset As Long

    Public Property Offset() As Long
        Get
            Return mOffset
        End Get

        Set(ByVal value As Long)
            mOffset = value
        End Set
    End Property

    Public ReadOnly Property IsRadar() As Boolean
        Get
            ' String.Contains is ordinal and case-sensitive, so a name such as "radar1" gives
            ' False.
            Return mName.Contains("RADAR") Or mName.Contains("COMBI")
        End Get
    End Property

    Public Sub New()
        mSensors.Station = Me
    End Sub


    Public Sub New(ByVal Name As String, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Me.New()
        mName = Name
        mX = X
        mY = Y
        mZ = Z
    End Sub


    Public Sub New(ByVal Name As String, Code As String, Concern As String, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Me.New()
        mName = Name
        mCode = Code
        mConcern = Concern
        mX = X
        mY = Y
        mZ = Z
    End Sub


    ''' <summary>
    ''' Copies each sensor through Sensor.Clone, and Sensors.Add points the copies at the new
    ''' station. Key and Offset are kept, so the copy answers to the same key.
    ''' </summary>
    Public Function Clone() As Station
        Dim myStation As New Station(mName, mCode, mConcern, mX, mY, mZ)

        myStation.Key = Me.Key
        myStation.Offset = Me.Offset
        Dim Sensor As Sensor
        For Each Sensor In mSensors
            myStation.Sensors.Add(Sensor.Clone)
        Next
        Return myStation
    End Function

    ''' <summary>
    ''' Returns a station holding only the first sensor of the given category, or Nothing if none
    ''' matches. Key and Offset are not copied, so the result has a new key.
    ''' </summary>
    Public Function Clone(ByVal SensorCategory As SensorCategoryEnum) As Station
        Dim myStation As New Station(mName, mCode, mConcern, mX, mY, mZ)

        Dim Sensor As Sensor
        For Each Sensor In mSensors
            If Sensor.Category = SensorCategory Then
                myStation.Sensors.Add(Sensor.Clone)
                Return myStation
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each sensor is replaced by its ClonePartial over StartDate to EndDate; Key and Offset are
    ''' not copied.
    ''' </summary>
    Function ClonePartial(ByVal StartDate As Date, ByVal EndDate As Date) As Station
        Dim myStation As New Station(mName, mCode, mConcern, mX, mY, mZ)

        Dim Sensor As Sensor
        For Each Sensor In mSensors
            myStation.Sensors.Add(Sensor.ClonePartial(StartDate, EndDate))
        Next
        Return myStation
    End Function

    ''' <summary>
    ''' As with Clone(category), only the first matching sensor is copied, and Nothing means the
    ''' station has no sensor of that category.
    ''' </summary>
    Function ClonePartial(ByVal SensorCategory As SensorCategoryEnum, ByVal StartDate As Date, ByVal EndDate As Date) As Station
        Dim myStation As New Station(mName, mCode, mConcern, mX, mY, mZ)

        Dim Sensor As Sensor
        For Each Sensor In mSensors
            If Sensor.Category = SensorCategory Then
                myStation.Sensors.Add(Sensor.ClonePartial(StartDate, EndDate))
                Return myStation
            End If
        Next
        Return Nothing
    End Function


    Public Property DataSet() As DataSet
        Get
            Return mDS
        End Get
        Friend Set(ByVal value As DataSet)
            mDS = value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return mKey
        End Get
        Friend Set(ByVal value As String)
            mKey = value
        End Set
    End Property

    ''' <summary>
    ''' Requires DataSet to be set, as Stations.Add does; on a station with no DataSet, mDS is
    ''' Nothing and reading this property throws.
    ''' </summary>
    Public ReadOnly Property FullPath() As String
        Get
            Return mDS.FullPath & ";" & Me.Name
        End Get
    End Property


    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    Public Property Concern() As String
        Get
            Return mConcern
        End Get
        Set(ByVal value As String)
            mConcern = value
        End Set
    End Property

    Public Property Code() As String
        Get
            Return mCode
        End Get

        Set(ByVal value As String)
            mCode = value
        End Set
    End Property

    Public ReadOnly Property FullName() As String
        Get
            ' For example, Code "A1", Name "Mill" and Concern "X" give "A1 - Mill (X)".
            Return mCode & " - " & mName & " " & "(" & Concern & ")"
        End Get
    End Property

    Public Property X() As Single
        Get
            Return mX
        End Get
        Set(ByVal Value As Single)
            mX = Value
        End Set
    End Property

    Public Property Y() As Single
        Get
            Return mY
        End Get
        Set(ByVal Value As Single)
            mY = Value
        End Set
    End Property

    Public Property Z() As Single
        Get
            Return mZ
        End Get
        Set(ByVal Value As Single)
            mZ = Value
        End Set
    End Property

    Public ReadOnly Property Sensors() As Sensors
        Get
            Return mSensors
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Public Sub Clean(ByVal FromDate As Date, ByVal ToDate As Date)
        For Each Sensor As Sensor In Me.Sensors
            Sensor.Clean(FromDate, ToDate)
        Next
    End Sub

    ''' <summary>
    ''' An empty SensorName cleans every sensor; otherwise only the sensors whose Description equals
    ''' it exactly are cleaned.
    ''' </summary>
    Public Sub CleanBadValues(ByVal BadValues As String, Optional ByVal SensorName As String = "")
        For Each Sensor As Sensor In Me.Sensors
            If SensorName = "" Then
                Sensor.CleanBadValues(BadValues)
            ElseIf Sensor.Description = SensorName Then
                Sensor.CleanBadValues(BadValues)
            Else

            End If
        Next
    End Sub

End Class
