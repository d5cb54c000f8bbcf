Imports System
Imports System.Configuration
Imports MySql.Data.MySqlClient

''' <summary>
''' Each public function reads the FontoConnectionString app setting and opens its own MySQL
''' connection from it, so no connection is kept between calls.
''' </summary>
Public Module SqlUtils

    ''' <summary>
    ''' Looks up the SID of the app with the given name and returns it only when exactly one row
    ''' matches.
    ''' </summary>
    Public Function getAppSid(ByVal appName As String) As String
        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()

        ' Create a SQL command:
        Dim selectSQL As String = "select SID from apps where name=@appName"
        Dim cmdMySQL As New MySqlCommand(selectSQL, cnMySQL)
        ' A Nothing name is bound as an empty string, so the parameter always carries a value.
        cmdMySQL.Parameters.AddWithValue("@appName", If(appName, ""))

        ' Execute command and read QueryString value:
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()

        Dim app_sid_list As List(Of String) = New List(Of String)
        While drMySQL.Read()
            ' The column value arrives as an Object and is converted to String implicitly when
            ' added to the list.
            app_sid_list.Add(drMySQL("SID"))
        End While

        ' Close DataReader and Connection:
        drMySQL.Close()
        drMySQL = Nothing
        cnMySQL.Close()
        cnMySQL = Nothing

        ' Zero matches and several matches both give Nothing. For example, two apps sharing the
        ' name give Count = 2 and return Nothing, just as an unknown name does.
        If (app_sid_list.Count = 1) Then
            Return app_sid_list(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Each array must hold at least four entries: app SID, pilot name, variable name and value.
    ''' The result is always True, and any failure comes out as an exception from Open or
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Function insertPilotVariables(ByVal values As List(Of String())) As Boolean
        ' Cette fonction lit la connexion à la base de données à partir du fichier Web.config

        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim insertSQL As String = "INSERT INTO rs_pilot_variables (app_SID,pilot_name,var_name,var_value) VALUES (@appSid,@pilotName,@varName,@varValue)"

        For index = 0 To values.Count - 1
            Dim vals As String()

            ' Rows with no value are skipped. Entries 1 and 2 must not be Nothing, since
            ' truncateToColumnLength reads their Length.
            If (values(index)(3) Is Nothing) Then
                Continue For
            End If

            ' The app SID is passed as given. The other three fields are cut to the 511-character
            ' limit of truncateToColumnLength.
            vals = New String() {values(index)(0), truncateToColumnLength(values(index)(1)), truncateToColumnLength(values(index)(2)), truncateToColumnLength(values(index)(3))}

            ' A separate connection is opened and closed for each row, and no transaction spans
            ' the loop. Rows inserted before a failing one therefore stay in the table.
            Dim cnMySQL As MySqlConnection = createConnection(connectString)
            cnMySQL.Open()
            Dim cmdMySQL As New MySqlCommand(insertSQL, cnMySQL)
            cmdMySQL.Parameters.AddWithValue("@appSid", vals(0))
            cmdMySQL.Parameters.AddWithValue("@pilotName", vals(1))
            cmdMySQL.Parameters.AddWithValue("@varName", vals(2))
            cmdMySQL.Parameters.AddWithValue("@varValue", vals(3))
            cmdMySQL.ExecuteNonQuery()
            cnMySQL.Close()
            cnMySQL.Dispose()

        Next

        Return True
    End Function


    ''' <summary>
    ''' Returns every value stored for the app name and pilot, grouped by variable name. When
    ''' nothing matches, the dictionary is empty.
    ''' </summary>
    Public Function readAllPilotVariables(ByVal appName As String, ByVal pilotName As String) As Dictionary(Of String, List(Of String))

        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()

        ' Create a SQL command:
        Dim selectSQL As String = "select * from rs_pilot_variables rpv join apps a ON rpv.app_SID=a.SID WHERE a.name = @appName and pilot_name=@pilotName"
        Dim cmdMySQL As New MySqlCommand(selectSQL, cnMySQL)
        cmdMySQL.Parameters.AddWithValue("@appName", If(appName, ""))
        cmdMySQL.Parameters.AddWithValue("@pilotName", If(pilotName, ""))

        ' Execute command and read QueryString value:
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()

        Dim pilot_variables_dic As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        While drMySQL.Read()
            Dim varName As String = drMySQL("var_name")
            Dim varValue As String = drMySQL("var_value")

            ' A variable name can occur on several rows, and all its values are kept in read
            ' order. For example, rows (speed,"10"), (speed,"12") and (mode,"auto") give speed →
            ' ["10","12"] and mode → ["auto"].
            If (pilot_variables_dic.ContainsKey(varName) = False) Then
                pilot_variables_dic.Add(varName, New List(Of String))
            End If
            pilot_variables_dic(varName).Add(varValue)
        End While

        ' Close DataReader and Connection:
        drMySQL.Close()
        drMySQL = Nothing
        cnMySQL.Close()
        cnMySQL = Nothing

        Return pilot_variables_dic
    End Function


    ''' <summary>
    ''' Maps each time to its value for one execution and station. The rows arrive sorted by time
    ''' because of the ORDER BY.
    ''' </summary>
    Public Function readRegulationValues(ByVal execution_SID As Integer, ByVal station As String) As Dictionary(Of Date, Single)
        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()
        ' The integer execution_SID is written into the statement as text, while the station goes
        ' through a parameter; a Nothing station becomes an empty string.
        Dim selectSQL As String = "select * from regulation_values where execution_SID=" & execution_SID & " and station=@station order by time"
        Dim cmdMySQL As New MySqlCommand(selectSQL, cnMySQL)
        cmdMySQL.Parameters.AddWithValue("@station", If(station, ""))
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()

        Dim regulations_dic As Dictionary(Of Date, Single) = New Dictionary(Of Date, Single)
        While drMySQL.Read()
            Dim regulationTime As Date = drMySQL("time")
            Dim mValue As Single = drMySQL("value")
            ' Dictionary.Add throws ArgumentException if two rows of the same station share a
            ' time.
            regulations_dic.Add(regulationTime, mValue)
        End While
        drMySQL.Close()
        drMySQL = Nothing
        cnMySQL.Close()
        cnMySQL = Nothing
        Return regulations_dic
    End Function


    ''' <summary>
    ''' Lists each station that has regulation rows for the execution once, as GROUP BY collapses
    ''' repeated names. It returns an empty list when there are none.
    ''' </summary>
    Public Function readRegulationStations(ByVal execution_SID As Integer) As List(Of String)
        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()
        Dim selectSQL As String = "SELECT station FROM regulation_values WHERE execution_SID=" & execution_SID & " GROUP BY station"
        Dim cmdMySQL As New MySqlCommand(selectSQL, cnMySQL)
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()

        Dim station_list As List(Of String) = New List(Of String)
        While drMySQL.Read()
            ' The only selected column is read by position 0.
            Dim station As String = drMySQL(0)
            station_list.Add(station)
        End While
        drMySQL.Close()
        drMySQL = Nothing
        cnMySQL.Close()
        cnMySQL = Nothing
        Return station_list
    End Function


    ''' <summary>
    ''' Removes every regulation row of the execution. The DELETE runs through ExecuteReader and
    ''' finishes when the reader is closed. The result is True whether zero or many rows were
    ''' removed.
    ''' </summary>
    Public Function deleteRegulations(ByVal execution_SID As Integer) As Boolean
        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")
        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()
        Dim deleteSQL As String = "DELETE FROM regulation_values WHERE execution_SID=" & execution_SID & ""
        Dim cmdMySQL As New MySqlCommand(deleteSQL, cnMySQL)
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()
        drMySQL.Close()
        cnMySQL.Close()
        Return True
    End Function

    ''' <summary>
    ''' Runs a statement on a connection the caller has already opened. Closing the reader ends the
    ''' command, but the connection stays open for the caller to close.
    ''' </summary>
    Private Sub executeSQLCommand(ByRef Connection As MySqlConnection, ByVal RequeteSQL As String)
        Dim cmdMySQL As New MySqlCommand(RequeteSQL, Connection)
        ' Execute command and read QueryString value:
        Dim drMySQL As MySqlDataReader = cmdMySQL.ExecuteReader()
        drMySQL.Close()
    End Sub

    ''' <summary>
    ''' Keeps strings within 511 characters. A 600-character input becomes its first 508 characters
    ''' plus "...", which is 511 in all, while a 511-character input is returned unchanged.
    ''' </summary>
    Private Function truncateToColumnLength(ByVal input As String) As String
        Dim max_length = 512 - 1
        Dim Input_max_length = max_length - 3
        If (input.Length > max_length) Then
            input = input.Substring(0, Input_max_length) + "..."
        End If
        Return input
    End Function


    ''' <summary>
    ''' The connection is only configured here, and callers must call Open themselves.
    ''' </summary>
    Private Function createConnection(ByVal connectString As String) As MySqlConnection
        Dim Connection = New MySqlConnection()
        Connection.ConnectionString = connectString

        Return Connection
    End Function


    ''' <summary>
    ''' Headers and values are joined with commas and placed in the statement exactly as given, so
    ''' string values must already carry their SQL quotes. For example, table t with headers
    ''' {"a","b"} and vals {"1","'x'"} gives INSERT INTO t (a,b) VALUES (1,'x').
    ''' </summary>
    Public Function insertToTable(ByVal tableName As String, ByVal headers As String(), ByVal vals As String(), Optional ByRef errMsg As String = Nothing) As Boolean
        ' Cette fonction lit la connexion à la base de données à partir du fichier Web.config
        Dim connectString = ConfigurationManager.AppSettings("FontoConnectionString")

        Dim cnMySQL As MySqlConnection = createConnection(connectString)
        cnMySQL.Open()

        ' The length check runs after Open, so the connection is closed before the exception is
        ' thrown.
        If (headers.Length <> vals.Length) Then
            cnMySQL.Close()
            Throw New Exception("Error in length")
        End If
        Dim requete_SQL As String = "INSERT INTO " & tableName & " (" & String.Join(",", headers) & ") VALUES (" & String.Join(",", vals) & ")"

        executeSQLCommand(cnMySQL, requete_SQL)

        cnMySQL.Close()
        cnMySQL.Dispose()
        Return True
    End Function


    ''' <summary>
    ''' Builds an UPDATE on the caller's connection and leaves that connection open. For example,
    ''' table t with a=1 and where id=5, k='x' gives UPDATE t SET a=1 WHERE id=5 AND k='x';
    ''' </summary>
    Private Function updateToTable(ByRef Connection As MySqlConnection, ByVal tableName As String, ByVal updateHeaders As String(), ByVal updateValues As String(), ByVal whereHeaders As String(), ByVal whereValues As String(), Optional ByRef errMsg As String = Nothing) As Boolean
        ' Only the update arrays are checked here. Mismatched where arrays are handled by
        ' createVectorWithEquals.
        If updateHeaders.Length <> updateValues.Length Then
            Throw New Exception("Error in length")
        End If

        Dim updateVector() As String = createVectorWithEquals(updateHeaders, updateValues)
        Dim whereVector() As String = createVectorWithEquals(whereHeaders, whereValues)
        Dim requete_SQL As String = "UPDATE " & tableName & " SET " & String.Join(",", updateVector) & " WHERE " & String.Join(" AND ", whereVector) & ";"

        executeSQLCommand(Connection, requete_SQL)

        Return True
    End Function


    ''' <summary>
    ''' Pairs headers and values by index into "header=value" strings, and the result has as many
    ''' entries as headers. Extra values are ignored, while fewer values than headers raise
    ''' IndexOutOfRangeException. An empty headers array gives an empty result.
    ''' </summary>
    Private Function createVectorWithEquals(ByVal headers As String(), ByVal values As String()) As String()
        Dim returnedVector(headers.Length - 1) As String
        For i = 0 To headers.Length - 1
            returnedVector(i) = headers(i) & "=" & values(i)
        Next
        Return returnedVector
    End Function


End Module
