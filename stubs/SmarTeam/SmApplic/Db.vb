' Part of the SmarTeam stand-in: its link to the database (PostgreSQL 15 with orafce, through Npgsql).
' Every statement runs on its own (autocommit) on a connection of Npgsql's pool, so a failed statement
' undoes only itself, as the callers expect, and a session holds no connection between statements. Result headers come back upper case and are found without regard to case.
' A statement's Oracle forms that PostgreSQL lacks are rewritten on the way (OracleSql).
Imports System.Globalization
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Friend Class SmDb
        Private ReadOnly ConnectionString As String
        Private ReadOnly ColumnCache As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
            Open().Close()
        End Sub

        Private Function Open() As NpgsqlConnection
            Dim conn As New NpgsqlConnection(ConnectionString)
            conn.Open()
            Return conn
        End Function

        Private Function Command(ByVal conn As NpgsqlConnection, ByVal sql As String, ByVal args() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(OracleSql.ToPostgres(sql), conn)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(args(i) Is Nothing, DBNull.Value, args(i)))
            Next
            Return cmd
        End Function

        ''' <summary>Runs a statement; values for @p0, @p1 ... follow it.</summary>
        Friend Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using conn = Open(), cmd = Command(conn, sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As SmRecordList
            Dim result As New SmRecordList
            Fill(result, sql, args)
            Return result
        End Function

        ''' <summary>Replaces the list's headers and rows with the statement's result.</summary>
        Friend Sub Fill(ByVal list As ISmRecordList, ByVal sql As String, ByVal args() As Object, Optional ByVal maxRows As Integer = -1)
            Using conn = Open(), cmd = Command(conn, sql, args), reader = cmd.ExecuteReader()
                list.HeaderSet = New SmHeaders
                list.Rows.Clear()
                list.Dirty.Clear()
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim t As Type = reader.GetFieldType(i)
                    Dim kind As SmDataTypesEnum = SmDataTypesEnum.dtString
                    If t Is GetType(Date) Then
                        kind = SmDataTypesEnum.dtDate
                    ElseIf t IsNot GetType(String) AndAlso t.IsPrimitive OrElse t Is GetType(Decimal) Then
                        kind = SmDataTypesEnum.dtNumeric
                    End If
                    ' Every header gets the fixed Size -1 in this stub, so callers cannot read a
                    ' column's width from it.
                    list.HeaderSet.List.Add(New SmHeader With {.Name = reader.GetName(i).ToUpperInvariant(), .Size = -1, .DataType = kind})
                Next
                While reader.Read() AndAlso (maxRows < 0 OrElse list.Rows.Count < maxRows)
                    Dim row As New List(Of Object)
                    For i As Integer = 0 To reader.FieldCount - 1
                        Try
                            row.Add(reader.GetValue(i))
                        Catch ex As OverflowException
                            row.Add(reader.GetDouble(i))
                        End Try
                    Next
                    list.Rows.Add(row)
                End While
            End Using
        End Sub

        Friend Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Using conn = Open(), cmd = Command(conn, sql, args)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The table's columns (upper case name to PostgreSQL data type); empty for an unknown table.</summary>
        Friend Function Columns(ByVal table As String) As Dictionary(Of String, String)
            Dim cols As Dictionary(Of String, String) = Nothing
            SyncLock ColumnCache
                If ColumnCache.TryGetValue(table, cols) Then Return cols
            End SyncLock
            cols = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim list = Query("select column_name, data_type from information_schema.columns" &
                             " where table_name = lower(@p0) and table_schema = any (current_schemas(false)) order by ordinal_position", table)
            For i As Integer = 0 To list.RecordCount - 1
                cols(CStr(list.Value("COLUMN_NAME", i)).ToUpperInvariant()) = CStr(list.Value("DATA_TYPE", i))
            Next
            SyncLock ColumnCache
                ColumnCache(table) = cols
            End SyncLock
            Return cols
        End Function

        ''' <summary>Converts a value that the code set into the column's type (empty to NULL).</summary>
        Friend Shared Function ToColumn(ByVal v As Object, ByVal dataType As String) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            Select Case dataType
                Case "integer", "smallint", "bigint", "numeric", "double precision", "real"
                    Dim d As Double
                    If TypeOf v Is String Then
                        If CStr(v).Trim() = "" Then Return DBNull.Value
                        If Not Double.TryParse(CStr(v), NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                            d = Double.Parse(CStr(v), NumberStyles.Any, CultureInfo.InvariantCulture)
                        End If
                    ElseIf TypeOf v Is Date Then
                        d = CDate(v).ToOADate()
                    ElseIf TypeOf v Is Boolean Then
                        d = If(CBool(v), 1, 0)
                    Else
                        d = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    End If
                    Select Case dataType
                        Case "integer" : Return CInt(Math.Round(d))
                        Case "smallint" : Return CShort(Math.Round(d))
                        Case "bigint" : Return CLng(Math.Round(d))
                        Case "numeric" : Return CDec(d)
                        Case Else : Return d
                    End Select
                Case "timestamp without time zone", "timestamp with time zone", "date"
                    Dim o = ISmRecordList.ToDate(v)
                    If TypeOf o Is Date AndAlso dataType = "date" Then Return CDate(o).Date
                    Return o
                Case "boolean"
                    If TypeOf v Is String Then
                        If CStr(v) = "" Then Return DBNull.Value
                        Dim n As Double
                        If Double.TryParse(CStr(v), n) Then Return n <> 0
                    End If
                    Return CBool(v)
                Case "character varying", "text", "character"
                    If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
                    Return CStr(v)
                Case Else
                    Return v
            End Select
        End Function
    End Class

End Namespace
