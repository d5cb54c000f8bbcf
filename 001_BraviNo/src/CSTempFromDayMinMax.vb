Imports CommonTools

''' <summary>
''' Hourly temperature series from daily minimum and maximum sensors. Each day is a reference
''' sensor's hourly curve rescaled into that day's min–max range.
''' </summary>
Public Class CSTempfromDayMinMax
    Inherits ComputedSensor

    Private mSensorTminJ As Sensor
    Private mSensorTmaxJ As Sensor
    Private mSensorRefH As Sensor

    Private mSensorFullPathTminJ As String = String.Empty
    Private mSensorFullPathTmaxJ As String = String.Empty
    Private mSensorFullPathRefH As String = String.Empty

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
            mIsComputed = False
        End Set
    End Property


    Public Overrides ReadOnly Property SubType As String
        Get
            Return "TempFromDayMinMax"
        End Get
    End Property

    Public Overrides Property FirstTime As Date
        Get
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
            If Count = 0 Then Return Nothing
            Return MyBase.Dates(Count - 1)
        End Get
    End Property

    Property SensorTminJ() As Sensor
        Get
            If mSensorTminJ Is Nothing And mSensorFullPathTminJ <> String.Empty Then
                Try
                    mSensorTminJ = Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathTminJ)
                    If mSensorTminJ IsNot Nothing Then
                        Me.InterpolationMode = mSensorTminJ.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorTminJ
        End Get
        Set(Value As Sensor)
            mSensorTminJ = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorTMaxJ() As Sensor
        Get
            If mSensorTmaxJ Is Nothing And mSensorFullPathTmaxJ <> String.Empty Then
                Try
                    mSensorTmaxJ = Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathTmaxJ)
                    If mSensorTmaxJ IsNot Nothing Then
                        Me.InterpolationMode = mSensorTmaxJ.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorTmaxJ
        End Get
        Set(Value As Sensor)
            mSensorTmaxJ = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorRefH() As Sensor
        Get
            If mSensorRefH Is Nothing And mSensorFullPathRefH <> String.Empty Then
                Try
                    mSensorRefH = Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathRefH)
                    If mSensorRefH IsNot Nothing Then
                        Me.InterpolationMode = mSensorRefH.InterpolationMode
                    End If
                Catch ex As Exception
                End Try
            End If
            Return mSensorRefH
        End Get
        Set(Value As Sensor)
            mSensorRefH = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorFullpathTminJ() As String
        Get
            Return mSensorFullPathTminJ
        End Get
        Set(Value As String)
            mSensorFullPathTminJ = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorFullpathTmaxJ() As String
        Get
            Return mSensorFullPathTmaxJ
        End Get
        Set(Value As String)
            mSensorFullPathTmaxJ = Value
            mIsComputed = False
        End Set
    End Property

    Property SensorJourFullRefH() As String
        Get
            Return mSensorFullPathRefH
        End Get
        Set(Value As String)
            mSensorFullPathRefH = Value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' Calcule de la série à partir des séries de référence
    ''' </summary>
    Overrides Sub Compute()
        ' The getters run before the path check, so lookups and interpolation-mode changes
        ' happen even when Compute then exits.
        Dim TMinJ As Sensor = SensorTminJ
        Dim TMaxJ As Sensor = SensorTMaxJ
        Dim HRef As Sensor = SensorRefH

        ' An unset path leaves the series untouched without error. A set path whose sensor
        ' cannot be found throws below.
        If mSensorFullPathTminJ = String.Empty Or mSensorFullPathTmaxJ = String.Empty Or mSensorFullPathRefH = String.Empty Then
            Exit Sub
        End If

        If TMinJ Is Nothing Then
            Throw New Exception("Sensor for Tmin is nothing")
        End If
        If TMaxJ Is Nothing Then
            Throw New Exception("Sensor for Tmax is nothing")
        End If
        If HRef Is Nothing Then
            Throw New Exception("Reference Sensor for hourly temperature is nothing")
        End If
        ' 21600 s is 6 hours, which still gives at least 4 reference samples per day.
        If HRef.TimeStep > 21600 Then
            Throw New Exception("Reference Sensor has a timestep higher than 6 hours")
        End If

        ' The progress window steps once per day, so Maximum is the last day index.
        Dim monformulaire As New frmSuivi
        monformulaire.ProgressBar1.Maximum = TMinJ.Count - 1
        monformulaire.ProgressBar1.Step = 1
        System.Windows.Forms.Application.DoEvents()
        monformulaire.Show()

        Dim t As Date ' Le jour
        Dim TMinTJ As Single ' La valeur de Tmin pour ce jour
        Dim TMaxTJ As Single ' La valeur de Tmax pour ce Jour

        'On redimensionne la série
        Dim NewSize As Integer = TMinJ.Count * 24
        init(NewSize, 86400 / 24, TMinJ.FirstTime)

        Dim Tmin As Single, TMax As Single

        Dim i As Integer
        For i = 0 To TMinJ.Count - 1
            monformulaire.Title = "Calculating sensor: " + TMinJ.Time(i).ToString
            monformulaire.ProgressBar1.PerformStep()
            System.Windows.Forms.Application.DoEvents()
            monformulaire.Refresh()
            ' DoEvents lets the window's cancel take effect. Days after the cancel keep
            ' whatever init left in them.
            If (monformulaire.cancelled) Then Exit For

            t = TMinJ.Time(i)
            TMinTJ = TMinJ.Values(i)
            ' Max values are read by the same index as the min sensor, so both daily series
            ' must start on the same day and have at least as many entries.
            TMaxTJ = TMaxJ.Values(i)

            'La date est hors du champs des mesures de la référence, on remplit avec une valeur moyenne
            If (HRef.FirstTime.Subtract(t).TotalHours > 0 Or (HRef.LastTime.Subtract(t).TotalHours < 0)) Then
                Dim j As Integer
                For j = 0 To 23
                    Me.Values(i * 24 + j) = ((TMaxTJ + TMinTJ) / 2)
                Next
            Else
                ' The reference's own extremes over the same 24 hours set the scale of its
                ' curve.
                Tmin = HRef.MinValue(t, t.AddHours(24))
                TMax = HRef.MaxValue(t, t.AddHours(24))

                'remplir la série horaire par interpolation linéaire de la référence horaire
                Dim j As Integer
                For j = 0 To 23
                    ' Maps the reference value from its range onto this day's range. For
                    ' example, reference 10–20 at 15 with a day of 4–14 gives 9. A flat
                    ' reference day has no range and gives the day's mean value.
                    If TMax = Tmin Then
                        Me.Values(i * 24 + j) = ((TMaxTJ + TMinTJ) / 2)
                    Else
                        Me.Values(i * 24 + j) = ((HRef.Values(t.AddHours(j), SensorInterpolationModeEnum.Linear) - Tmin) / (TMax - Tmin) * (TMaxTJ - TMinTJ)) + TMinTJ
                    End If
                Next
            End If

        Next i
        monformulaire.Close()
        monformulaire.Dispose()
        ' Also reached after a cancel, so a partial series is served until an input changes.
        mIsComputed = True
    End Sub

    ''' <summary>
    ''' Builds an hourly series from a station's daily min and max with three sine segments per
    ''' day. It reaches the minimum at hour 5 and the maximum at hour 15, and each evening
    ''' continues into the next morning.
    ''' </summary>
    Private Sub ComputeWithoutReferenceStation()
        Dim monstation As Station = Me.Station
        ' Relies on the station keeping the min series at index 1 and the max series at index
        ' 2. Both get their category overwritten.
        Dim SeriesMin As Sensor = monstation.Sensors(1)
        Dim SeriesMax As Sensor = monstation.Sensors(2)

        SeriesMin.Category = SensorCategoryEnum.Tmin
        SeriesMax.Category = SensorCategoryEnum.Tmax

        ' La série à calculer
        Dim Newserie As MeasuredSensor = monstation.Sensors.Find("Temperature")
        If Newserie IsNot Nothing Then
            ' Any existing "Temperature" series on the station is replaced rather than
            ' updated.
            monstation.Sensors.Remove(Newserie)
        End If

        Newserie = New MeasuredSensor("Temperature", SensorCategoryEnum.Temperature, SensorUnitEnum.DegreCelsius)
        ' Fixed capacity of 525960 hourly slots. Each processed day writes 24, so (days - 1) *
        ' 24 must stay within it.
        Newserie.init(525960, 3600, SeriesMin.FirstTime)

        Dim g As Integer = 0 ' Position courante dans la future série
        ' Initialisation des valeurs pour déterminer Tmin et Tmax pour le jour 1
        Dim Tmin1 As Single = SeriesMax.FirstValue ' Tmin(j-1)
        ' For the first day this makes the morning segment end exactly at the first day's
        ' minimum at hour 5: midpoint minus half the range.
        Dim Tmax1 As Single = 0.5 * (Tmin1 + SeriesMin.FirstValue) ' Tmax(j-1)

        Dim i As Integer
        ' Stops one day early because each day's evening needs the next day's minimum. The
        ' last day gets no hourly values.
        For i = 0 To SeriesMin.Values.Count - 2
            Dim Tmin2 As Single = SeriesMin.Values(i) ' Tmin de j
            Dim Tmax2 As Single = SeriesMax.Values(i) ' Tmax de j
            Dim TmoyJ As Single = 0.5 * (Tmin2 + Tmax2) ' Tmoy du Jour j
            Dim dj As Date = SeriesMin(i) ' Date de temps

            ' Remplissage de la partie matinale (00 à 05) de la fonction sinus
            Dim h1 As Integer
            ' Hours 0–5 use the angle the evening formula would give at hours 24–29, so they
            ' continue the previous evening's descent and reach sin = -1 at hour 5.
            For h1 = 0 To 5
                Dim theta As Single = (((9 + h1) / 14) * GlobalVariables.SingleManager.singlePI) + (GlobalVariables.SingleManager.singlePI / 2)
                Dim dT1 As Single = (Tmin1 - Tmin2)
                Dim T As Single = (Tmax1 + (dT1 / 2 * GlobalVariables.SingleManager.singleSIN(theta)))
                Newserie.Values(g) = T
                g += 1

            Next ' fin du remplissage de la partie matinale de la fonction sinus

            ' Remplissage de la partie de la fonction sinus comprenant les heures 6 à 15
            Dim h2 As Integer
            ' At hour 15 the angle is π/2, so the value equals the day's maximum. For example,
            ' min 5 and max 15 give 15 at hour 15 and about 5.2 at hour 6.
            For h2 = 6 To 15
                Dim theta As Single = ((h2 - 15) / 10 * GlobalVariables.SingleManager.singlePI) + (GlobalVariables.SingleManager.singlePI / 2)
                Dim dT As Single = (Tmax2 - Tmin2)
                Dim T As Single = TmoyJ + (dT / 2 * GlobalVariables.SingleManager.singleSIN(theta))
                Newserie.Values(g) = T
                g += 1

            Next
            ' fin du remplissage de la partie de la fonction sinus comprenant les heures 6 à 15

            ' Pour la fin de la fonction (soir => 23) , nous avons besoin d'avoir la valeur du minimum du jour (j+1)
            Dim Tmin3 As Single = SeriesMin.Values(i + 1) ' Tmin de j+1
            Dim Tmoy2 As Single = 0.5 * (Tmax2 + Tmin3) ' Tmoy de transition 

            ' Remplissage de la fin de la fonction sinus comprenant les heures 16 à 23
            Dim h3 As Integer
            ' The curve falls from this day's maximum toward the next day's minimum, which it
            ' would reach at hour 29, that is hour 5 of the next morning.
            For h3 = 16 To 23
                Dim theta As Single = ((h3 - 15) / 14 * GlobalVariables.SingleManager.singlePI) + (GlobalVariables.SingleManager.singlePI / 2)
                Dim dT As Single = (Tmax2 - Tmin3)
                Dim T As Single = Tmoy2 + (dT / 2 * GlobalVariables.SingleManager.singleSIN(theta))
                Newserie.Values(g) = T
                g += 1
            Next

            ' fin du remplissage de la fin de la fonction sinus comprenant les heures 16 à 23
            Tmin1 = Tmax2 ' Mise à jour de la valeur de Tmin(j-1) pour le jour j
            Tmax1 = 0.5 * (Tmin1 + Tmin3)  ' Mise à jour de la valeur de Tmax(j-1) pour le jour j

        Next

        ' g advances by exactly 24 per day, so day i fills slots i*24 to i*24+23 from the min
        ' series' first time.
        monstation.Sensors.Add(Newserie)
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
            mySchemaData.SubType = "TempFromDayMinMax"
            mySchemaData.Data = String.Join(",", {Description, Category.ToString, Unit.ToString, Me.InterpolationMode.ToString, NbMinPoints.ToString})
            Return mySchemaData
        End Get
        Set(Value As SensorSchemaData)
            Try
                If Value.Type = SensorTypeEnum.Computed Then
                    If Value.SubType = "TempFromDayMinMax" Then
                        Dim values() As String = Value.Data.Split(",".ToCharArray)
                        Description = values(0)
                        Category = System.Enum.Parse(GetType(SensorCategoryEnum), values(1))
                        Unit = System.Enum.Parse(GetType(SensorUnitEnum), values(2))
                        Me.InterpolationMode = System.Enum.Parse(GetType(SensorInterpolationModeEnum), values(3))
                        mNbPointsMin = values(4)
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
        If SchemaData.Type = SensorTypeEnum.Computed AndAlso SchemaData.SubType = "TempFromDayMinMax" Then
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
        MyBase.ReadFromDouble(BR, Version, 0)

        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins des capteurs Tmin, Tmax et de reference horaire
        mSensorFullPathTminJ = BR.ReadString
        mSensorFullPathTmaxJ = BR.ReadString
        mSensorFullPathRefH = BR.ReadString
    End Sub

    ''' <summary>
    ''' Lit les informations spécifiques dans un fichier au format >=3.0
    ''' </summary>
    ''' <param name="timestep">TimeStep du capteur</param>
    Public Overrides Sub ReadFromSingle(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, Optional timestep As Integer = 0)
        MyBase.ReadFromSingle(BR, Version, 0)

        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins des capteurs Tmin, Tmax et de reference horaire
        mSensorFullPathTminJ = BR.ReadString
        mSensorFullPathTmaxJ = BR.ReadString
        mSensorFullPathRefH = BR.ReadString
    End Sub


    ''' <summary>
    ''' Lecture des informations complémentaires propres au capteur
    ''' </summary>
    ''' <param name="BR">Reader</param>
    Overrides Sub Read(ByRef BR As System.IO.BinaryReader)
        MyBase.Read(BR)
        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        mNbPointsMin = BR.ReadInt32

        ' Chemins complets des capteurs Tmin, Tmax et de reference horaire
        mSensorFullPathTminJ = BR.ReadString
        mSensorFullPathTmaxJ = BR.ReadString
        mSensorFullPathRefH = BR.ReadString
    End Sub

    ''' <summary>
    ''' Ecriture des informations relatives au capteur
    ''' </summary>
    ''' <param name="BW">Writer</param>
    Overrides Sub Write(ByRef BW As System.IO.BinaryWriter)
        MyBase.Write(BW)
        ' Enregistrement des informations spécifiques
        ' Le nombre de points doit être suppérieur ou égal à la valeur ci dessous
        BW.Write(mNbPointsMin)

        ' Chemins complets des capteurs Tmin, Tmax et de reference horaire
        BW.Write(mSensorFullPathTminJ)
        BW.Write(mSensorFullPathTmaxJ)
        BW.Write(mSensorFullPathRefH)
    End Sub
End Class
