' Stand-in for the host's SubSonic 2 data layer: providers, table schemas, the query builder
' (DB.Select(...).From(...).Where(...)...), active records and their collections. The table classes
' (stubs/Dal) stay short on the generic bases here; their tables live in the SQLite databases of
' stubs/Data/SqliteHost.vb.
Imports System.Globalization
Imports System.Reflection

Namespace SubSonic

    Public Class DataProvider
        Public Property Name As String
        Public Property DefaultConnectionString As String
    End Class

    Public Class DataService
        Private Shared ReadOnly Known As New Dictionary(Of String, DataProvider)(StringComparer.OrdinalIgnoreCase)

        Public Shared ReadOnly Property Providers(name As String) As DataProvider
            Get
                SyncLock Known
                    Dim p As DataProvider = Nothing
                    ' An unknown provider name is created here with no connection string and kept
                    ' for later calls. SubSonic's provider collection instead gives Nothing for a
                    ' name that its configuration does not list.
                    If Not Known.TryGetValue(name, p) Then
                        p = New DataProvider With {.Name = name}
                        Known(name) = p
                    End If
                    Return p
                End SyncLock
            End Get
        End Property

        Public Shared Function GetInstance(name As String) As DataProvider
            Return Providers(name)
        End Function

        ''' <summary>The distinct connection strings that the providers point at.</summary>
        Public Shared Function ConnectionStrings() As List(Of String)
            SyncLock Known
                Return Known.Values.Select(Function(p) p.DefaultConnectionString).Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            End SyncLock
        End Function
    End Class

    Public Enum AggregateFunction
        Count
        Sum
        Avg
        Min
        Max
        GroupBy
    End Enum

    Public Enum Comparison
        Equals
        NotEquals
        [In]
        NotIn
        LessThan
        LessOrEquals
        GreaterThan
        GreaterOrEquals
        [Is]
        [IsNot]
        [Like]
    End Enum

    Public Class Aggregate
        Public ReadOnly Column As TableSchema.TableColumn
        Public ReadOnly [Alias] As String
        Public ReadOnly [Function] As AggregateFunction

        Public Sub New(column As TableSchema.TableColumn, [alias] As String, aggregateFunction As AggregateFunction)
            Me.Column = column
            Me.Alias = [alias]
            Me.Function = aggregateFunction
        End Sub
    End Class

    ''' <summary>Which provider holds the tables of each table-class namespace.</summary>
    Friend Module ProviderMap
        Public ReadOnly ByNamespace As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"InovarDal.DALIDENT", "SubSonicProviderIdentificacao"},
            {"InovarDal.DALENSINOBASICO", "SubSonicProviderEnsinoBasico"},
            {"InovarDal.DALMISI", "SubSonicProviderMISI"},
            {"InovarDal.DALEDUCACAOFORMACAOADULTOS", "SubSonicProviderEFA"},
            {"InovarProfissionalDAL.DAL", "SubSonicProviderProfissional"},
            {"InovarRecorrenteDAL.DAL", "SubSonicProviderInovarRecorrente"}}
    End Module

    Public Class TableSchema

        Public Class Table
            Public Property TableName As String
            Public Property Provider As String
            Public Property RecordType As Type
            Public ReadOnly Property Columns As New List(Of TableColumn)

            Public ReadOnly Property PrimaryKey As TableColumn
                Get
                    Return Columns.First(Function(c) c.IsPrimaryKey)
                End Get
            End Property

            Public Function GetColumn(name As String) As TableColumn
                Return Columns.FirstOrDefault(Function(c) String.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase))
            End Function

            Public ReadOnly Property ConnectionString As String
                Get
                    Return DataService.Providers(Provider).DefaultConnectionString
                End Get
            End Property

            Private Shared ReadOnly Cache As New Dictionary(Of Type, Table)

            ''' <summary>The schema of a table class: its name from the namespace's Tables class, its
            ''' columns from its Columns class and its properties.</summary>
            Public Shared Function ForType(t As Type) As Table
                SyncLock Cache
                    Dim result As Table = Nothing
                    If Cache.TryGetValue(t, result) Then Return result
                    result = New Table With {.RecordType = t, .TableName = t.Name, .Provider = ProviderMap.ByNamespace(t.Namespace)}
                    Dim names = t.Assembly.GetType(t.Namespace & ".Tables")
                    Dim nameField = names?.GetField(t.Name, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                    If nameField IsNot Nothing Then result.TableName = CStr(nameField.GetValue(Nothing))
                    Dim props = t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    Dim columnNames As New List(Of String)
                    Dim cols = t.GetNestedType("Columns")
                    If cols IsNot Nothing Then
                        columnNames.AddRange(cols.GetFields(BindingFlags.Public Or BindingFlags.Static).Select(Function(f) CStr(f.GetValue(Nothing))))
                    End If
                    columnNames.AddRange(props.Where(Function(p) p.CanWrite).Select(Function(p) p.Name))
                    For Each name In columnNames.Distinct(StringComparer.OrdinalIgnoreCase)
                        Dim prop = props.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                        result.Columns.Add(New TableColumn With {.Table = result, .ColumnName = name, .Property = prop,
                                           .DataType = If(prop IsNot Nothing, prop.PropertyType, TypeByName(name))})
                    Next
                    ' The key column is guessed from the name here: the first column starting with
                    ' "Pk_", or else the first column. SubSonic's generated table classes instead
                    ' mark their key column in the schema they declare.
                    Dim pk = If(result.Columns.FirstOrDefault(Function(c) c.ColumnName.StartsWith("Pk_", StringComparison.OrdinalIgnoreCase)), result.Columns.First())
                    pk.IsPrimaryKey = True
                    Cache(t) = result
                    Return result
                End SyncLock
            End Function

            ''' <summary>The type of a column that no property declares, from its name.</summary>
            Private Shared Function TypeByName(name As String) As Type
                If name.StartsWith("Pk_", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("Fk_", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("Id", StringComparison.OrdinalIgnoreCase) Then Return GetType(Integer)
                If name.StartsWith("Data", StringComparison.OrdinalIgnoreCase) Then Return GetType(Date)
                Return GetType(String)
            End Function

            ''' <summary>Every table class of the stand-in.</summary>
            Public Shared Function All() As IEnumerable(Of Table)
                Return GetType(Table).Assembly.GetTypes().
                    Where(Function(t) Not t.IsAbstract AndAlso Not t.IsGenericType AndAlso IsRecord(t) AndAlso ProviderMap.ByNamespace.ContainsKey(t.Namespace)).
                    Select(Function(t) ForType(t)).ToList()
            End Function

            Private Shared Function IsRecord(t As Type) As Boolean
                Dim b = t.BaseType
                While b IsNot Nothing
                    If b.IsGenericType AndAlso b.GetGenericTypeDefinition() Is GetType(ActiveRecord(Of )) Then Return True
                    b = b.BaseType
                End While
                Return False
            End Function
        End Class

        Public Class TableColumn
            Public Property Table As Table
            Public Property ColumnName As String
            Public Property DataType As Type
            Public Property IsPrimaryKey As Boolean
            Friend Property [Property] As PropertyInfo

            Public ReadOnly Property QualifiedName As String
                Get
                    Return "[" & Table.TableName & "].[" & ColumnName & "]"
                End Get
            End Property

            Public ReadOnly Property SqlType As String
                Get
                    Dim t = If(Nullable.GetUnderlyingType(DataType), DataType)
                    If IsPrimaryKey AndAlso t Is GetType(Integer) Then Return "INTEGER"
                    If t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) OrElse t.IsEnum Then Return "INT"
                    If t Is GetType(Long) Then Return "BIGINT"
                    If t Is GetType(Boolean) Then Return "BIT"
                    If t Is GetType(Date) Then Return "DATETIME"
                    If t Is GetType(Decimal) Then Return "DECIMAL"
                    If t Is GetType(Double) OrElse t Is GetType(Single) Then Return "FLOAT"
                    Return "NVARCHAR"
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return ColumnName
            End Function
        End Class

    End Class

    ''' <summary>The query builder: DB.Select(...).From(...).Join(...).Where(...).And(...)...</summary>
    Public Class SqlQuery
        Private ReadOnly selected As New List(Of String)
        Private ReadOnly aggregates As New List(Of Aggregate)
        Private distinctRows As Boolean
        Private ReadOnly tables As New List(Of TableSchema.Table)
        Private ReadOnly joins As New List(Of String)
        Private ReadOnly conditions As New List(Of String)
        Private ReadOnly values As New List(Of Object)
        Private ReadOnly orders As New List(Of String)
        Private pendingColumn As String
        Private pendingJoin As String = "AND"

        Public Sub New(columns As IEnumerable(Of String))
            For Each c In columns
                If c.TrimStart().StartsWith("DISTINCT ", StringComparison.OrdinalIgnoreCase) Then
                    distinctRows = True
                    c = c.TrimStart().Substring(9)
                End If
                selected.Add(c.Trim())
            Next
        End Sub

        Public Sub New(aggregates As IEnumerable(Of Aggregate))
            Me.aggregates.AddRange(aggregates)
        End Sub

        Public Function From(table As TableSchema.Table) As SqlQuery
            tables.Add(table)
            Return Me
        End Function

        Public Function From(Of T As ActiveRecord(Of T))() As SqlQuery
            Return From(ActiveRecord(Of T).Schema)
        End Function

        ''' <summary>Joins the table of the first column, on first = second.</summary>
        Public Function InnerJoin(joined As TableSchema.TableColumn, other As TableSchema.TableColumn) As SqlQuery
            Return Join("INNER JOIN", joined, other)
        End Function

        Public Function LeftOuterJoin(joined As TableSchema.TableColumn, other As TableSchema.TableColumn) As SqlQuery
            Return Join("LEFT OUTER JOIN", joined, other)
        End Function

        Private Function Join(kind As String, joined As TableSchema.TableColumn, other As TableSchema.TableColumn) As SqlQuery
            tables.Add(joined.Table)
            joins.Add(" " & kind & " [" & joined.Table.TableName & "] ON " & joined.QualifiedName & " = " & other.QualifiedName)
            Return Me
        End Function

        Public Function Where(column As String) As SqlQuery
            pendingColumn = Qualify(column)
            pendingJoin = "AND"
            Return Me
        End Function

        Public Function Where(column As TableSchema.TableColumn) As SqlQuery
            Return Where(column.ColumnName)
        End Function

        Public Function [And](column As String) As SqlQuery
            Return Where(column)
        End Function

        Public Function [And](column As TableSchema.TableColumn) As SqlQuery
            Return Where(column)
        End Function

        Public Function [Or](column As String) As SqlQuery
            Where(column)
            pendingJoin = "OR"
            Return Me
        End Function

        Private Function Condition(op As String, ParamArray args As Object()) As SqlQuery
            Dim text = pendingColumn & " " & op
            For i = 0 To args.Length - 1
                values.Add(args(i))
                text = text.Replace("{" & i & "}", "@w" & (values.Count - 1))
            Next
            If conditions.Count > 0 Then text = pendingJoin & " " & text
            conditions.Add(text)
            Return Me
        End Function

        Public Function IsEqualTo(value As Object) As SqlQuery
            Return Condition("= {0}", value)
        End Function

        Public Function IsNotEqualTo(value As Object) As SqlQuery
            Return Condition("<> {0}", value)
        End Function

        Public Function IsLessThan(value As Object) As SqlQuery
            Return Condition("< {0}", value)
        End Function

        Public Function IsLessThanOrEqualTo(value As Object) As SqlQuery
            Return Condition("<= {0}", value)
        End Function

        Public Function IsGreaterThan(value As Object) As SqlQuery
            Return Condition("> {0}", value)
        End Function

        Public Function IsGreaterThanOrEqualTo(value As Object) As SqlQuery
            Return Condition(">= {0}", value)
        End Function

        Public Function IsBetweenAnd(low As Object, high As Object) As SqlQuery
            Return Condition("BETWEEN {0} AND {1}", low, high)
        End Function

        Public Function IsNull() As SqlQuery
            Return Condition("IS NULL")
        End Function

        Public Function IsNotNull() As SqlQuery
            Return Condition("IS NOT NULL")
        End Function

        Public Function [Like](value As Object) As SqlQuery
            Return Condition("LIKE {0}", value)
        End Function

        Public Function [In](ParamArray items As Object()) As SqlQuery
            Return Condition("IN (" & List(items) & ")")
        End Function

        Public Function NotIn(ParamArray items As Object()) As SqlQuery
            Return Condition("NOT IN (" & List(items) & ")")
        End Function

        ''' <summary>The values of an IN list, literally: a list or array argument is spread.</summary>
        Private Shared Function List(items As Object()) As String
            Dim flat As New List(Of Object)
            For Each i In items
                If TypeOf i Is IEnumerable AndAlso TypeOf i IsNot String Then
                    flat.AddRange(CType(i, IEnumerable).Cast(Of Object)())
                Else
                    flat.Add(i)
                End If
            Next
            If flat.Count = 0 Then Return "NULL"
            Return String.Join(", ", flat.Select(Function(v) Literal(v)))
        End Function

        Public Function OrderAsc(ParamArray columns As String()) As SqlQuery
            orders.AddRange(columns.Select(Function(c) Qualify(c) & " ASC"))
            Return Me
        End Function

        Public Function OrderDesc(ParamArray columns As String()) As SqlQuery
            orders.AddRange(columns.Select(Function(c) Qualify(c) & " DESC"))
            Return Me
        End Function

        ''' <summary>A plain column name qualified by the first table of the query that has it.</summary>
        Private Function Qualify(column As String) As String
            If column.IndexOfAny({"("c, " "c, "."c, "*"c, "["c}) >= 0 Then Return column
            Dim owner = tables.FirstOrDefault(Function(t) t.GetColumn(column) IsNot Nothing)
            Return If(owner Is Nothing, column, owner.GetColumn(column).QualifiedName)
        End Function

        Private Function Render(inline As Boolean) As String
            Dim cols As New List(Of String)
            Dim groups As New List(Of String)
            For Each c In selected
                Dim q = Qualify(c)
                cols.Add(If(q = c, c, q & " AS [" & c & "]"))
            Next
            For Each a In aggregates
                If a.Function = AggregateFunction.GroupBy Then
                    cols.Add(a.Column.QualifiedName & " AS [" & a.Alias & "]")
                    groups.Add(a.Column.QualifiedName)
                Else
                    cols.Add(a.Function.ToString().ToUpperInvariant() & "(" & a.Column.QualifiedName & ") AS [" & a.Alias & "]")
                End If
            Next
            If cols.Count = 0 Then cols.Add("*")
            Dim sql = "SELECT " & If(distinctRows, "DISTINCT ", "") & String.Join(", ", cols) & " FROM [" & tables(0).TableName & "]" & String.Join("", joins)
            If conditions.Count > 0 Then sql &= " WHERE " & String.Join(" ", conditions)
            If groups.Count > 0 Then sql &= " GROUP BY " & String.Join(", ", groups)
            If orders.Count > 0 Then sql &= " ORDER BY " & String.Join(", ", orders)
            If inline Then
                For i = values.Count - 1 To 0 Step -1
                    sql = sql.Replace("@w" & i, Literal(values(i)))
                Next
            End If
            Return sql
        End Function

        Private Shared Function Literal(v As Object) As String
            v = HostStandIn.SqliteHost.ToSqlite(v)
            If v Is DBNull.Value Then Return "NULL"
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The SELECT text with the values written in; callers append to it.</summary>
        Public Function BuildSqlStatement() As String
            Return Render(True)
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim ds As New DataSet()
            ds.Tables.Add(ExecuteTable())
            Return ds
        End Function

        Friend Function ExecuteTable() As DataTable
            Return HostStandIn.SqliteHost.Query(tables(0).ConnectionString, Render(False),
                values.Select(Function(v, i) New KeyValuePair(Of String, Object)("@w" & i, v)))
        End Function

        Public Function ExecuteAsCollection(Of TList As {New, IRecordList})() As TList
            Dim list As New TList()
            list.LoadRows(ExecuteTable())
            Return list
        End Function
    End Class

    ''' <summary>Base of each namespace's DB class: DB.Select(...).</summary>
    Public Class DBQueries
        Public Shared Function [Select](ParamArray columns As String()) As SqlQuery
            Return New SqlQuery(columns)
        End Function

        Public Shared Function [Select](ParamArray aggregates As Aggregate()) As SqlQuery
            Return New SqlQuery(aggregates)
        End Function
    End Class

    Public Interface IRecordList
        Sub LoadRows(table As DataTable)
    End Interface

    ''' <summary>A record of one table: New X(), New X(key), New X(column, value), properties, Save.</summary>
    Public MustInherit Class ActiveRecord(Of T As ActiveRecord(Of T))
        Private ReadOnly row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property IsNew As Boolean = True
        Public Property IsLoaded As Boolean

        Public Shared ReadOnly Property Schema As TableSchema.Table
            Get
                Return TableSchema.Table.ForType(GetType(T))
            End Get
        End Property

        Protected Shared Function Col(name As String) As TableSchema.TableColumn
            Return Schema.GetColumn(name)
        End Function

        Protected Sub New()
        End Sub

        Protected Sub New(key As Object)
            LoadBy(Schema.PrimaryKey.ColumnName, key)
        End Sub

        Protected Sub New(column As String, value As Object)
            LoadBy(column, value)
        End Sub

        Private Sub LoadBy(column As String, value As Object)
            Dim q As New SqlQuery(New String() {})
            Dim dt = q.From(Schema).Where(column).IsEqualTo(value).ExecuteTable()
            If dt.Rows.Count > 0 Then Load(dt.Rows(0))
        End Sub

        ''' <summary>Fills the record from a row that holds its columns.</summary>
        Public Sub Load(source As DataRow)
            For Each c In Schema.Columns
                If Not source.Table.Columns.Contains(c.ColumnName) Then Continue For
                Dim v = source(c.ColumnName)
                row(c.ColumnName) = v
                If c.Property IsNot Nothing Then
                    Dim target = If(Nullable.GetUnderlyingType(c.Property.PropertyType), c.Property.PropertyType)
                    If v Is DBNull.Value Then
                        c.Property.SetValue(Me, If(c.Property.PropertyType.IsValueType AndAlso Nullable.GetUnderlyingType(c.Property.PropertyType) Is Nothing, Activator.CreateInstance(target), Nothing))
                    Else
                        c.Property.SetValue(Me, If(target.IsEnum, [Enum].ToObject(target, v), Convert.ChangeType(v, target, CultureInfo.InvariantCulture)))
                    End If
                End If
            Next
            IsNew = False
            IsLoaded = True
        End Sub

        ''' <summary>A column's value, also for columns without a property.</summary>
        Public Function GetColumnValue(column As String) As Object
            Dim c = Schema.GetColumn(column)
            If c?.Property IsNot Nothing Then Return c.Property.GetValue(Me)
            Dim v As Object = Nothing
            Return If(row.TryGetValue(column, v), v, Nothing)
        End Function

        Public Sub SetColumnValue(column As String, value As Object)
            Dim c = Schema.GetColumn(column)
            If c?.Property IsNot Nothing Then c.Property.SetValue(Me, value) Else row(column) = value
        End Sub

        ''' <summary>Inserts a new record (its key from the database) or updates a loaded one.</summary>
        Public Sub Save()
            Dim pk = Schema.PrimaryKey
            Dim cols = Schema.Columns.Where(Function(c) c.Property IsNot Nothing OrElse row.ContainsKey(c.ColumnName)).ToList()
            Dim values = cols.Select(Function(c, i) New KeyValuePair(Of String, Object)("@c" & i, GetColumnValue(c.ColumnName))).ToList()
            Dim sql As String
            If IsNew Then
                Dim keyValue = GetColumnValue(pk.ColumnName)
                Dim insertCols = cols.Where(Function(c) Not (c Is pk AndAlso (keyValue Is Nothing OrElse Convert.ToInt64(keyValue) = 0))).ToList()
                sql = "INSERT INTO [" & Schema.TableName & "] " & If(insertCols.Count = 0, "DEFAULT VALUES", "(" & String.Join(", ", insertCols.Select(Function(c) "[" & c.ColumnName & "]")) &
                      ") VALUES (" & String.Join(", ", insertCols.Select(Function(c) "@c" & cols.IndexOf(c))) & ")")
                Dim id = HostStandIn.SqliteHost.Execute(Schema.ConnectionString, sql, values)
                If insertCols.Count < cols.Count Then SetColumnValue(pk.ColumnName, If(pk.DataType Is GetType(Long), CObj(id), CObj(CInt(id))))
                IsNew = False
            Else
                sql = "UPDATE [" & Schema.TableName & "] SET " & String.Join(", ", cols.Select(Function(c, i) "[" & c.ColumnName & "] = @c" & i)) &
                      " WHERE [" & pk.ColumnName & "] = @c" & cols.IndexOf(pk)
                HostStandIn.SqliteHost.Execute(Schema.ConnectionString, sql, values)
            End If
        End Sub
    End Class

    ''' <summary>A collection of records: New XCollection().Where(...).Load().GetList().</summary>
    Public MustInherit Class ActiveList(Of T As {ActiveRecord(Of T), New}, TList As ActiveList(Of T, TList))
        Inherits List(Of T)
        Implements IRecordList

        Private ReadOnly query As New SqlQuery(New String() {})

        Protected Sub New()
            query.From(ActiveRecord(Of T).Schema)
        End Sub

        Public Function Where(column As String, value As Object) As TList
            query.Where(column).IsEqualTo(value)
            Return CType(Me, TList)
        End Function

        Public Function Where(column As String, comparison As Comparison, value As Object) As TList
            query.Where(column)
            Select Case comparison
                Case Comparison.In : query.In(value)
                Case Comparison.NotIn : query.NotIn(value)
                Case Comparison.NotEquals : query.IsNotEqualTo(value)
                Case Comparison.LessThan : query.IsLessThan(value)
                Case Comparison.LessOrEquals : query.IsLessThanOrEqualTo(value)
                Case Comparison.GreaterThan : query.IsGreaterThan(value)
                Case Comparison.GreaterOrEquals : query.IsGreaterThanOrEqualTo(value)
                Case Comparison.Like : query.Like(value)
                Case Comparison.[Is] : query.IsNull()
                Case Comparison.[IsNot] : query.IsNotNull()
                Case Else : query.IsEqualTo(value)
            End Select
            Return CType(Me, TList)
        End Function

        Public Function OrderByAsc(column As String) As TList
            query.OrderAsc(column)
            Return CType(Me, TList)
        End Function

        Public Function Load() As TList
            LoadRows(query.ExecuteTable())
            Return CType(Me, TList)
        End Function

        Public Sub LoadRows(table As DataTable) Implements IRecordList.LoadRows
            For Each r As DataRow In table.Rows
                Dim item As New T()
                item.Load(r)
                Add(item)
            Next
        End Sub

        Public Function GetList() As List(Of T)
            Return New List(Of T)(Me)
        End Function
    End Class

End Namespace
