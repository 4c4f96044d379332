' Stand-in for the host's SQL Server databases: each database is a SQLite file. This file opens
' them (giving a database the schema of its table classes when it lacks it), runs the host's
' T-SQL text on SQLite and returns typed DataTables, as SQL Server would.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace HostStandIn

    Public Module SqliteHost

        Private ReadOnly Connections As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The SubSonic provider that holds each host database.</summary>
        Public Function ProviderOf(bd As InovarMais.Core.Shared.BdItem) As String
            Select Case bd
                Case InovarMais.Core.Shared.BdItem.Identificacao : Return "SubSonicProviderIdentificacao"
                Case InovarMais.Core.Shared.BdItem.EnsinoProfissional : Return "SubSonicProviderProfissional"
                Case InovarMais.Core.Shared.BdItem.InovarRecorrente : Return "SubSonicProviderInovarRecorrente"
                Case InovarMais.Core.Shared.BdItem.EducacaoFormacaoAdultos : Return "SubSonicProviderEFA"
                Case InovarMais.Core.Shared.BdItem.MISI : Return "SubSonicProviderMISI"
                Case Else : Return "SubSonicProviderEnsinoBasico"
            End Select
        End Function

        ''' <summary>Runs a query and returns its rows with typed columns.</summary>
        Public Function Query(connectionString As String, sqlText As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object))) As DataTable
            Using cmd = Command(connectionString, sqlText, parameters)
                Using reader = cmd.ExecuteReader()
                    Return ToTable(reader)
                End Using
            End Using
        End Function

        ''' <summary>Runs a statement; returns the rowid of the last row inserted.</summary>
        Public Function Execute(connectionString As String, sqlText As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object))) As Long
            Using cmd = Command(connectionString, sqlText, parameters)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT last_insert_rowid()"
                cmd.Parameters.Clear()
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Function

        Private Function Command(connectionString As String, sqlText As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object))) As SqliteCommand
            If String.IsNullOrWhiteSpace(connectionString) Then Throw New InvalidOperationException("The database's connection string is not set.")
            Dim conn = Connection(connectionString)
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = QualifyJoinColumns(conn, Rewrite(sqlText))
            For Each p In parameters
                Dim name = If(p.Key.StartsWith("@"), p.Key, "@" & p.Key)
                cmd.Parameters.AddWithValue(name, ToSqlite(p.Value))
            Next
            Return cmd
        End Function

        ''' <summary>A value as SQLite keeps it: dates as text that sorts, booleans as 0 and 1.</summary>
        Public Function ToSqlite(value As Object) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is [Enum] Then Return Convert.ToInt64(value)
            Return value
        End Function

        Private Function Connection(connectionString As String) As SqliteConnection
            Dim conn As SqliteConnection = Nothing
            If Connections.TryGetValue(connectionString, conn) Then Return conn
            Dim file = New SqliteConnectionStringBuilder(connectionString).DataSource
            Dim isNew = Not IO.File.Exists(file)
            conn = New SqliteConnection(connectionString)
            conn.Open()
            RegisterFunctions(conn)
            Using cmd = conn.CreateCommand()
                ' Result columns are named as the SQL text writes them, as SQL Server names them.
                cmd.CommandText = "PRAGMA short_column_names = 0"
                cmd.ExecuteNonQuery()
            End Using
            CreateSchema(conn, connectionString)
            Connections(connectionString) = conn
            ' A new database is filled from the SQL scripts beside it: <name>.sql, then <name>.*.sql.
            Dim name = IO.Path.GetFileNameWithoutExtension(file)
            Dim folder = IO.Path.GetDirectoryName(file)
            Dim scripts = If(isNew, IO.Directory.GetFiles(folder, name & ".sql").Concat(IO.Directory.GetFiles(folder, name & ".*.sql").OrderBy(Function(f) f, StringComparer.Ordinal)), {})
            For Each script In scripts
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = IO.File.ReadAllText(script)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' The other databases are attached, so that a table of another database is still found
            ' where the host's SQL text reaches it; a table of this database comes first.
            Dim n = 0
            For Each other In SubSonic.DataService.ConnectionStrings().Where(Function(c) Not String.Equals(c, connectionString, StringComparison.OrdinalIgnoreCase))
                Connection(other)
                Using cmd = conn.CreateCommand()
                    n += 1
                    cmd.CommandText = "ATTACH DATABASE @file AS other" & n
                    cmd.Parameters.AddWithValue("@file", New SqliteConnectionStringBuilder(other).DataSource)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Return conn
        End Function

        ''' <summary>Creates the tables of the table classes whose provider points at this database.</summary>
        Private Sub CreateSchema(conn As SqliteConnection, connectionString As String)
            For Each table In SubSonic.TableSchema.Table.All()
                If Not String.Equals(SubSonic.DataService.Providers(table.Provider).DefaultConnectionString, connectionString, StringComparison.OrdinalIgnoreCase) Then Continue For
                Using cmd = conn.CreateCommand()
                    cmd.CommandText = "CREATE TABLE IF NOT EXISTS [" & table.TableName & "] (" &
                        String.Join(", ", table.Columns.Select(Function(c) "[" & c.ColumnName & "] " & c.SqlType & If(c.IsPrimaryKey, " PRIMARY KEY", ""))) & ")"
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub

        Private Sub RegisterFunctions(conn As SqliteConnection)
            conn.CreateFunction("LEN", Function(s As String) If(s Is Nothing, CType(Nothing, Integer?), s.TrimEnd(" "c).Length))
            conn.CreateFunction("ISNUMERIC", Function(s As Object) If(s IsNot Nothing AndAlso Double.TryParse(Convert.ToString(s, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, Nothing), 1, 0))
            conn.CreateFunction("TSQL_CONVERT", Function(type As String, value As Object) ConvertTo(type, value, 0))
            conn.CreateFunction("TSQL_CONVERT", Function(type As String, value As Object, style As Integer) ConvertTo(type, value, style))
        End Sub

        ''' <summary>T-SQL CONVERT: to a date (style 103 dd/MM/yyyy, 105 dd-MM-yyyy) or to text.</summary>
        Private Function ConvertTo(type As String, value As Object, style As Integer) As Object
            If value Is Nothing Then Return Nothing
            Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
            If type.ToUpperInvariant().Contains("DATE") Then
                ' A value that is already a date (kept as ISO text here) converts whatever the style,
                ' as SQL Server ignores the style for a datetime source.
                Dim formats = If(style = 105, {"dd-MM-yyyy", "d-M-yyyy"}, If(style = 103, {"dd/MM/yyyy", "d/M/yyyy"}, {})).Concat({"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd"}).ToArray()
                Dim d As Date
                If Date.TryParseExact(text.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    ' DATE drops the time of day; DATETIME keeps it.
                    Return ToSqlite(If(type.Trim().ToUpperInvariant() = "DATE", d.Date, d))
                End If
                Return Nothing
            End If
            Return text
        End Function

        ''' <summary>What SQLite can't parse of the host's T-SQL, rewritten as narrowly as the text needs.</summary>
        Public Function Rewrite(sqlText As String) As String
            Dim s = Regex.Replace(sqlText, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bCONVERT\s*\(\s*(\w+(\s*\(\s*\d+\s*\))?)\s*,", "TSQL_CONVERT('$1',", RegexOptions.IgnoreCase)
            ' string + string, where the text builds a key from CAST(... AS VARCHAR) and literals
            s = Regex.Replace(s, "(\bAS\s+N?VARCHAR(\s*\(\s*\d+\s*\))?\s*\))\s*\+", "$1 ||", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "('[^']*')\s*\+\s*(CAST\s*\()", "$1 || $2", RegexOptions.IgnoreCase)
            Return s
        End Function

        Private ReadOnly JoinedTable As New Regex("\b(FROM|JOIN)\s+\[?(\w+)\]?(?:\s+(?:AS\s+)?(?!(?:ON|JOIN|WHERE|INNER|LEFT|RIGHT|OUTER|CROSS|FULL|GROUP|ORDER|HAVING|UNION)\b)(\w+))?(\s+ON\s)?", RegexOptions.IgnoreCase)
        Private ReadOnly ClauseEnd As New Regex("\b(INNER|LEFT|RIGHT|FULL|CROSS|JOIN|WHERE|GROUP|ORDER|HAVING|UNION)\b|\)", RegexOptions.IgnoreCase)
        Private ReadOnly BareName As New Regex("(?<![\w.\[@])\[?([A-Za-z_]\w*)\]?(?![\w.(])")

        ''' <summary>SQL Server resolves a bare column of a JOIN's ON clause among the tables joined so
        ''' far, SQLite among all the tables of the FROM: such a column is qualified with the one table
        ''' joined so far that has it.</summary>
        Private Function QualifyJoinColumns(conn As SqliteConnection, sqlText As String) As String
            Dim soFar As New List(Of (Name As String, Columns As HashSet(Of String)))
            Dim edits As New List(Of (Start As Integer, Length As Integer, Text As String))
            For Each m As Match In JoinedTable.Matches(sqlText)
                If m.Groups(1).Value.Equals("FROM", StringComparison.OrdinalIgnoreCase) Then soFar.Clear()
                soFar.Add((If(m.Groups(3).Success, m.Groups(3).Value, m.Groups(2).Value), ColumnsOf(conn, m.Groups(2).Value)))
                If Not m.Groups(4).Success Then Continue For
                Dim start = m.Index + m.Length
                Dim clauseStop = ClauseEnd.Match(sqlText, start)
                Dim length = If(clauseStop.Success, clauseStop.Index, sqlText.Length) - start
                Dim tables = soFar.ToList()
                Dim qualified = BareName.Replace(sqlText.Substring(start, length),
                    Function(n)
                        Dim owners = tables.Where(Function(t) t.Columns.Contains(n.Groups(1).Value)).ToList()
                        Return If(owners.Count = 1, "[" & owners(0).Name & "].[" & n.Groups(1).Value & "]", n.Value)
                    End Function)
                edits.Add((start, length, qualified))
            Next
            For Each e In edits.OrderByDescending(Function(x) x.Start)
                sqlText = sqlText.Remove(e.Start, e.Length).Insert(e.Start, e.Text)
            Next
            Return sqlText
        End Function

        Private Function ColumnsOf(conn As SqliteConnection, table As String) As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "SELECT name FROM pragma_table_info(@t)"
                cmd.Parameters.AddWithValue("@t", table)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        result.Add(r.GetString(0))
                    End While
                End Using
            End Using
            Return result
        End Function

        Private ReadOnly IsoDate As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d+)?)?$")

        ''' <summary>The rows of a reader, each column typed from its declared type, else from its values.</summary>
        Private Function ToTable(reader As SqliteDataReader) As DataTable
            Dim rows As New List(Of Object())
            Dim declared(reader.FieldCount - 1) As String
            For i = 0 To reader.FieldCount - 1
                declared(i) = DeclaredType(reader, i)
            Next
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                If rows.Count = 0 Then
                    For i = 0 To reader.FieldCount - 1
                        If declared(i) = "" Then declared(i) = DeclaredType(reader, i)
                    Next
                End If
                rows.Add(values)
            End While
            Dim table As New DataTable()
            For i = 0 To reader.FieldCount - 1
                ' A column written with its table (T.Col, [T].[Col]) is named by its column alone.
                Dim name = Regex.Replace(reader.GetName(i), "^(?:\[?\w+\]?\.)+\[?(\w+)\]?$|^\[(\w+)\]$", "$1$2")
                Dim unique = name
                Dim k = 0
                While table.Columns.Contains(unique)
                    k += 1
                    unique = name & k
                End While
                Dim index = i
                table.Columns.Add(unique, ColumnType(declared(i), rows.Select(Function(r) r(index))))
            Next
            For Each values In rows
                Dim row = table.NewRow()
                For i = 0 To values.Length - 1
                    row(i) = FromSqlite(values(i), table.Columns(i).DataType)
                Next
                table.Rows.Add(row)
            Next
            table.AcceptChanges()
            Return table
        End Function

        Private Function DeclaredType(reader As SqliteDataReader, i As Integer) As String
            Try
                Return reader.GetDataTypeName(i).ToUpperInvariant()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function ColumnType(declared As String, values As IEnumerable(Of Object)) As Type
            If declared Is Nothing Then declared = ""
            If declared.Contains("BIGINT") Then Return GetType(Long)
            If declared = "INTEGER" OrElse declared.Contains("INT") Then Return GetType(Integer)
            If declared.Contains("BIT") OrElse declared.Contains("BOOL") Then Return GetType(Boolean)
            If declared.Contains("DATE") OrElse declared.Contains("TIME") Then Return GetType(Date)
            If declared.Contains("CHAR") OrElse declared.Contains("CLOB") Then Return GetType(String)
            If declared.Contains("DEC") OrElse declared.Contains("NUMERIC") OrElse declared.Contains("MONEY") Then Return GetType(Decimal)
            If declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then Return GetType(Double)
            ' No declared type (an expression): from the values.
            Dim present = values.Where(Function(v) v IsNot Nothing AndAlso v IsNot DBNull.Value).ToList()
            ' An empty result gives no values: text, as most of the files' expressions are (literals such
            ' as 'A' Tipo, concatenations), so that it merges with a filled result of the same query.
            If present.Count = 0 Then Return If(declared = "REAL", GetType(Double), GetType(String))
            If present.All(Function(v) TypeOf v Is Long) Then
                Return If(present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), GetType(Integer), GetType(Long))
            End If
            If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return GetType(Double)
            If present.All(Function(v) TypeOf v Is String AndAlso IsoDate.IsMatch(CStr(v))) Then Return GetType(Date)
            If present.All(Function(v) TypeOf v Is Byte()) Then Return GetType(Byte())
            Return GetType(String)
        End Function

        Private Function FromSqlite(value As Object, type As Type) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            Try
                If type Is GetType(Date) Then
                    If TypeOf value Is String Then
                        Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
                    End If
                    Return DBNull.Value
                End If
                If type Is GetType(Boolean) Then
                    If TypeOf value Is String Then Return CStr(value) = "1" OrElse String.Equals(CStr(value), "true", StringComparison.OrdinalIgnoreCase)
                    Return Convert.ToInt64(value, CultureInfo.InvariantCulture) <> 0
                End If
                If type Is GetType(Object) Then Return value
                Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return DBNull.Value
            End Try
        End Function

    End Module

End Namespace
