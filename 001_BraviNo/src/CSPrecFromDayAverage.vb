Option Strict Off
Option Explicit On
Imports CommonTools
Imports System.Math
Imports System.IO
Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Spreads each daily precipitation total over 24 hourly values, shaping the day with the
''' distance-weighted signal of two reference gauges. Daily values must be consecutive days 24 h
''' apart, because day iDay always fills slots iDay*24 to iDay*24+23.
''' </summary>
Public Class CSPrecFromDayAverage
    Inherits ComputedSensor

    ' INPUT needed to calculate
    Private mSensorRef1 As Sensor
    Private mSensorRef2 As Sensor
    Private mSensorJour As Sensor
    Private mSensorFullPathRef1 As String = String.Empty
    Private mSensorFullPathRef2 As String = String.Empty
    Private mSensorJourFullPath As String = String.Empty

    ' Min number of points to use on references sensors
    Public mNbPointsMin As Integer = 24

    ''' <summary>
    ''' Build a new sensor description for a computed sensor.
    ''' Need to define an indice which will be unique for a station
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Category = SensorCategoryEnum.Precipitation
        Unit = SensorUnitEnum.MillimetresHeure
        mIsComputed = False
        ' Starts empty, so Count is 0 before the first Compute.
        init(0)
    End Sub

    Public Property NbMinPoints() As Integer
        Get
            Return mNbPointsMin
        End Get
        Set(ByVal value As Integer)
            mNbPointsMin = value
            ' A new minimum marks the values stale so they are recomputed on next access.
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' Returns a unique string
    ''' Defined by the user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SubType() As String
        Get
            return "PrecFromDayAverage"
        End Get
    End Property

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
            Return MyBase.Dates(MyBase.Count - 1)
        End Get
    End Property


    ''' <summary>
    ''' The first sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorRef1() As Sensor
        Get
            ' Late loading : the first time the sensor is asked, load it
            If mSensorRef1 Is Nothing And mSensorFullPathRef1 <> String.Empty Then
                Try
                    mSensorRef1 = Me.Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathRef1)
                    If Not mSensorRef1 Is Nothing Then
                        ' Each of the three lazy getters copies its sensor's interpolation mode
                        ' onto this sensor. Compute loads the daily sensor, then Ref1, then Ref2,
                        ' so the last one loaded on first access decides the mode.
                        Me.InterpolationMode = mSensorRef1.InterpolationMode
                    End If
                Catch ex As Exception

                End Try
            End If

            Return mSensorRef1
        End Get
        Set(ByVal value As Sensor)
            mSensorRef1 = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' The second sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorRef2() As Sensor
        Get
            ' Late loading : the first time the sensor is asked, load it
            If mSensorRef2 Is Nothing And mSensorFullPathRef2 <> String.Empty Then
                Try
                    mSensorRef2 = Me.Station.DataSet.Groupe.DataBase.FindSensor(mSensorFullPathRef2)
                    If Not mSensorRef2 Is Nothing Then
                        Me.InterpolationMode = mSensorRef2.InterpolationMode
                    End If
                Catch ex As Exception

                End Try

            End If

            Return mSensorRef2
        End Get
        Set(ByVal value As Sensor)
            mSensorRef2 = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' The daily average sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorJour() As Sensor
        Get
            ' Late loading : the first time the sensor is asked, load it
            If mSensorJour Is Nothing And mSensorJourFullPath <> String.Empty Then
                Try
                    mSensorJour = Me.Station.DataSet.Groupe.DataBase.FindSensor(mSensorJourFullPath)
                    If Not mSensorJour Is Nothing Then
                        Me.InterpolationMode = mSensorJour.InterpolationMode
                    End If
                Catch ex As Exception

                End Try
            End If

            Return mSensorJour
        End Get
        Set(ByVal value As Sensor)
            mSensorJour = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' The first sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorFullPathRef1() As String
        Get
            Return mSensorFullPathRef1
        End Get
        Set(ByVal value As String)
            mSensorFullPathRef1 = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' The second sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorFullpathRef2() As String
        Get
            Return mSensorFullPathRef2
        End Get
        Set(ByVal value As String)
            mSensorFullPathRef2 = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' The daily average sensor needed to calculate values.
    ''' Elements have to be added before calling Compute method
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SensorJourFullpath() As String
        Get
            Return mSensorJourFullPath
        End Get
        Set(ByVal value As String)
            mSensorJourFullPath = value
            mIsComputed = False
        End Set
    End Property

    ''' <summary>
    ''' Need to calculate the value if needed
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Compute()
        Dim XJ As Sensor = SensorJour
        Dim XRef1 As Sensor = SensorRef1
        Dim XRef2 As Sensor = SensorRef2

        If XJ Is Nothing Then Exit Sub
        If XRef1 Is Nothing Or XRef2 Is Nothing Then Exit Sub

        ' Squared distance between stations, clamped to at least 1 so a reference at the same
        ' coordinates cannot cause a division by zero.
        Dim d1 As Single = Max(Pow(CDbl(XJ.Station.X - XRef1.Station.X), 2) + Pow(CDbl(XJ.Station.Y - XRef1.Station.Y), 2), 1)
        Dim d2 As Single = Max(Pow(CDbl(XJ.Station.X - XRef2.Station.X), 2) + Pow(CDbl(XJ.Station.Y - XRef2.Station.Y), 2), 1)

        ' Weights are inverse squared distances normalised to sum to 1. Example: d1 = 100 and d2 =
        ' 400 give s = 0.0125, pon1 = 0.8 and pon2 = 0.2.
        Dim s As Single = 1.0F / d1 + 1.0F / d2
        Dim pon1 As Single = (1.0F / d1) / s
        Dim pon2 As Single = (1.0F / d2) / s

        If XJ.Count = 0 Then Exit Sub

        ' One hourly slot for each daily value. Example: 30 daily values give 720 hourly slots at
        ' 3600 s.
        Dim nbValDay As Integer = XJ.Count * 24
        Dim startTime As Date

        ' ConstantBefore means a daily value covers the 24 h ending at its time stamp, so the
        ' output starts one day earlier. ConstantAfter means it covers the 24 h starting there.
        ' Any other mode stops Compute before init, leaving the values unchanged and mIsComputed
        ' False.
        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
            startTime = XJ.FirstTime.AddHours(-24)
        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
            startTime = XJ.FirstTime
        Else
            Dim f As New frmSuivi
            f.Text = "Invalid InterpolationMode. Linear is not allowed."
            f.show()
            f.refresh()
            Exit Sub
        End If

        ' We initialize our sensor with the current first time from XJ
        init(nbValDay, 3600, startTime)

        Dim frm As New frmSuivi()
        ' One PerformStep per day. DoEvents keeps the progress form painting while the loop runs.
        frm.ProgressBar1.Maximum = XJ.Count - 1
        frm.ProgressBar1.Step = 1
        Application.DoEvents()
        frm.show()
        ' Parcour des extremes des jours : p(j)
        For iDay As Integer = 0 To XJ.Count - 1
            Dim xObs As Date = XJ.Time(iDay)
            Dim xVal As Single = XJ.values(iDay)

            frm.Title = "Calculating sensor : " & xObs.ToString
            frm.ProgressBar1.PerformStep()
            Application.DoEvents()
            frm.Refresh()

            If Not System.Single.IsNaN(XJ.Values(iDay)) Then

                'donnee existante
                Dim interpBetweenTwoHours As Boolean = False

                ' Test si p(j)=0
                If XJ.Values(iDay) = 0 Then
                    For iH As Integer = 0 To 23
                        Values(iDay * 24 + iH) = 0
                    Next iH

                Else
                    ' On verifie qu'on ait bien les donnees pluvio et piezo
                    If (XRef1 IsNot Nothing) And (XRef2 IsNot Nothing) Then

                        ' Calcul de SR1=somme(pluvio1(t)) et SR2=Sum(Pluvio2(t)) sur jour moins 24 h pour avoir des TB
                        Dim SR1, SR2 As Single
                        ' SR1 and SR2 are reference means over the same 24 h window that the daily
                        ' value covers.
                        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
                            SR1 = XRef1.MeanValue(xObs.AddHours(-24), xObs)
                            SR2 = XRef2.MeanValue(xObs.AddHours(-24), xObs)
                        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
                            SR1 = XRef1.MeanValue(xObs, xObs.AddHours(+24))
                            SR2 = XRef2.MeanValue(xObs, xObs.AddHours(+24))
                        End If

                        ' Test si R1 et R2 sont nuls p(j)=0
                        If ((SR1 + SR2) = 0) Then
                            For iH As Integer = 0 To 23
                                Values(iDay * 24 + iH) = xVal / 24
                            Next iH

                        Else
                            ' Sinon on fait varier les precip h par h
                            Dim nbValPerDayF1, nbValPerDayF2 As Single

                            ' Samples per day from the reference time step in seconds. Example:
                            ' 600 s gives 144 and 3600 s gives 24.
                            nbValPerDayF1 = 86400 / XRef1.TimeStep
                            nbValPerDayF2 = 86400 / XRef2.TimeStep

                            ' Test si les 2 echelles de precip ref sont plus grosses que le pas de 24 h (en considerant seulement l'influence du nb de points et pas de SR1 et SR2)
                            If (nbValPerDayF1 >= mNbPointsMin And nbValPerDayF2 >= mNbPointsMin) Then
                                'la condition est verifiee
                                Dim SpH As Single = 0.0

                                ' If either reference is finer than hourly, the day is sampled at
                                ' 10-minute points using linear interpolation.
                                If (nbValPerDayF1 > 24 Or nbValPerDayF2 > 24) Then
                                    'tant qu les echelles ne sont pas horaires, on calcule tous les 10 min, et on somme suivant H par la valeur moyenne du 10min
                                    Dim i As Integer
                                    For i = 1 To 144 ' 144= 1440/10
                                        Dim iLocal As Integer
                                        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
                                            ' ConstantAfter samples minutes 10 to 1440 after xObs.
                                            ' ConstantBefore samples minutes -1430 to 0, which is
                                            ' the day ending at xObs.
                                            iLocal = i * 10
                                        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
                                            iLocal = i * 10 - 24 * 60
                                        End If
                                        Dim datelocal As Date = xObs.AddMinutes(iLocal)
                                        SpH += pon1 * XRef1.Values(datelocal, SensorInterpolationModeEnum.Linear) + _
                                                            pon2 * XRef2.Values(datelocal, SensorInterpolationModeEnum.Linear)
                                    Next i
                                    ' Six 10-minute samples make one hour, as each hour below takes
                                    ' the references' hourly mean.
                                    SpH /= 6

                                    ' Parcour des pluvio disponible pour prendre la moyenne de la somme entre 2 extremes
                                    For iH As Integer = 0 To 23 'pas de 60 min
                                        Dim lVal As Single

                                        ' Calcul lval: valeur calculee pour stockage dans la serie temp intermediaire
                                        Dim iLocal As Integer
                                        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
                                            iLocal = iH
                                        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
                                            ' ConstantBefore uses hours -24 to -1, the day ending
                                            ' at xObs. This lines up with the output start being
                                            ' shifted back one day.
                                            iLocal = iH - 24
                                        End If

                                        ' Weighted mean of the references over each hour, scaled
                                        ' by the ratio of the daily total to SpH.
                                        lVal = pon1 * XRef1.MeanValue(xObs.AddHours(iLocal), xObs.AddHours(iLocal + 1)) + _
                                                    pon2 * XRef2.MeanValue(xObs.AddHours(iLocal), xObs.AddHours(iLocal + 1))


                                        ' Without any reference signal over the day, fall back to
                                        ' an even split.
                                        If SpH > 0 Then
                                            ' Si Sp>0, Ph=P(j)/Sp.Sum(Pluvio)
                                            lVal *= (xVal / SpH)


                                        Else
                                            'sinon, Ph=P(j)/24
                                            lVal = (xVal / 24)
                                        End If

                                        ' Index si on avait ajoute la precip de xObs à iH + (iH-1)*24
                                        Values(iDay * 24 + iH) = lVal
                                    Next iH

                                Else
                                    ' Test si les 2 echelles de precip ref sont plus grosses que le pas h (en considerant seulement l'influence du nb de points et pas de SR1 et SR2)

                                    ' Parcour des pluvio disponible pour prendre la moyenne de la somme entre 2 extremes
                                    For iH As Integer = 0 To 23
                                        'cas ou les echelles de precip sont horaires
                                        Dim iLocal As Integer
                                        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
                                            iLocal = iH
                                        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
                                            iLocal = iH - 24
                                        End If
                                        Dim datelocal As Date = xObs.AddHours(iLocal)
                                        ' With hourly references, SpH is the sum of the 24
                                        ' weighted samples taken at each hour start.
                                        SpH += pon1 * XRef1.Values(datelocal, SensorInterpolationModeEnum.Linear) + _
                                                            pon2 * XRef2.Values(datelocal, SensorInterpolationModeEnum.Linear)
                                    Next iH

                                    For iH As Integer = 0 To 23
                                        Dim lVal As Single
                                        'cas ou les echelles de precip sont horaires

                                        Dim iLocal As Integer
                                        If XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantAfter Then
                                            iLocal = iH
                                        ElseIf XJ.InterpolationMode = SensorInterpolationModeEnum.ConstantBefore Then
                                            iLocal = iH - 24
                                        End If
                                        lVal = pon1 * XRef1.Values(xObs.AddHours(iLocal), SensorInterpolationModeEnum.Linear) + _
                                                            pon2 * XRef2.Values(xObs.AddHours(iLocal), SensorInterpolationModeEnum.Linear)


                                        ' Each hour gets its share of the day's weighted signal,
                                        ' so the 24 hours add up to the daily total. Example:
                                        ' weighted samples of 1 and 3 at two hours, 0 elsewhere,
                                        ' with a total of 8 mm give 2 mm and 6 mm.
                                        If SpH > 0 Then
                                            ' Sinon, Ph=P(j)/ pluvio moyenne sur 2 extremes
                                            lVal *= (xVal / SpH)
                                        Else
                                            lVal = (xVal / 24)
                                        End If

                                        ' Index si on avait ajoute la precip de xObs à iH + (iH-1)*24
                                        Values(iDay * 24 + iH) = lVal
                                    Next iH
                                End If

                            Else
                                ' Test si les 2 echelles de precip ref sont plus grosses que le pas h (en considerant seulement l'influence du nb de points et pas de SR1 et SR2)
                                ' Parcour des pluvio disponible pour prendre la moyenne de la somme entre 2 extremes
                                For iH As Integer = 0 To 23
                                    'cas ou les echelles de precip sont horaires
                                    Values(iDay * 24 + iH) = xVal / 24
                                Next iH
                            End If
                        End If

                    Else
                        ' Si on ne dispose pas des donnees du pluvio et piezo, alors precip= precip j/24
                        ' Parcour des pluvio disponible pour prendre la moyenne de la somme entre 2 extremes
                        For iH As Integer = 0 To 23
                            'cas ou les echelles de precip sont horaires
                            Values(iDay * 24 + iH) = xVal / 24
                        Next iH
                    End If
                End If
            End If
        Next iDay

        ' Remove All data from XJ and references if needed
        mIsComputed = True

        frm.Close()
        frm.Dispose()

        ' The source series are emptied once the hourly values are stored. mIsComputed is already
        ' True, so FirstTime and LastTime do not call Compute again until a source property is
        ' set.
        XJ.Clear()
        If XRef1 IsNot Nothing Then
            XRef1.Clear()
        End If
        If XRef2 IsNot Nothing Then
            XRef2.Clear()
        End If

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
            tmp.SubType = "PrecFromDayAverage"

            Dim parts(4) As String
            parts(0) = Description
            parts(1) = Category.ToString
            parts(2) = Unit.ToString
            parts(3) = InterpolationMode.ToString
            parts(4) = NbMinPoints.ToString


            ' Five comma-joined fields in a fixed order. The setter reads them by position, so a
            ' comma inside the description shifts every later field.
            tmp.Data = String.Join(",", parts)
            Return tmp
        End Get
        Set(ByVal Value As SensorSchemaData)
            Try
                If Value.Type <> SensorTypeEnum.Computed Then Exit Property
                If Value.SubType <> "PrecFromDayAverage" Then Exit Property

                Dim parts() As String = Value.Data.Split(",".ToCharArray)
                Me.Description = parts(0)
                Me.Category = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
                Me.Unit = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
                Me.InterpolationMode = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))
                ' A parse error skips the remaining fields and keeps their earlier values.
                Me.mNbPointsMin = CInt(parts(4))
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
        If SchemaData.SubType <> "PrecFromDayAverage" Then Return False

        Dim parts() As String = SchemaData.Data.Split(",".ToCharArray)
        Dim descr As String = parts(0)
        Dim cat As SensorCategoryEnum = System.Enum.Parse(GetType(SensorCategoryEnum), parts(1))
        Dim sensorUnit As SensorUnitEnum = System.Enum.Parse(GetType(SensorUnitEnum), parts(2))
        Dim interp As SensorInterpolationModeEnum = System.Enum.Parse(GetType(SensorInterpolationModeEnum), parts(3))
        Dim tmpNbPointsMin As Single = CSng(parts(4))

        If descr = Me.Description AndAlso cat = Me.Category AndAlso sensorUnit = Me.Unit AndAlso interp = Me.InterpolationMode Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Read sensor from save file for double type values
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <param name="Version">Version for binary saved file</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadFromDouble(ByRef BR As System.IO.BinaryReader, Version As Single, Optional TimeStep As Integer = 0)
        MyBase.ReadFromDouble(BR, Version)

        ' Must read in the order Write writes them, after the base data: count, Ref1, Ref2, then
        ' the daily path.
        mNbPointsMin = BR.ReadInt32()
        mSensorFullPathRef1 = BR.ReadString()
        mSensorFullPathRef2 = BR.ReadString()
        mSensorJourFullPath = BR.ReadString()
    End Sub
    ''' <summary>
    ''' Read sensor from save file for sinle type values
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <param name="Version">Version for binary saved file</param>
    ''' <remarks></remarks>
    Public Overrides Sub ReadFromSingle(ByRef BR As System.IO.BinaryReader, Version As Single, Optional timestep As Integer = 0)
        MyBase.ReadFromSingle(BR, Version)

        mNbPointsMin = BR.ReadInt32()
        mSensorFullPathRef1 = BR.ReadString()
        mSensorFullPathRef2 = BR.ReadString()
        mSensorJourFullPath = BR.ReadString()
    End Sub

    ''' <summary>
    ''' Read sensor from save file
    ''' </summary>
    ''' <param name="BR">BinaryReader used to save sensor in its file</param>
    ''' <remarks></remarks>
    Public Overrides Sub Read(ByRef BR As System.IO.BinaryReader)
        MyBase.Read(BR)

        mNbPointsMin = BR.ReadInt32()
        mSensorFullPathRef1 = BR.ReadString()
        mSensorFullPathRef2 = BR.ReadString()
        mSensorJourFullPath = BR.ReadString()
    End Sub

    ''' <summary>
    '''Save sensor in file
    ''' </summary>
    ''' <param name="BW">BinaryWriter used to save sensor in its file</param>
    ''' <remarks></remarks>
    Public Overrides Sub Write(ByRef BW As System.IO.BinaryWriter)
        MyBase.Write(BW)

        ' This order must match all three Read variants.
        BW.Write(mNbPointsMin)
        BW.Write(mSensorFullPathRef1)
        BW.Write(mSensorFullPathRef2)
        BW.Write(mSensorJourFullPath)
    End Sub

End Class
