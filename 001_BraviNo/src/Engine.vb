' Creates, opens, saves and deletes DataBase objects held in files or in SQL. Each factory builds
' a new DataBase, sets its FileName and calls one DataBase method. Most of them swallow any
' exception and return Nothing, so callers must test the result.
Imports System.IO
Imports CommonTools

Public Class Engine
    Public Sub New()


    End Sub
    ''' <summary>
    ''' Writes both an .xml and a .velraro file. If FileName contains ".xml" that case wins, and
    ''' Replace changes every occurrence. Any other name writes nothing. Any failure returns
    ''' Nothing.
    ''' </summary>
    Public Function NewDataBase(ByVal FileName As String) As DataBase
        Try
            Dim DB As New DataBase
            DB.FileName = FileName

            If FileName.Contains(".xml") Then
                DB.saveXml(FileName)
                DB.CreateFileVELRARO(FileName.Replace(".xml", ".velraro"))
            ElseIf FileName.Contains(".velraro") Then
                DB.CreateFileVELRARO(FileName)
                DB.saveXml(FileName.Replace(".velraro", ".xml"))
            End If

            Return DB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function Open(ByVal FileName As String) As DataBase
        Try
            Dim DB As New DataBase
            DB.FileName = FileName
            DB.Read()
            Return DB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike Open, no exception is caught here, so a failure in readFromSQL reaches the caller.
    ''' Only a Nothing name returns Nothing.
    ''' </summary>
    Public Function sql_OpenFromSQL(ByVal FileName As String) As DataBase
        Dim DB As New DataBase
        DB.FileName = FileName

        If FileName IsNot Nothing Then
            DB.readFromSQL(FileName)
        Else
            DB = Nothing
        End If

        Return DB

    End Function

    Public Function SaveXml(ByVal FileName As String) As DataBase
        Try
            Dim DB As New DataBase
            DB.FileName = FileName
            DB.saveXml(FileName)
            Return DB
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes every dataset file of every group, then the database file, then closes the database.
    ''' FileInfo.Delete does nothing for a file that is already gone. Any error is rethrown as a
    ''' plain Exception whose message carries the original message and stack trace.
    ''' </summary>
    Public Sub Delete(ByVal DataBase As DataBase)
        If DataBase IsNot Nothing Then
            Try

                For Each Group As Groupe In DataBase.Groups
                    For Each Item As DataSet In Group.DataSets
                        Dim datasetFile As New FileInfo(Item.FullFileName)
                        datasetFile.Delete()
                    Next
                Next
                Dim databaseFile As New FileInfo(DataBase.FileName)
                databaseFile.Delete()


                DataBase.Close()
                DataBase = Nothing

            Catch ex As Exception
                Throw New Exception(ex.Message & ex.StackTrace)
            End Try

        End If
    End Sub
End Class
