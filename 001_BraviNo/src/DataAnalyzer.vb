' Builds ranked forecast ensembles and derived series for groups of datasets held in a DataBase.
' The caller sets VELRARO first and then Group, which is looked up there. It also sets the dates,
' lead time, frequency, member count and station names before calling CompileDS, Persistance or
' CreateQuantilesFromLEPS. For each station and forecast date, CompileDS uses FindMaximum to read
' the peak of each member's Qs series and ranks the members by that peak. It then merges each
' member into the output dataset of the same rank, and those outputs are made by CreateDSMembers.
' Persistance copies the selected stations' series shifted forward in time,
' CreateQuantilesFromLEPS builds quantile series across 16 member datasets, and each public
' operation reports its outcome as a status string.
Imports System.Text.RegularExpressions
Imports System.Math

Public Class DataAnalyzer

#Region "Members"

    ''' <summary>
    ''' Database holding the groups. Group and every operation look their group up here, so this
    ''' must be set before Group.
    ''' </summary>
    Private mVELRARO As DataBase
    ''' <summary>
    ''' Group currently selected. CreateDSMembers, Persistance and CreateQuantilesFromLEPS add their
    ''' new datasets to it directly.
    ''' </summary>
    Private mGroup As Groupe
    Private mDataSet As DataSet
    Private mDatasetName As String = ""
    Private mDM As New DataManager
    ''' <summary>
    ''' Forecast date range for CompileDS, and both ends are processed: with these defaults and a
    ''' 24-hour frequency it visits the 3rd, 4th and 5th.
    ''' </summary>
    Private mDateStart As New DateTime(2008, 9, 3)
    Private mDateEnd As New DateTime(2008, 9, 5)
    ''' <summary>
    ''' Prefix passed with each date to StringDater to build the names of the per-date member
    ''' datasets, which CompileDS then suffixes with a two-digit member number.
    ''' </summary>
    Private mGenericName As String = "Prévision LEPS du "
    ''' <summary>
    ''' Number of members that CompileDS creates, reads and ranks. CreateQuantilesFromLEPS uses its
    ''' own fixed count of 16 instead.
    ''' </summary>
    Private mNBMember As Integer = 16
    ''' <summary>
    ''' mFrequency steps CompileDS from one forecast date to the next. Together with mLeadTime it
    ''' bounds the peak window, from mLeadTime - mFrequency to mLeadTime hours after a dataset's
    ''' first time, which is 0 to 24 with these defaults.
    ''' </summary>
    Private mFrequency As Integer = 24
    Private mLeadTime As Integer = 24
    Private mStationFile As String = String.Empty
    Private mListStations As New List(Of String)

#End Region

#Region "Properties"

    Public Property VELRARO As DataBase
        Get
            Return mVELRARO
        End Get
        Set(value As DataBase)
            mVELRARO = value
        End Set
    End Property

    ''' <summary>
    ''' Contains the name of the Groupe associated with the CSM
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Group() As String
        Get
            If mGroup IsNot Nothing Then
                Return mGroup.Name
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            ' An unknown name clears the selection. With no VELRARO loaded, the assignment is
            ' ignored and any previous group stays selected.
            If mVELRARO IsNot Nothing Then
                Dim tempGroup = mVELRARO.Groups.Find(value)
                If tempGroup IsNot Nothing Then
                    mGroup = tempGroup
                Else
                    mGroup = Nothing
                End If
            End If
        End Set
    End Property

    Public Property DataSet() As DataSet
        Get
            Return mDataSet
        End Get
        Set(value As DataSet)
            mDataSet = value
        End Set
    End Property

    Public Property DatasetName() As String
        Get
            Return mDatasetName
        End Get
        Set(value As String)
            mDatasetName = value
        End Set
    End Property

    Public Property DateStart() As DateTime
        Get
            Return mDateStart
        End Get
        Set(value As DateTime)
            mDateStart = value
        End Set
    End Property

    Public Property DateEnd() As DateTime
        Get
            Return mDateEnd
        End Get
        Set(value As DateTime)
            mDateEnd = value
        End Set
    End Property

    Public Property ListStations() As List(Of String)
        Get
            Return mListStations
        End Get
        Set(value As List(Of String))
            mListStations = value
        End Set
    End Property

    Public Property NBMember() As Integer
        Get
            Return mNBMember
        End Get
        Set(value As Integer)
            mNBMember = value
        End Set
    End Property

    ''' <summary>
    ''' Frequency in hours (ex 24 if the hours are from 12z to 12z)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Frequency As Integer
        Get
            Return mFrequency
        End Get
        Set(value As Integer)
            mFrequency = value
        End Set
    End Property

    ''' <summary>
    ''' In hours (ex. 24)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LeadTime As Integer
        Get
            Return mLeadTime
        End Get
        Set(value As Integer)
            mLeadTime = value
        End Set
    End Property

    ''' <summary>
    ''' Station's list FILE (name of file with his path)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StationFile() As String
        Get
            Return mStationFile
        End Get
        Set(value As String)
            mStationFile = value
        End Set
    End Property

#End Region

#Region "Public Members"

    Public Sub CreateListofStations(File As String, ByRef List As List(Of String))

        ' Empties the caller's list and refills it with one entry per line of the file, blank
        ' lines included. The reader is disposed even if reading fails.
        Using sr As New System.IO.StreamReader(File)
            List.Clear()
            Do Until sr.EndOfStream
                List.Add(sr.ReadLine)
            Loop

        End Using

    End Sub

    ''' <summary>
    ''' Create the DataSet and his 16 members in the Groupe
    ''' </summary>
    ''' <param name="DSBase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateDSMembers(ByVal DSBase As DataSet, Sta As String) As String

        ' Adds mNBMember copies of DSBase's station layout to the selected group: station name and
        ' coordinates, and each sensor's schema, category, description, interpolation mode and
        ' unit, without values. Returns "OK", or "No group" when the selected group's name is not
        ' found, and Nothing when no VELRARO is loaded. mGroup must be set, since its Name is read
        ' here.
        If mVELRARO IsNot Nothing Then
            Dim myGroup As Groupe = mVELRARO.Groups.Find(mGroup.Name)
            If myGroup IsNot Nothing Then
                For i As Integer = 1 To mNBMember
                    Dim ds As New DataSet
                    Dim num As String = ""
                    ' Member number padded to two digits: 7 gives "07" and 12 stays "12".
                    If i < 10 Then
                        num = "0" & i.ToString
                    Else
                        num = i.ToString
                    End If

                    ' CompileDS later uses this description as the key to find the output of rank
                    ' num for station Sta, so both formats must stay identical. With lead time 24,
                    ' member 3 and station "X" it reads "Prévision LEPS 24h 03 X".
                    ds.Description = "Prévision LEPS " & mLeadTime.ToString & "h " & num & " " & Sta

                    For Each s As Station In DSBase.Stations
                        Dim newSta As New Station(s.Name, s.X, s.Y, s.Z)
                        For Each sen As Sensor In s.Sensors
                            Dim tempSen As Sensor
                            Select Case sen.SchemaData.Type
                                Case SensorTypeEnum.Measured

                                    tempSen = New MeasuredSensor

                                    tempSen.SchemaData = sen.SchemaData

                            End Select

                            tempSen.Category = sen.Category
                            tempSen.Description = sen.Description
                            tempSen.InterpolationMode = sen.InterpolationMode
                            tempSen.Unit = sen.Unit
                            newSta.Sensors.Add(tempSen)
                        Next
                        ds.Stations.Add(newSta)
                    Next

                    mGroup.DataSets.Add(ds, True)
                Next

                Return "OK"

            Else
                Return "No group"

            End If

        End If

    End Function

    ''' <summary>
    ''' For each listed station, takes member 01 of DateStart as the template and creates the ranked
    ''' outputs. Then, for each forecast date from DateStart to DateEnd in Frequency steps, it ranks
    ''' the members by their Qs peak and merges each member into the output of the same rank. Any
    ''' failure returns its status at once, and datasets already added or merged stay in the group.
    ''' </summary>
    Public Function CompileDS() As String

        If mVELRARO IsNot Nothing Then
            ' Group is read back by name here, so this is the group chosen through the Group
            ' property.
            Dim myGroup As Groupe = mVELRARO.Groups.Find(Group)
            If myGroup IsNot Nothing Then

                Dim tempDateFinal As New DateTime
                Dim Ds As DataSet
                Dim sta As Station
                Dim tempDSName As String

                For Each stationName As String In mListStations

                    sta = Nothing
                    ' Every station restarts at DateStart.
                    tempDateFinal = mDateStart
                    tempDSName = mDM.StringDater(tempDateFinal, mGenericName)
                    ' The base dataset is member 01 of the first date. Its cloned station supplies
                    ' the station name and the Qs sensor used for every later peak search.
                    Ds = myGroup.DataSets.Find(tempDSName & " 01")
                    If Ds IsNot Nothing Then
                        sta = Ds.Stations.Find(stationName)?.Clone
                        If sta IsNot Nothing Then
                            Dim tempString = CreateDSMembers(Ds, sta.Name)
                            If tempString <> "OK" Then
                                Return "Bad name for DS Base"
                            End If
                        Else
                            Ds.Clear()
                            Return "Bad station in list"
                        End If
                    Else
                        Return "Bad name for DS Base"
                    End If

                    ' Do ... Loop Until runs at least once, so DateStart is processed even if it
                    ' lies after DateEnd. The exit test is strict, so a date equal to DateEnd is
                    ' also processed.
                    Do
                        'REINITIALISE LES LISTES
                        Dim listofmax As New List(Of Single)
                        Dim listofmaxSorted As New List(Of Single)
                        Dim listofmaxSorted2 As New List(Of Integer)


                        ' Collects each member's peak in member order, so listofmax(k - 1) belongs
                        ' to member k. A missing member dataset on any date aborts the whole run.
                        For k As Integer = 1 To mNBMember
                            tempDSName = mDM.StringDater(tempDateFinal, mGenericName)
                            tempDSName = tempDSName & " "
                            If k < 10 Then
                                tempDSName = tempDSName & "0" & k.ToString
                            Else
                                tempDSName = tempDSName & k.ToString
                            End If
                            Ds = Nothing
                            Ds = myGroup.DataSets.Find(tempDSName)
                            If Ds Is Nothing Then Return "Bad dataset name."
                            ' FindMaximum returns 0 when this member lacks the station or the Qs
                            ' sensor, which puts such a member among the lowest ranks.
                            listofmax.Add(FindMaximum(Ds, sta, sta.Sensors.Find("Qs"), mLeadTime - mFrequency, mLeadTime))
                            'Clonesorted
                            listofmaxSorted.Add(listofmax(k - 1))
                            Ds.Clear()
                        Next

                        listofmaxSorted.Sort()
                        listofmaxSorted2.Clear()
                        ' Turns sorted peaks into 1-based member numbers. Peaks 5, 2, 9 for
                        ' members 1, 2, 3 sort to 2, 5, 9 and give the ranking 2, 1, 3. Equal
                        ' peaks take their members in member order, each member once.
                        For Each sortedPeak As Single In listofmaxSorted
                            Dim temppos As Integer = 1

                            For Each peak As Single In listofmax
                                If peak = sortedPeak AndAlso Not listofmaxSorted2.Contains(temppos) Then
                                    listofmaxSorted2.Add(temppos)
                                    Exit For
                                End If
                                temppos = temppos + 1
                            Next

                        Next

                        ' Output k receives the member with the k-th smallest peak. With the
                        ' ranking 2, 1, 3 from the example above, output 01 gets member 2, output
                        ' 02 gets member 1 and output 03 gets member 3, so over all dates output
                        ' 01 collects the lowest-peak member of each date.
                        For k As Integer = 1 To mNBMember
                            If listofmaxSorted2(k - 1) < 10 Then
                                tempDSName = mDM.StringDater(tempDateFinal, mGenericName) & " 0" & listofmaxSorted2(k - 1).ToString
                            Else
                                tempDSName = mDM.StringDater(tempDateFinal, mGenericName) & " " & listofmaxSorted2(k - 1).ToString
                            End If
                            Dim num As String = ""
                            If k < 10 Then
                                num = "0" & k.ToString
                            Else
                                num = k.ToString
                            End If
                            ' Output of rank k for this station, named exactly as CreateDSMembers
                            ' described it.
                            Ds = myGroup.DataSets.Find("Prévision LEPS " & mLeadTime.ToString & "h " & num & " " & sta.Name)

                            If Ds IsNot Nothing Then

                                Dim myDS As DataSet = myGroup.DataSets.Find(tempDSName)

                                If myDS IsNot Nothing Then
                                    Dim tempDatebeforeFrequency As New DateTime
                                    tempDatebeforeFrequency = myDS.Stations(0).Sensors(0)(0)
                                    tempDatebeforeFrequency = tempDatebeforeFrequency.AddHours(mLeadTime - mFrequency)

                                    Dim tempDateAfterFrequency As New DateTime
                                    tempDateAfterFrequency = tempDatebeforeFrequency.AddHours(mLeadTime)

                                    Ds.Merge(myDS)
                                    Ds.Update(True)
                                    myDS.Clear()

                                End If
                            End If

                            Ds.Clear()
                        Next

                        ' Advances to the next forecast date; with Frequency 24 each pass moves
                        ' one day.
                        tempDateFinal = tempDateFinal.AddHours(mFrequency)
                    Loop Until tempDateFinal.Ticks > mDateEnd.Ticks
                Next

                Return "OK"

            Else
                Return "No group"

            End If

        Else
            Return "No VELRARO in memory"

        End If

    End Function

    ''' <summary>
    ''' Return a single 
    ''' </summary>
    ''' <param name="DS"></param>
    ''' <param name="S"></param>
    ''' <param name="Sen"></param>
    ''' <param name="StartHour">Start hour of your period (ex 12 if the period is between 12z and 12z)</param>
    ''' <param name="EndHour"> End hour of your period (ex 24 if the period is between 12z and 12z)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindMaximum(ByVal DS As DataSet, ByVal S As Station, ByVal Sen As Sensor, ByVal StartHour As Integer, ByVal EndHour As Integer) As Single

        ' Finds the station by S.Name and then the sensor by Sen.Description inside DS, since S
        ' and Sen may come from another dataset. Returns 0 when either is missing.
        Dim tempStation As Station = DS.Stations.Find(S.Name)

        If tempStation IsNot Nothing Then

            Dim tempSensor As Sensor = tempStation.Sensors.Find(Sen.Description)

            If tempSensor IsNot Nothing Then

                ' Starting at 0 means the result is never below 0. A window whose values are all
                ' zero or negative returns 0, and so does an empty window.
                Dim MaxValue As Single = 0

                For i = 0 To tempSensor.Count - 1
                    ' The window includes both ends and is counted from the first time of the
                    ' first sensor of DS's first station, not of tempSensor. With StartHour 0,
                    ' EndHour 24 and a first time of 12:00, points from 12:00 to 12:00 the next
                    ' day count.
                    If tempSensor.Time(i) >= DS.Stations(0).Sensors(0)(0).AddHours(StartHour) And tempSensor.Time(i) <= DS.Stations(0).Sensors(0)(0).AddHours(EndHour) Then
                        If tempSensor.Values(i) > MaxValue Then
                            MaxValue = tempSensor.Values(i)
                        End If

                    End If
                Next
                Return MaxValue

            End If
            Return 0

        End If
        Return 0

    End Function

    ''' <summary>
    ''' Builds one dataset from DatasetName that repeats the selected stations' series later in
    ''' time, and adds it to the group. Returns "Bad dataset name." when DatasetName is not in the
    ''' group.
    ''' </summary>
    Public Function Persistance() As String

        If mVELRARO IsNot Nothing Then
            Dim myGroup As Groupe = mVELRARO.Groups.Find(Group)
            If myGroup IsNot Nothing Then

                Dim mydsPERS As New DataSet
                Dim myds = myGroup.DataSets.Find(mDatasetName)
                If myds IsNot Nothing Then
                    ' The suffix depends on LeadTime + 6. LeadTime 18 gives 24 and the suffix "
                    ' PERSISTANCE D-1", and LeadTime 42 gives D-2. LeadTime 24 gives 30, which is
                    ' not a multiple of 24, so the suffix uses Frequency, as in " PERSISTANCE
                    ' 24h".
                    If (mLeadTime + 6) Mod 24 = 0 Then
                        mydsPERS.Description = mDatasetName & " PERSISTANCE D-" & (mLeadTime + 6) / 24
                    Else
                        mydsPERS.Description = mDatasetName & " PERSISTANCE " & mFrequency.ToString & "h"
                    End If

                    For Each st As Station In myds.Stations
                        ' Keeps stations whose second "|"-separated field is 1 or whose name
                        ' contains "|20", "|22" or "|42". Every station name needs a numeric
                        ' second field, or CInt fails and the method throws.
                        If CInt(Split(st.Name, "|")(1)) = 1 Or st.Name.Contains("|20") Or st.Name.Contains("|22") Or st.Name.Contains("|42") Then

                            Dim sta As New Station(st.Name, st.X, st.Y, st.Z)
                            For Each sen As Sensor In st.Sensors
                                Dim tempSen As Sensor
                                Select Case sen.SchemaData.Type
                                    Case SensorTypeEnum.Measured

                                        tempSen = New MeasuredSensor

                                        tempSen.SchemaData = sen.SchemaData

                                End Select

                                tempSen.Category = sen.Category
                                tempSen.Description = sen.Description
                                tempSen.InterpolationMode = sen.InterpolationMode
                                tempSen.Unit = sen.Unit
                                ' When LeadTime is not a multiple of 24, a point moves by LeadTime
                                ' + 6 hours if its hour is 0 to 6, and by a further 24 otherwise.
                                ' With LeadTime 18, a value at 03:00 moves 24 hours and one at
                                ' 12:00 moves 48. When LeadTime is a multiple of 24, every point
                                ' moves by exactly LeadTime.
                                If Not mLeadTime Mod 24 = 0 Then
                                    For i As Integer = 0 To sen.Count - 1
                                        Dim tempDate As New DateTime
                                        If sen.Time(i).Hour >= 0 And sen.Time(i).Hour <= 6 Then
                                            tempDate = sen.Time(i).AddHours(mLeadTime + 6)
                                        Else
                                            tempDate = sen.Time(i).AddHours(mLeadTime + 6 + 24)
                                        End If
                                        Dim tempValue As Single = sen.Values(i)
                                        tempSen.AddOrReplace(tempDate, tempValue)
                                    Next
                                    sta.Sensors.Add(tempSen)
                                Else

                                    For i As Integer = 0 To sen.Count - 1
                                        Dim tempDate As New DateTime
                                        tempDate = sen.Time(i).AddHours(mLeadTime)
                                        Dim tempValue As Single = sen.Values(i)
                                        tempSen.AddOrReplace(tempDate, tempValue)
                                    Next
                                    sta.Sensors.Add(tempSen)

                                End If

                            Next

                            mydsPERS.Stations.Add(sta)

                        End If

                    Next

                    ' The new dataset goes into mGroup, the group selected through Group.
                    mGroup.DataSets.Add(mydsPERS, True)

                    Return "OK"

                Else
                    Return "Bad dataset name."
                End If

            Else
                Return "No group"


            End If

        Else
            Return "No VELRARO in memory"
        End If

    End Function

    ''' <summary>
    ''' Builds five quantile datasets (25, 33, 50, 66 and 75 %) point by point from 16 member
    ''' datasets and adds them to the selected group. The member names differ from DatasetName only
    ''' in the CL01 tag.
    ''' </summary>
    Public Function CreateQuantilesFromLEPS() As String


        'Create the quantiles with 1 dataset


        Dim listofQuantiles As New List(Of Integer)
        listofQuantiles.Add(25)
        listofQuantiles.Add(33)
        listofQuantiles.Add(50)
        listofQuantiles.Add(66)
        listofQuantiles.Add(75)

        Dim listofQuantilesDataSet As New List(Of DataSet)

        For i As Integer = 0 To listofQuantiles.Count - 1
            Dim tempds As New DataSet("Quantile " & listofQuantiles(i) & "%", Now, Now)
            mGroup.DataSets.Add(tempds, True)
            tempds.Update(True)
            listofQuantilesDataSet.Add(tempds)
        Next

        Dim nbofMembers As Integer = 16
        Dim listOfMemberDS As New List(Of DataSet)

        For i As Integer = 1 To nbofMembers
            ' DatasetName must name member CL01, because CL01 is replaced by CL01 to CL16 to find
            ' the members. A name without CL01 makes all 16 lookups return the same dataset. A
            ' missing member ends the run after the quantile datasets have already been added.
            Dim tempcl As String = mDatasetName.Replace("CL01", "CL" & String.Format("{0:00}", i))
            Dim tempds = mGroup.DataSets.Find(tempcl)
            If tempds Is Nothing Then Return "Bad dataset name. Exiting process"
            listOfMemberDS.Add(tempds)

        Next

        For Each DS As DataSet In listofQuantilesDataSet
            ' Each quantile dataset gets member 1's stations in the same order, so station i and
            ' sensor z refer to the same series in every dataset below. The members must share
            ' that order too. ClonePartial is given a window 200 to 201 years ahead of now.
            For Each sta As Station In listOfMemberDS(0).Stations
                Dim tempSta As Station = sta.ClonePartial(Now.AddYears(200), Now.AddYears(201))
                DS.Stations.Add(tempSta)
            Next
            DS.Update(True)
        Next

        ' Only stations whose names contain "|22", "|20" or "|42" are filled; the others keep what
        ' ClonePartial gave them.
        For i As Integer = 0 To listofQuantilesDataSet(0).Stations.Count - 1
            If listofQuantilesDataSet(0).Stations(i).Name.Contains("|22") Or listofQuantilesDataSet(0).Stations(i).Name.Contains("|20") Or listofQuantilesDataSet(0).Stations(i).Name.Contains("|42") Then
            Else
                Continue For
            End If

            For z = 0 To listofQuantilesDataSet(0).Stations(i).Sensors.Count - 1
                ' Point count and times come from member 1, so every other member must have at
                ' least as many values in the same order.
                For k = 0 To listOfMemberDS(0).Stations(i).Sensors(z).Count - 1

                    For u = 0 To listofQuantiles.Count - 1

                        Dim listofdatas As New List(Of Single)
                        For p As Integer = 0 To listOfMemberDS.Count - 1

                            Dim tempValue As Single = listOfMemberDS(p).Stations(i).Sensors(z).Values(k)
                            listofdatas.Add(tempValue)


                        Next

                        listofdatas.Sort()

                        Dim tempsum As Single = listofdatas.Sum
                        ' Index into the 16 sorted values, rounded by the Integer conversion. 25 %
                        ' gives 4, 33 % gives 5.28 rounded to 5, 66 % gives 10.56 rounded to 11,
                        ' and 75 % gives 12.
                        Dim tempcut As Integer = nbofMembers * listofQuantiles(u) / 100
                        Dim tempValues As Single = 0

                        Select Case listofQuantiles(u)

                            Case 25, 33, 66, 75

                                tempValues = listofdatas(tempcut)

                            ' The 50 % series is the mean of the 16 members, not a sorted
                            ' position.
                            Case 50

                                tempValues = tempsum / nbofMembers

                            Case Else

                                tempValues = listofdatas(tempcut)

                        End Select

                        Dim tempValuePoint As New Point(listOfMemberDS(0).Stations(i).Sensors(z).Time(k), tempValues)
                        ' The point is appended straight to the sensor's point list, so quantile
                        ' sensors must be MeasuredSensor objects.
                        DirectCast(listofQuantilesDataSet(u).Stations(i).Sensors(z), MeasuredSensor).listOfPoints.Add(tempValuePoint)
                    Next

                Next
            Next
        Next

        ' Quantile datasets are updated before closing, while the members are only closed.
        For Each DS As DataSet In listofQuantilesDataSet
            DS.Update(True)
            DS.Close()
        Next

        For Each DS As DataSet In listOfMemberDS
            DS.Close()
        Next

        Return "OK ! hard work"

    End Function

#End Region

End Class
