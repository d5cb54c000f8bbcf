Imports CommonTools

''' <summary>
''' Hourly temperature series built from one daily reading per day. Each reading is spread over
''' 24 hourly values following the shape of the first usable reference sensor, or held flat when
''' no reference is usable.
''' </summary>
Public Class CSTempFromDayAverage
    Inherits ComputedSensor

    Private mSensorRef1 As Sensor
    Private mSensorRef2 As Sensor
    Private mSensorJour As Sensor

    Private mSensorFullPathRef1 As String = String.Empty
    Private mSensorFullPathRef2 As String = String.Empty
    Private mSensorJourFullPath As String = String.Empty

    ''' <summary>
    ''' Minimum number of reference samples per day (86400 / reference TimeStep) for a reference
    ''' to be used. The default 24 accepts hourly or finer references.
    ''' </summary>
    Public mNbPointsMin As Integer = 24

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Sub New()
        MyBase.New()
        Category = SensorCategoryEnum.Temperature
        Unit = SensorUnitEnum.DegreCelsius
    End Sub

    Property NbMinPoints As Integer
        Get
            Return mNbPointsMin
        End Get
        Set(value As Integer)
            mNbPointsMin = value
            ' Any change of input clears the computed flag, so the next FirstTime or LastTime
            ' access rebuilds the series.
            mIsComputed = False
        End Set
    End Property


    Public Overrides ReadOnly Property SubType As String
        Get
            Return "TempFromDayAverage"
        End Get
    End Property

    Public Overrides Property FirstTime As Date
        Get
            ' The series is computed lazily on first access after any input changes.
            If Not mIsComputed Then Compute()
            Return MyBase.Dates(0)
        End Get
        Set(value As Date)
            MyBase.FirstTime = value
        End Set
    End Property

    Public Overrides ReadOnly Property LastTime As Date
        Get
            If Not mIsComputed Then Compute()
            ' An empty series returns the default Date instead of reading index -1.
            If Count = 0 Then Return Nothing
            Return MyBase.Dates(Count - 1)
        End Get
    End Property

    Property SensorRef1() As Sensor
        Get
            ' The sensor is looked up by its full path only while no sensor is cached. Lookup
            ' errors are swallowed and leave Nothing. A found sensor also sets this series'
            ' interpolation mode, so the last reference resolved decides it.
            If mSensorRef1 Is Nothing And mSensorFullPathRef1 <> String.Empty Then
                Try
                    mSensorRef1 = Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathRef1)
                    If mSensorRef1 IsNot Nothing Then
                        Me.InterpolationMode = mSensorRef1.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorRef1
        End Get
        Set(Value As Sensor)
            mSensorRef1 = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorRef2() As Sensor
        Get
            If mSensorRef2 Is Nothing And mSensorFullPathRef2 <> String.Empty Then
                Try
                    mSensorRef2 = Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathRef2)
                    If mSensorRef2 IsNot Nothing Then
                        Me.InterpolationMode = mSensorRef2.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorRef2
        End Get
        Set(Value As Sensor)
            mSensorRef2 = Value
            mIsComputed = False
        End Set
    End Property


    Property SensorJour() As Sensor
        Get
            If mSensorJour Is Nothing And mSensorJourFullPath <> String.Empty Then
                Try
                    mSensorJour = Station.DataSet.Groupe.DataBase.FindSensor(mSensorJourFullPath)
                    If mSensorJour IsNot Nothing Then
                        Me.InterpolationMode = mSensorJour.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorJour
        End Get
        Set(Value As Sensor)
            mSensorJour = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorFullpathRef1() As String
        Get
            Return mSensorFullPathRef1
        End Get
        Set(Value As String)
            mSensorFullPathRef1 = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorFullpathRef2() As String
        Get
            Return mSensorFullPathRef2
        End Get
        Set(Value As String)
            mSensorFullPathRef2 = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorJourFullpath() As String
        Get
            Return mSensorJourFullPath
        End Get
        Set(Value As String)
            mSensorJourFullPath = Value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' Calcule de la série à partir des séries de référence
    ''' </summary>
    Overrides Sub Compute()
        Dim Tj As Sensor = SensorJour
        Dim Ref1 As Sensor = SensorRef1
        Dim Ref2 As Sensor = SensorRef2
        Dim ValeurRef1 As Single
        Dim ValeurRef2 As Single
        Dim t As Date
        Dim jj As Single
        Dim NbPointMin As Integer
        Dim Placed As Boolean

        If Tj Is Nothing Then Exit Sub
        If Tj.Count = 0 Then Exit Sub

        'On redimensionne la série
        Dim NewSize As Integer = Tj.Count * 24
        ' Each daily value gets 24 slots with a 3600 s step, starting at the first day. For
        ' example, 365 days give 8760 values.
        init(NewSize, 86400 / 24, Tj.FirstTime)

        Dim i As Integer
        For i = 0 To Tj.Count - 1
            t = Tj.Time(i)
            jj = Tj.Values(i)
            If Single.IsNaN(jj) Then
            Else
                ' Reset for every day, so each day can fall back to the second reference or to
                ' a flat value on its own.
                Placed = False
                'Premier essai avec la référence 1
                If (Ref1 IsNot Nothing) Then
                    ValeurRef1 = Ref1.MeanValue(t, t.AddHours(24))
                    ' Samples per day in the reference. For example, a 600 s step gives 144
                    ' and passes the default 24, while a 10800 s step gives 8 and is skipped.
                    NbPointMin = 86400 / Ref1.TimeStep
                    If (NbPointMin < mNbPointsMin) Then
                    Else
                        Dim j As Integer
                        For j = 0 To 23
                            ' Keeps the reference's hourly shape but shifts it to this day's
                            ' mean. For example, a reference mean of 12 with 16 at this hour
                            ' and a daily value of 10 gives 14.
                            Me.Values(i * 24 + j) = Ref1.Values(t.AddHours(j), SensorInterpolationModeEnum.Linear) + jj - ValeurRef1
                        Next
                        Placed = True
                    End If
                End If
                If (Placed) Then
                    Continue For
                End If

                'Second essai avec la référence 2
                If (Ref2 IsNot Nothing) Then
                    ValeurRef2 = Ref2.MeanValue(t, t.AddHours(24))
                    NbPointMin = 86400 / Ref2.TimeStep
                    If (NbPointMin < mNbPointsMin) Then
                    Else
                        Dim j As Integer
                        For j = 0 To 23
                            Me.Values(i * 24 + j) = Ref2.Values(t.AddHours(j), SensorInterpolationModeEnum.Linear) + jj - ValeurRef2
                        Next
                        Placed = True
                    End If
                End If

                If (Placed) Then
                    Continue For
                End If

                'Pas de chance , on trouve pas, on met la valeur moyenne
                Dim k As Integer
                ' No usable reference, so all 24 hours take the daily value.
                For k = 0 To 23
                    Me.Values(i * 24 + k) = jj
                Next

            End If
        Next i

        ' Days are written only at indices i*24 to i*24+23, so the result stays aligned with
        ' the daily sensor's index rather than its timestamps.
        mIsComputed = True
    End Sub


    '''''''''''''''''''''''''''''''''''
    ' SENSOR SCHEMA DATA IMPLEMENTATION 
    '''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Obtient ou définit les données de schéma d'un capteur de type personnalisé
    ''' </summary>
    Public Overrides Property SchemaData() As SensorSchemaData
        Get
            Dim mySchemaData As New SensorSchemaData
            mySchemaData.Type = SensorTypeEnum.Computed
            mySchemaData.SubType = "TempFromDayAverage"
            ' Positional comma-separated fields. The setter and ValidateSchemaData read them
            ' back by index, so the order here must match.
            mySchemaData.Data = String.Join(",", {Description, Category.ToString, Unit.ToString, Me.InterpolationMode.ToString, NbMinPoints.ToString})
            Return mySchemaData
        End Get
        Set(Value As SensorSchemaData)
            ' Parse errors are swallowed. Fields assigned before the failing one keep their
            ' new values.
            Try
                If Value.Type = SensorTypeEnum.Computed Then
                    If Value.SubType = "TempFromDayAverage" Then
                        Dim values() As String = Value.Data.Split(",".ToCharArray)
                        Description = values(0)
                        Category = System.Enum.Parse(GetType(SensorCategoryEnum), values(1))
                        Unit = System.Enum.Parse(GetType(SensorUnitEnum), values(2))
                        Me.InterpolationMode = System.Enum.Parse(GetType(SensorInterpolationModeEnum), values(3))
                        mNbPointsMin = values(4)
                        mIsComputed = False
                    End If
                End If
            Catch ex As Exception
            End Try
        End Set

    End Property

    ''' <summary>
    ''' Vérifie les données de schéma
    ''' </summary>
    Public Overrides Function ValidateSchemaData(SchemaData As SensorSchemaData) As Boolean
        ' Only description, category, unit and interpolation mode are compared. Enum parse
        ' errors are not caught here and reach the caller.
        If SchemaData.Type = SensorTypeEnum.Computed AndAlso SchemaData.SubType = "TempFromDayAverage" Then
            Dim values() As String = SchemaData.Data.Split(",".ToCharArray)
            Dim myDescription As String = values(0)
            Dim myCategory As SensorCategoryEnum = System.Enum.Parse(GetType(SensorCategoryEnum), values(1))
            Dim myUnit As SensorUnitEnum = System.Enum.Parse(GetType(SensorUnitEnum), values(2))
            Dim myInterpolationMode As SensorInterpolationModeEnum = System.Enum.Parse(GetType(SensorInterpolationModeEnum), values(3))
            Dim myNbMinPoint As Single = values(4)

            If myDescription = Description AndAlso myCategory = Category AndAlso myUnit = Unit AndAlso myInterpolationMode = Me.InterpolationMode Then
                Return True
            Else
                Return False 'les données sont différentes
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Lit les informations spécifiques dans un fichier au format 2.9
    ''' </summary>
    ''' <param name="TimeStep">TimeStep du capteur</param>
    Public Overrides Sub ReadFromDouble(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, Optional TimeStep As Integer = 0)
        ' Read order must match Write: the point minimum as Int32, then the reference 1,
        ' reference 2 and daily sensor paths. Paths are resolved later, on first property
        ' access.
        MyBase.ReadFromDouble(BR, Version, 0)

        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins des capteurs de reference et du capteur journalier
        mSensorFullPathRef1 = BR.ReadString
        mSensorFullPathRef2 = BR.ReadString
        mSensorJourFullPath = BR.ReadString
    End Sub

    ''' <summary>
    ''' Lit les informations spécifiques dans un fichier au format >=3.0
    ''' </summary>
    ''' <param name="timestep">TimeStep du capteur</param>
    Public Overrides Sub ReadFromSingle(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, Optional timestep As Integer = 0)
        MyBase.ReadFromSingle(BR, Version, 0)

        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins des capteurs de reference et du capteur journalier
        mSensorFullPathRef1 = BR.ReadString
        mSensorFullPathRef2 = BR.ReadString
        mSensorJourFullPath = BR.ReadString
    End Sub


    ''' <summary>
    ''' Lecture des informations complémentaires propres au capteur
    ''' </summary>
    ''' <param name="BR">Reader</param>
    Overrides Sub Read(ByRef BR As System.IO.BinaryReader)
        MyBase.Read(BR)
        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins complets des capteurs de reference et du capteur journalier
        mSensorFullPathRef1 = BR.ReadString
        mSensorFullPathRef2 = BR.ReadString
        mSensorJourFullPath = BR.ReadString
    End Sub

    ''' <summary>
    ''' Ecriture des informations relatives au capteur
    ''' </summary>
    ''' <param name="BW">Writer</param>
    Overrides Sub Write(ByRef BW As System.IO.BinaryWriter)
        ' Field order here is the file format that Read, ReadFromSingle and ReadFromDouble
        ' expect.
        MyBase.Write(BW)
        ' Enregistrement des informations spécifiques
        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        BW.Write(mNbPointsMin)

        ' Chemins complets des capteurs de reference et du capteur journalier
        BW.Write(mSensorFullPathRef1)
        BW.Write(mSensorFullPathRef2)
        BW.Write(mSensorJourFullPath)
    End Sub
End Class
