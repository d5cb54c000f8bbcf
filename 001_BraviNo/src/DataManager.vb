''' <summary>
''' Copies datasets into a group and builds the dated dataset names that the ensemble and
''' stochastic tools look up.
''' </summary>
Public Class DataManager
    Public Group As Groupe
    Public DateStart As Date
    Public DateEnd As Date

    ''' <summary>
    ''' The dated dataset name, in the form of Groupe.defineNewDate: prefix then "dd.MM.yyyy HH:00:00".
    ''' </summary>
    Public Function StringDater(ByVal D As Date, ByVal Prefix As String) As String
        Return Prefix & String.Format("{0:dd.MM.yyyy HH:00:00}", D)
    End Function

    ''' <summary>
    ''' Adds a copy of DS to Group as its last dataset, named after DS and the time of the import,
    ''' holding only DateStart to DateEnd when RestrictToDates is set. CloseSource closes DS after.
    ''' </summary>
    Public Sub ImportDSToGroup(ByVal DB As DataBase, ByVal DS As DataSet, ByVal RestrictToDates As Boolean, ByVal CloseSource As Boolean)
        Dim NewDS As New DataSet(StringDater(Now, DS.Description & " "), DS.DateCapture, DS.DateRecept)
        NewDS.ConstantTimeStep = DS.ConstantTimeStep
        For Each Sta As Station In DS.Stations
            NewDS.Stations.Add(If(RestrictToDates, Sta.ClonePartial(DateStart, DateEnd), Sta.Clone))
        Next
        Group.DataSets.Add(NewDS)
        If CloseSource Then DS.Close()
    End Sub
End Class
