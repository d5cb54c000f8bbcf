' Keeps the ordered list of DataSet objects that belong to one Groupe and keeps each item's Groupe
' link in step with the list. Add, Remove, RemoveLabelOnly and Clear also persist the change while
' the owning group is attached to a DataBase, either through the SQL element calls or by saving
' the whole database. AddInternal changes only the list. The Groupe property must be set before
' items are added, because Add and AddInternal copy it onto each item.
Imports CommonTools
Imports SqlEngine.Models.Base

Public Class DataSets
    Implements IEnumerable(Of DataSet)

    Private mList As New List(Of DataSet)
    Private mGroupe As Groupe

    Friend Property Groupe() As Groupe
        Get
            Return Me.mGroupe
        End Get
        Set(ByVal value As Groupe)
            Me.mGroupe = value
        End Set
    End Property
    ''' <summary>
    ''' Links the set to this group and appends it. When updateDatabase is left True, it also
    ''' renames the set's file from its Description, then calls Update and Close. Nothing is written
    ''' while the group has no DataBase.
    ''' </summary>
    Public Sub Add(ByVal DataSet As DataSet, Optional updateDatabase As Boolean = True)
        DataSet.Groupe = Me.mGroupe
        Me.mList.Add(DataSet)
        If updateDatabase Then
            If mGroupe IsNot Nothing AndAlso mGroupe.DataBase IsNot Nothing Then

                Dim extension As String = ""
                ' Only the first item in the list decides the extension, since every branch exits
                ' the loop. The set just added means the list always has an item, so extension is
                ' never left empty. '.single.zip' is tested before '.zip' because 'a.single.zip'
                ' also contains '.zip'. A first item named 'a.zip' yields '.zip', and a name with
                ' none of the markers yields '.single'.
                For Each D As DataSet In Me
                    If D.FileName.Contains(".single.zip") Then
                        extension = ".single.zip"
                        Exit For
                    ElseIf D.FileName.Contains(".zip") Then
                        extension = ".zip"
                        Exit For
                    ElseIf D.FileName.Contains(".newFS") Then
                        extension = ".newFS"
                        Exit For
                    ElseIf D.FileName.Contains(".single") Then
                        extension = ".single"
                        Exit For
                    Else
                        extension = ".single"
                        Exit For
                    End If
                Next

                If extension <> "" Then DataSet.FileName = DataSet.ReplaceDatasetCharacters(DataSet.Description) & extension
                DataSet.Update()
                DataSet.Close()

            End If

        End If


    End Sub
    Friend Sub AddInternal(ByVal DataSet As DataSet)
        DataSet.Groupe = Me.mGroupe
        Me.mList.Add(DataSet)
    End Sub
    ''' <summary>
    ''' The file is deleted only when the set was actually in the list, and only after the database
    ''' side is updated. A file that does not exist is skipped.
    ''' </summary>
    Public Sub Remove(ByVal DataSet As DataSet)
        If Me.mList.Remove(DataSet) Then
            If Me.mGroupe IsNot Nothing AndAlso Me.mGroupe.DataBase IsNot Nothing Then

                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then
                    DataSet.sql_deleteDatasetElement()
                Else
                    Me.mGroupe.DataBase.Save()
                End If

            End If
            Dim Info As New IO.FileInfo(DataSet.FullFileName(False))
            If Info.Exists Then Info.Delete()
        End If
    End Sub

    'Only removing from GRIG
    Public Sub RemoveLabelOnly(ByVal DataSet As DataSet)
        If Me.mList.Remove(DataSet) Then
            If Me.mGroupe IsNot Nothing AndAlso Me.mGroupe.DataBase IsNot Nothing Then

                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then
                    DataSet.sql_deleteDatasetElement()
                Else
                    Me.mGroupe.DataBase.Save()
                End If
            End If
        End If
    End Sub

    Default Public Property Item(ByVal Index As Integer) As DataSet
        Get
            Return Me.mList(Index)
        End Get
        Set(ByVal value As DataSet)
            Me.mList(Index) = value
        End Set
    End Property
    ''' <summary>
    ''' Detaches every item from the group before emptying the list. No data files are deleted.
    ''' </summary>
    Public Sub Clear()
        For Each Item As DataSet In Me.mList
            Item.Groupe = Nothing
        Next
        Me.mList.Clear()
        If Me.mGroupe IsNot Nothing AndAlso Me.mGroupe.DataBase IsNot Nothing Then Me.mGroupe.DataBase.Save()
    End Sub
    ''' <summary>
    ''' Returns the first set whose Description matches exactly, or Nothing when none does.
    ''' </summary>
    Public Function Find(ByVal Description As String) As DataSet
        For Each Item As DataSet In Me.mList
            If Item.Description = Description Then Return Item
        Next
        Return Nothing
    End Function
    Public Function Find(ByVal Description As String, ByVal DateCapture As DateTime) As DataSet
        For Each Item As DataSet In Me.mList
            If Item.Description = Description AndAlso Item.DateCapture = DateCapture Then Return Item
        Next
        Return Nothing
    End Function


    Public ReadOnly Property Count As Integer
        Get
            Return Me.mList.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DataSet) Implements System.Collections.Generic.IEnumerable(Of DataSet).GetEnumerator
        Return Me.mList.GetEnumerator
    End Function
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.mList.GetEnumerator
    End Function
End Class
