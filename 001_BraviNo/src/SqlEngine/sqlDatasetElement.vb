Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace Global.SqlEngine.Models.Base

    ''' <summary>
    ''' A record of a table of the SQL catalogue, reached through the FontoConnectionString setting.
    ''' </summary>
    Public MustInherit Class sqlRecord
        Public id As Integer = 0

        ''' <summary>The setting named by connectionName, FontoConnectionString when it is "".</summary>
        Protected Shared Function OpenConnection(ByVal connectionName As String) As MySqlConnection
            ' The setting's value is used as the MySQL connection string. The connection comes
            ' back already open, and the caller owns it and must dispose it, as every caller in
            ' this class does with Using.
            Dim cn As New MySqlConnection(ConfigurationManager.AppSettings(If(connectionName = "", "FontoConnectionString", connectionName)))
            cn.Open()
            Return cn
        End Function
    End Class

End Namespace

Namespace Global.SqlEngine.Models

    ''' <summary>
    ''' One dataset of the SQL catalogue, in table dataset_elements: its application (database
    ''' description), group, description, catalogue path, binary file, writing lock and dates.
    ''' </summary>
    Public Class sqlDatasetElement
        Inherits Base.sqlRecord

        ''' <summary>
        ''' The order of these names is load-bearing. save pairs each name with the value at the
        ''' same index of its values array, and ReadRecords reads them by ordinal from 1 on, after
        ''' id at 0. Adding or moving a column means changing all three places together.
        ''' </summary>
        Private Const Columns As String = "app_name,group_name,dataset_full_name,velraro_path,binary_path,writing,first_date,last_date,updated_on,created_on"

        Public app_name As String
        Public group_name As String
        Public dataset_full_name As String
        Public velraro_path As String
        Public binary_path As String
        Public writing As Boolean
        Public first_date As Date
        Public last_date As Date
        Public updated_on As Date
        Public created_on As Date

        ''' <summary>
        ''' The record of this dataset, or a new one saved with the given values when none exists.
        ''' </summary>
        Public Shared Function getOrCreate(ByVal app_name As String, ByVal group_name As String, ByVal dataset_full_name As String, ByVal velraro_path As String, ByVal binary_path As String, ByVal writing As Boolean, ByVal first_date As Date, ByVal last_date As Date, ByVal updated_on As Date, ByVal created_on As Date) As sqlDatasetElement
            ' Only the four text columns are matched, exactly, on the default connection. If a
            ' record is found, it is returned as stored, even when binary_path, writing or the
            ' dates passed in differ from it.
            Dim found As Object = (New sqlDatasetElement).GetRecordByAttributes(New String() {"app_name", "group_name", "dataset_full_name", "velraro_path"}, New String() {app_name, group_name, dataset_full_name, velraro_path}, "", True)
            If found IsNot Nothing Then Return CType(found, sqlDatasetElement)
            Dim el As New sqlDatasetElement With {.app_name = app_name, .group_name = group_name, .dataset_full_name = dataset_full_name, .velraro_path = velraro_path,
                .binary_path = binary_path, .writing = writing, .first_date = first_date, .last_date = last_date, .updated_on = updated_on, .created_on = created_on}
            ' The record is inserted on the default connection, and save sets its id from the
            ' generated key.
            el.save("")
            Return el
        End Function

        ''' <summary>Inserts the record, or updates it once it has an id.</summary>
        Public Sub save(ByVal connectionName As String)
            Using cn = OpenConnection(connectionName)
                Dim names() As String = Columns.Split(","c)
                Dim sql As String
                ' With id 0 the text is INSERT INTO dataset_elements (app_name,...,created_on)
                ' VALUES (@app_name,...,@created_on). Otherwise it is UPDATE dataset_elements SET
                ' app_name=@app_name,...,created_on=@created_on WHERE id=@id.
                If id = 0 Then
                    sql = "INSERT INTO dataset_elements (" & Columns & ") VALUES (@" & String.Join(",@", names) & ")"
                Else
                    sql = "UPDATE dataset_elements SET " & String.Join(",", names.Select(Function(n) n & "=@" & n)) & " WHERE id=@id"
                End If
                Using cmd As New MySqlCommand(sql, cn)
                    Dim values() As Object = {app_name, group_name, dataset_full_name, velraro_path, binary_path, writing, first_date, last_date, updated_on, created_on}
                    For i As Integer = 0 To names.Length - 1
                        cmd.Parameters.AddWithValue("@" & names(i), values(i))
                    Next
                    ' @id is added in both branches, but the INSERT text never refers to it.
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                    ' The record takes the generated key only after an insert, so a second save
                    ' updates the same row instead of adding another.
                    If id = 0 Then id = CInt(cmd.LastInsertedId)
                End Using
            End Using
        End Sub

        Public Sub delete(ByVal connectionName As String)
            ' Rows are matched by id alone. The object keeps its id after the row is gone, so a
            ' later save issues an UPDATE that matches no row.
            Using cn = OpenConnection(connectionName), cmd As New MySqlCommand("DELETE FROM dataset_elements WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The first record whose columns hold the values, or Nothing. exactMatch False compares
        ''' with LIKE.
        ''' </summary>
        Public Function GetRecordByAttributes(ByVal attributes() As String, ByVal values() As String, ByVal connectionName As String, ByVal exactMatch As Boolean) As Object
            Using cn = OpenConnection(connectionName), cmd As New MySqlCommand()
                cmd.Connection = cn
                Dim conditions As New List(Of String)
                For i As Integer = 0 To attributes.Length - 1
                    ' Parameters are numbered by position. For example, attributes
                    ' {"app_name","group_name"} give "app_name=@p0 AND group_name=@p1", or
                    ' "app_name LIKE @p0 AND group_name LIKE @p1" when exactMatch is False, where
                    ' % and _ in the values act as wildcards. Column names go into the text as
                    ' given; only the values are parameters.
                    conditions.Add(attributes(i) & If(exactMatch, "=@p", " LIKE @p") & i)
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                ' ORDER BY id LIMIT 1 means that when several rows match, the one with the lowest
                ' id is returned.
                cmd.CommandText = "SELECT id," & Columns & " FROM dataset_elements WHERE " & String.Join(" AND ", conditions) & " ORDER BY id LIMIT 1"
                Dim records = ReadRecords(cmd)
                ' The result is typed Object, so callers cast it to sqlDatasetElement, as
                ' getOrCreate does.
                Return If(records.Count = 0, Nothing, records.First.Value)
            End Using
        End Function

        ''' <summary>The records that the where clause selects, keyed by their id.</summary>
        Public Function GetSelectedRecords(ByVal whereClause As String, ByVal connectionName As String) As Dictionary(Of String, Object)
            ' whereClause goes into the SQL text unchanged and without parameters, so it must be a
            ' complete MySQL condition with its literals already quoted.
            Using cn = OpenConnection(connectionName), cmd As New MySqlCommand("SELECT id," & Columns & " FROM dataset_elements WHERE " & whereClause & " ORDER BY id", cn)
                Return ReadRecords(cmd)
            End Using
        End Function

        Private Shared Function ReadRecords(ByVal cmd As MySqlCommand) As Dictionary(Of String, Object)
            Dim records As New Dictionary(Of String, Object)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    ' Ordinals follow "SELECT id," & Columns: id is at 0, then the ten columns in
                    ' Columns order from 1 to 10. Only binary_path and the four dates are read
                    ' with a NULL check; a NULL in any other column makes its Get call throw.
                    Dim el As New sqlDatasetElement With {.id = r.GetInt32(0), .app_name = r.GetString(1), .group_name = r.GetString(2), .dataset_full_name = r.GetString(3), .velraro_path = r.GetString(4),
                        .binary_path = If(r.IsDBNull(5), Nothing, r.GetString(5)), .writing = r.GetBoolean(6),
                        .first_date = DateOf(r, 7), .last_date = DateOf(r, 8), .updated_on = DateOf(r, 9), .created_on = DateOf(r, 10)}
                    ' Keys are the id as text, for example "42". Ids come from the table's key, so
                    ' Add does not meet the same key twice.
                    records.Add(CStr(el.id), el)
                End While
            End Using
            Return records
        End Function

        Private Shared Function DateOf(ByVal r As MySqlDataReader, ByVal i As Integer) As Date
            ' A NULL date becomes Date.MinValue, so callers can test for that value to find a date
            ' that was never set.
            Return If(r.IsDBNull(i), Date.MinValue, r.GetDateTime(i))
        End Function
    End Class

End Namespace
