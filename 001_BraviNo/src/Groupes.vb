Imports System.IO
Imports CommonTools

''' <summary>
''' Ordered collection of the groups of one DataBase. Public members also touch the group folders
''' and save the database, while the Internal variants only change the list.
''' </summary>
Public Class Groupes
    Implements IEnumerable(Of Groupe)

    Private mList As New List(Of Groupe)
    Private mDB As DataBase

    Friend Property DataBase() As DataBase
        Get
            Return Me.mDB
        End Get
        Set(ByVal value As DataBase)
            Me.mDB = value
        End Set
    End Property
    ''' <summary>
    ''' With skipDatabaseSave the folder is not created and nothing is saved, but the group still
    ''' gets this DataBase and joins the list.
    ''' </summary>
    Public Sub Add(ByVal Groupe As Groupe, Optional ByVal skipDatabaseSave As Boolean = False)
        Me.mList.Add(Groupe)
        If Not skipDatabaseSave Then
            'Creation du repertoire
            Dim path As String = System.IO.Path.Combine(Me.mDB.Path, Groupe.Name)
            Dim info As New DirectoryInfo(path)
            If info.Exists Then

                'INFO: if we have a group with an existing name, we just rename it with it's "more detailed" name.
                'There is no difference if the added group already exists or not, it doesent matter and don't do anything
                'so for now we just discard this. Maybe we can have a warning "group already exist" or something else, but I realy don't find what to do so
                'I preffer just do not do noting and rename it... at least we can import both groups.

                Groupe.Name = Groupe.Name & " - " & DateAndTime.Now.ToString("dd.MM.yyyy HH.mm.ss") & "." & DateAndTime.Now.Second & "." & DateAndTime.Now.Millisecond

                'Creation du repertoire
                path = System.IO.Path.Combine(Me.mDB.Path, Groupe.Name)
                info = New DirectoryInfo(path)
                info.Create()

            Else
                info.Create()
            End If
            ' Set after the rename above, so that the rename leaves the existing group's folder in
            ' place.
            Groupe.DataBase = Me.mDB

            ' In SQL mode the database file is not saved here.
            If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then
            Else
                Me.mDB.Save()
            End If


        End If

        Groupe.DataBase = Me.mDB
    End Sub
    Friend Sub AddInternal(ByVal Groupe As Groupe)
        Groupe.DataBase = Me.mDB
        Me.mList.Add(Groupe)
    End Sub
    Public Sub Remove(ByVal Groupe As Groupe)
        If Me.mList.Remove(Groupe) Then
            ' Datasets are removed one by one while the group still has its DataBase, so each
            ' removal can save or delete its SQL element and delete its file.
            While Groupe.DataSets.Count <> 0
                Groupe.DataSets.Remove(Groupe.DataSets.Item(0))
            End While
            Groupe.DataBase = Nothing
            Dim folder As New DirectoryInfo(System.IO.Path.Combine(Me.mDB.Path, Groupe.FullPath))
            ' DirectoryInfo.Delete() without recursion throws IOException if the folder still
            ' holds anything.
            If folder.Exists Then folder.Delete()
            Me.mDB.Save()
        End If
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return Me.mList.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Groupe
        Get
            Return Me.mList(Index)
        End Get
    End Property
    Public Sub Clear()
        For Each Item As Groupe In Me.mList
            Item.DataBase = Nothing
        Next
        Me.mList.Clear()
        If Me.mDB IsNot Nothing Then Me.mDB.Save()
    End Sub
    ''' <summary>
    ''' Same as Clear, but without saving.
    ''' </summary>
    Friend Sub ClearInternal()
        For Each Item As Groupe In Me.mList
            Item.DataBase = Nothing
        Next
        Me.mList.Clear()
    End Sub
    ''' <summary>
    ''' Returns the first group whose name matches exactly, or Nothing.
    ''' </summary>
    Public Function Find(ByVal Name As String) As Groupe
        For Each Item As Groupe In Me.mList
            If Item.Name = Name Then Return Item
        Next
        Return Nothing
    End Function
    Public Function Find(ByVal Name As String, ByVal Owner As String, ByVal Category As GroupeCategoryEnum) As Groupe
        For Each Item As Groupe In Me.mList
            If Item.Name = Name AndAlso Item.Owner = Owner AndAlso Item.Category = Category Then Return Item
        Next
        Return Nothing
    End Function
    Public Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of Groupe) Implements System.Collections.Generic.IEnumerable(Of Groupe).GetEnumerator
        Return Me.mList.GetEnumerator
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.mList.GetEnumerator
    End Function
End Class
