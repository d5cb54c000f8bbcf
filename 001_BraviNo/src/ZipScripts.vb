' Batch conversions of dataset files on disk: zipping loose .xbin files, moving datasets into
' per-group folders, compressing or decompressing every dataset of a database, and rewriting
' datasets with a constant time step. The three whole-database file conversions open the database
' through an Engine, walk every group and dataset, write the new file, point FileName at it,
' update the SQL record when isSqlVelraroMode is set, delete the old file and save the database.
' In these three, datasets already in the target form, or whose file is missing, are skipped, so a
' conversion can be run again over the same database.
Imports System.IO
Imports CommonTools

Public Module ZipScripts

    ''' <summary>
    ''' Zips each .xbin file in the folder, subfolders excluded, into a .zip of the same name beside
    ''' it and leaves the .xbin in place.
    ''' </summary>
    Public Sub CompressAllXbinFilesInFolder(directoryFullPath As String)

        If Not Directory.Exists(directoryFullPath) Then Throw (New Exception(String.Format("Directory does not exist : '{0}'", directoryFullPath)))

        Dim filesList() As String = Directory.GetFiles(directoryFullPath, "*.xbin")

        For Each fileName As String In filesList

            Dim outputFileName As String = fileName.Replace(".xbin", ".zip")
            CompressFilesToZip(New String() {fileName}, outputFileName)

        Next

    End Sub


    ''' <summary>
    ''' Convert velraro to new file System
    ''' </summary>
    Public Sub ConvertFullVelraroToNewFileSystem(velraroFileFullPath As String)
        Dim E As New Engine

        Dim myDB = E.Open(velraroFileFullPath)

        For Each myGrp In myDB.Groups
            For Each myDs In myGrp.DataSets
                ' Datasets already moved (.newFS) or unpacked (.single) are left alone, so a
                ' second run converts only the rest.
                If myDs.FileName.Contains(".newFS") Or myDs.FileName.Contains(".single") Then Continue For


                Dim TempDescription As String = myDs.Description

                Dim oldFI As FileInfo
                oldFI = New FileInfo(myDs.FullFileName)
                If Not oldFI.Exists Then
                    ' A dataset whose file is missing is closed and keeps its old FileName.
                    myDs.Close()
                    Continue For
                End If

                ' The new file goes into a subfolder named after the group, beside the old file.
                Dim newfolder As String = Path.Combine(oldFI.Directory.FullName, myGrp.Name)
                If Not Directory.Exists(newfolder) Then Directory.CreateDirectory(newfolder)

                Dim newFileName As String = myDs.ReplaceDatasetCharacters(TempDescription) & ".newFS"
                Dim newFullFileName As String = Path.Combine(newfolder, newFileName)

                ' The old file is deleted only after the copy succeeds.
                FileCopy(myDs.FullFileName, newFullFileName)
                oldFI.Delete()

                'updater Sql line
                myDs.FileName = newFileName

                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then myDs.sql_insertOrUpdateInfo(False)

                ' Saving after every dataset keeps the database in step with the files already
                ' moved if a later dataset fails.
                myDB.Save()


            Next
        Next


    End Sub

    ''' <summary>
    ''' Convert all .xbin files to compressed .zip files for full VELRARO
    ''' </summary>
    Public Sub CompressFullVelraro(velraroFileFullPath As String)
        Dim E As New Engine

        Dim myDB = E.Open(velraroFileFullPath)

        For Each myGrp In myDB.Groups
            For Each myDs In myGrp.DataSets
                Dim TempDescription As String = myDs.Description

                ' A .zip name whose file exists is already done; a .zip name whose file is missing
                ' drops through to the next check and is closed and skipped.
                If myDs.FileName.Contains(".zip") Then
                    Dim existingFile As New FileInfo(myDs.FullFileName(False))
                    If existingFile.Exists Then Continue For
                End If

                Dim oldFI As FileInfo
                oldFI = New FileInfo(myDs.FullFileName(False))
                If Not oldFI.Exists Then
                    myDs.Close()
                    Continue For
                End If

                Dim newfolder As String = oldFI.Directory.FullName
                If Not Directory.Exists(newfolder) Then Directory.CreateDirectory(newfolder)

                ' The zip goes in the same folder under the cleaned description, and the old file
                ' is deleted only after the zip is written and the SQL record updated.
                Dim newFileName As String = myDs.ReplaceDatasetCharacters(TempDescription) & ".zip"
                Dim newFullFileName As String = Path.Combine(newfolder, newFileName)

                ' GetStreamFromVelraroCompressedFile expects exactly one .xbin entry, which this
                ' fixed name provides.
                CompressRenamedFileToZip(oldFI.FullName, "velraro_binary_file.xbin", newFullFileName)

                'updater Sql line
                myDs.FileName = newFileName

                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then myDs.sql_insertOrUpdateInfo(False)
                oldFI.Delete()

            Next
            ' Saved once per group, after all of that group's datasets.
            myDB.Save()
        Next

    End Sub

    ''' <summary>
    ''' Writes each .zip dataset's content to cleaned description plus ".single" in the same
    ''' folder, then deletes the .zip.
    ''' </summary>
    Public Sub DeCompressFullVelraro(velraroFileFullPath As String)
        Dim E As New Engine

        Dim myDB = E.Open(velraroFileFullPath)

        For Each myGrp In myDB.Groups
            For Each myDs In myGrp.DataSets
                Dim TempDescription As String = myDs.Description

                ' An existing non-zip file is skipped here, and a missing one is closed and
                ' skipped below, so only existing .zip files are unpacked.
                If Not myDs.FileName.Contains(".zip") Then
                    Dim existingFile As New FileInfo(myDs.FullFileName(False))
                    If existingFile.Exists Then Continue For
                End If

                Dim oldFI As FileInfo
                oldFI = New FileInfo(myDs.FullFileName(False))
                If Not oldFI.Exists Then
                    myDs.Close()
                    Continue For
                End If


                Dim newfolder As String = oldFI.Directory.FullName
                If Not Directory.Exists(newfolder) Then Directory.CreateDirectory(newfolder)

                Dim newFileName As String = myDs.ReplaceDatasetCharacters(TempDescription) & ".single"

                Dim newFullFileName As String = Path.Combine(newfolder, newFileName)
                Using output As New FileStream(newFullFileName, FileMode.Create)
                    ' The .single file receives the raw bytes of the archive's single .xbin entry.
                    ZipController.GetStreamFromVelraroCompressedFile(oldFI.FullName, myDs).CopyTo(output)
                End Using

                'updater Sql line
                myDs.FileName = newFileName
                If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then myDs.sql_insertOrUpdateInfo(False)
                oldFI.Delete()

            Next
            myDB.Save()
        Next

    End Sub

    ''' <summary>
    ''' Save Dataset as ConstantTimeStep Files (both zip and single)
    ''' </summary>
    Public Sub ConvertDatasetToConstantTimeStep(dataset As DataSet, Optional TimeStep As Integer = 3600)
        ' A missing file ends the call before anything is read, saved or closed; otherwise the
        ' dataset is loaded while ConstantTimeStep is False and written by Update after it is set
        ' to True, then the database is saved and the dataset closed.
        Dim TempDescription As String = dataset.Description

        Dim oldFI As FileInfo
        oldFI = New FileInfo(dataset.FullFileName(False))
        Dim Folder As String = oldFI.Directory.FullName

        If Not oldFI.Exists Then
            Exit Sub
        End If

        ' Only the first matching suffix is handled, in the order .zip, .single, .newFS; any other
        ' name goes straight to the SQL update and save.
        If dataset.FileName.Contains(".zip") Then

            dataset.Timestep = TimeStep
            dataset.ConstantTimeStep = False

            dataset.Read(False, dataset.FullFileName(False))

            ' The new name follows the same cleaned-description rule as the compress routine.
            Dim newFileName As String = dataset.ReplaceDatasetCharacters(TempDescription) & ".zip"
            Dim newFullFileName As String = Path.Combine(Folder, newFileName)
            dataset.ConstantTimeStep = True

            dataset.Update(True)

            dataset.FileName = newFileName


        ElseIf dataset.FileName.Contains(".single") Then

            dataset.ConstantTimeStep = False

            dataset.Timestep = TimeStep
            'Reread filename 
            dataset.Read(False, dataset.FullFileName(False))

            dataset.ConstantTimeStep = True
            dataset.Update(True)


        ElseIf dataset.FileName.Contains(".newFS") Then
            dataset.ConstantTimeStep = False

            dataset.Timestep = TimeStep
            'Reread filename 
            dataset.Read(False, dataset.FullFileName(False))


            ' The rename runs while FileName still holds the .newFS name, so FullFileName points
            ' at the file on disk; FileName takes the .single name before Update runs.
            Rename(dataset.FullFileName(False), dataset.FullFileName(False).Replace("newFS", "single"))

            Dim newFileName As String = dataset.ReplaceDatasetCharacters(TempDescription) & ".single"
            dataset.FileName = newFileName

            dataset.ConstantTimeStep = True
            dataset.Update(True)
        End If


        'updater Sql line

        If GlobalVariables.ExecutionVariables.isSqlVelraroMode Then dataset.sql_insertOrUpdateInfo(False)
        dataset.Groupe.DataBase.Save()
        dataset.Close()

    End Sub


    ''' <summary>
    ''' Save all full database 
    ''' </summary>
    Public Sub ConvertFullVelraroToConstantTimeStep(database As DataBase)
        For Each myGrp In database.Groups
            For Each myDs In myGrp.DataSets

                'trying to open otherwise it's incompatible
                Try
                    ' Reading Stations forces the dataset to load; any error marks it as
                    ' incompatible, and it is skipped without being updated or closed.
                    Dim loadedStations = myDs.Stations
                Catch ex As Exception
                    Continue For
                End Try


                Dim oldFI As FileInfo
                oldFI = New FileInfo(myDs.FullFileName(False))
                ' Whether the file exists or not, the dataset is updated and closed; the database
                ' is saved once after all groups.
                If Not oldFI.Exists Then
                    myDs.Update(True)
                    myDs.Close()
                    Continue For
                End If

                myDs.Update(True)
                myDs.Close()

            Next
        Next

        database.Save()

    End Sub


    ''' <summary>
    ''' Replaces the text after the last dot with xbin: "a.b.zip" gives "a.b.xbin", and a name with
    ''' no dot becomes just "xbin".
    ''' </summary>
    Private Function ChangeFileExtension(inputFileName As String) As String
        Dim splittedName As String() = inputFileName.Split(".")
        splittedName(splittedName.Length - 1) = "xbin"
        Return String.Join(".", splittedName)
    End Function

End Module
