' Models a named group of datasets with an owner and a category, linked to the DataBase that
' stores it. Property setters persist changes only while the group is attached to a DataBase.
' Renaming also renames the group's folder under the database path and, in SQL mode, moves each
' dataset's SQL record to the new group name. The later section picks existing datasets by date
' and builds time-slot dataset names.
Imports System.IO
Imports CommonTools
Public Class Groupe

    Private mName As String = "New Group"
    Private mOwner As String = "Unknown"
    Private mCategory As GroupeCategoryEnum = GroupeCategoryEnum.None
    Private mDataSets As DataSets

    Private mKey As String

    Private mDB As DataBase

    ''' <summary>
    ''' The default name has the current date and time appended, with colons turned into dots. Each
    ''' constructor call, including the chained one, gets a fresh GUID key.
    ''' </summary>
    Public Sub New()
        Me.mName = Me.mName & " - " & DateAndTime.Now.ToString.Replace(":", ".") & "." & DateAndTime.Now.Second & DateAndTime.Now.Millisecond

        mKey = Guid.NewGuid.ToString
        Me.mDataSets = New DataSets
        Me.mDataSets.Groupe = Me
    End Sub
    'Returns a complete copy
    Public Function Clone() As Groupe

        Dim gr = New Groupe(mName, mOwner, mCategory)

        ' we add shored datasets from the source group
        For Each d As DataSet In Me.mDataSets
            gr.DataSets.Add(d.Clone)
        Next

        Return gr

    End Function
    Public Sub New(ByVal Name As String, ByVal Owner As String, ByVal Category As GroupeCategoryEnum)
        Me.New()
        Me.mName = Name
        Me.mOwner = Owner
        Me.mCategory = Category
    End Sub

    ''' <summary>
    ''' Any exception while summing yields 0 rather than a partial total.
    ''' </summary>
    Public ReadOnly Property GroupSize As Long
        Get
            Try
                Dim s As Long
                s = 0
                For Each d As DataSet In Me.mDataSets
                    s = s + d.DataSize
                Next
                Return s
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property


    Public Property DataBase As DataBase
        Get
            Return Me.mDB
        End Get
        Set(ByVal value As DataBase)
            Me.mDB = value
        End Set
    End Property

    Public Property Key As String
        Get
            Return Me.mKey
        End Get
        Friend Set(ByVal value As String)
            Me.mKey = value
        End Set
    End Property
    ''' <summary>
    ''' Groupes.Remove joins this to the database path to find the group's folder.
    ''' </summary>
    Public ReadOnly Property FullPath As String
        Get
            Return Me.Name
        End Get
    End Property
    Public Property Name() As String
        Get
            Return Me.mName
        End Get
        Set(ByVal value As String)
            ' Without a DataBase only the name changes: there is no folder to rename.
            If value <> Me.mName Then

                Dim oldName As String = Me.mName
                Me.mName = value
                If mDB Is Nothing Then Exit Property

                Dim oldPath As String = Path.Combine(Me.mDB.Path, oldName)
                Dim info As New DirectoryInfo(oldPath)
                ' The folder is renamed only if a folder with the old name exists.
                If info.Exists Then Rename(oldPath, Path.Combine(Me.mDB.Path, Me.mName))

                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then
                    ' Each dataset's SQL record is looked up under the old group name and saved
                    ' with the new one.
                    For Each d In Me.DataSets
                        If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then
                            Dim sqlD = SqlEngine.Models.sqlDatasetElement.getOrCreate(Me.DataBase.Description, oldName, d.Description, Me.DataBase.FileName, Nothing, False, DateTime.MinValue, DateTime.MinValue, DateTime.MinValue, DateTime.MinValue)
                            sqlD.group_name = Me.mName
                            sqlD.save("")
                        End If
                    Next

                    If GlobalVariables.ExecutionVariables.isVELRAROModeAndSqlMode Then
                        If mDB IsNot Nothing Then Me.DataBase.Save()


                    End If

                Else 'OLD MODE
                    If mDB IsNot Nothing Then Me.DataBase.Save()
                End If
            End If
        End Set
    End Property
    Public Property Owner() As String
        Get
            Return Me.mOwner
        End Get
        Set(ByVal value As String)
            If value <> Me.mOwner Then
                Me.mOwner = value
                If mDB IsNot Nothing Then Me.DataBase.Save()
            End If
        End Set
    End Property
    Public Property Category() As GroupeCategoryEnum
        Get
            Return Me.mCategory
        End Get
        Set(ByVal value As GroupeCategoryEnum)
            If Not value = Me.mCategory Then
                Me.mCategory = value
                If mDB IsNot Nothing Then Me.DataBase.Save()
            End If
        End Set
    End Property
    Public ReadOnly Property DataSets() As DataSets
        Get
            Return Me.mDataSets
        End Get
    End Property
    '#####################################################################
    ' Begin: IDiaryToolsTimeSlicer additions
    '#####################################################################
    Public Function findClosestDate(dataSetPrefix As String, dateToFind As DateTime, Optional isAnalysisMode As Boolean = False) As DataSet
        ' Prefixes without ' du ' are rejected. Among datasets whose Description starts with the
        ' prefix and whose FirstDate is not after dateToFind, the one nearest in minutes wins, and
        ' ties go to the latest LastDate. For dateToFind 10:00, first dates 08:00 and 09:30 give
        ' 09:30.
        If Not dataSetPrefix.Contains(" du ") Then Return Nothing

        Dim bestMatchDataset As DataSet =
            (From ds In Me.DataSets
                                          Where ds.Description.StartsWith(dataSetPrefix) And ds.FirstDate <= dateToFind
                                          Order By Me.GetDiffInMinutes(dateToFind, ds.FirstDate), ds.LastDate Descending
                                          Select ds).FirstOrDefault()
        Return bestMatchDataset

    End Function

    Private Function GetDiffInMinutes(datasetFirstDate As DateTime, dateToCompare As DateTime) As Double

        ' The absolute value makes the order of the arguments irrelevant.
        Return Math.Abs(dateToCompare.Subtract(datasetFirstDate).TotalMinutes)

    End Function
    Public Function defineNewDate(dataSetPrefix As String, closestDate As DateTime, timesPerDay As Integer, Optional ByRef existAlready As Boolean = False, Optional isAnalysisMode As Boolean = False) As String
        ' Outside analysis mode, the prefix itself is the name, and existAlready tells whether a
        ' dataset already uses it. In analysis mode the date is snapped down to its slot start and
        ' appended.
        existAlready = CheckIfDatasetNameExists(dataSetPrefix)
        If isAnalysisMode = False Then Return dataSetPrefix

        ' The Integer conversion rounds: timesPerDay 5 gives 4.8, stored as 5. A timesPerDay of 0
        ' divides to infinity, and the conversion throws.
        Dim hourStep As Integer = 24 / timesPerDay
        Dim closestTimeMargin As Integer = 0

        'From 0 to end of day
        For margin As Integer = 24 - hourStep To 0 Step -hourStep
            If closestDate.Hour >= margin Then
                closestTimeMargin = margin
                Exit For
            End If
        Next

        ' Moves the hour to the slot start. Minutes and seconds remain, but the name format drops
        ' them.
        closestDate = closestDate.AddHours(-closestDate.Hour + closestTimeMargin)

        Dim newDatasetName = String.Format("{0:dd.MM.yyyy HH:00:00}", closestDate)

        Dim finalDatasetName As String = dataSetPrefix + newDatasetName

        existAlready = CheckIfDatasetNameExists(finalDatasetName)

        Return finalDatasetName

    End Function

    ''' <summary>
    ''' Uses an exact, case-sensitive match against each dataset's Description.
    ''' </summary>
    Private Function CheckIfDatasetNameExists(datasetName As String) As Boolean

        For i = 0 To Me.DataSets.Count - 1
            Dim key As String = Me.DataSets.Item(i).Description
            If key = datasetName Then
                Return True
            End If
        Next

        Return False

    End Function

    '#####################################################################
    'End: IDiaryToolsTimeSlicer additions
    '#####################################################################
End Class
