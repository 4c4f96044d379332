' Stand-in for the host's InovarMais.Core extension methods on ADO.NET data
' (namespace InovarMais.Core.Extensions.Data: modules DataRows and DataTables).
Imports System.Runtime.CompilerServices

Namespace InovarMais.Core.Extensions.Data

    ''' <summary>Reading a column of a DataRow without caring whether it is there or null.</summary>
    Public Module DataRows

        ''' <summary>The column's value converted to the type of defaultValue (Visual Basic
        ''' conversion rules, so "12" gives 12 and 1 gives True). Gives defaultValue when the row
        ''' is Nothing, the table has no such column, the value is DBNull, or it can't be converted.
        ''' Example: row.Try("Fk_Ano", 0) is the year id, or 0 when the column is null.</summary>
        <Extension()>
        Public Function [Try](Of T)(row As DataRow, column As String, defaultValue As T) As T
            Dim result As T = defaultValue
            If TryConvert(RawValue(row, column), result) Then Return result
            Return defaultValue
        End Function

        ''' <summary>As Try(column, default) with the default "" for String and Nothing (0, False,
        ''' #1/1/0001#) for other types.</summary>
        <Extension()>
        Public Function [Try](Of T)(row As DataRow, column As String) As T
            Return [Try](row, column, EmptyOf(Of T)())
        End Function

        ''' <summary>The column's value as text, "" when the row or column is missing or the value
        ''' is DBNull.</summary>
        <Extension()>
        Public Function [Try](row As DataRow, column As String) As String
            Return [Try](Of String)(row, column, "")
        End Function

        ''' <summary>The raw value, or Nothing when the row/column is missing or the row's value
        ''' can't be read (deleted or detached row).</summary>
        Friend Function RawValue(row As DataRow, column As String) As Object
            If row Is Nothing OrElse column Is Nothing OrElse row.Table Is Nothing Then Return Nothing
            If Not row.Table.Columns.Contains(column) Then Return Nothing
            If row.RowState = DataRowState.Deleted OrElse row.RowState = DataRowState.Detached Then Return Nothing
            Return row(column)
        End Function

    End Module

    ''' <summary>Column-wise helpers on DataTables and sets of rows.</summary>
    Public Module DataTables

        ''' <summary>The names of the table's columns, in column order.</summary>
        <Extension()>
        Public Function ColumnNames(table As DataTable) As List(Of String)
            Dim names As New List(Of String)
            If table Is Nothing Then Return names
            For Each c As DataColumn In table.Columns
                names.Add(c.ColumnName)
            Next
            Return names
        End Function

        ''' <summary>The distinct values of an integer (id) column, in order of first appearance.
        ''' Null values and values that are not integers are left out; a table that is Nothing gives
        ''' an empty list. Throws ArgumentException when the table has no such column.</summary>
        <Extension()>
        Public Function Distinct(table As DataTable, column As String) As List(Of Integer)
            Return Distinct(Of Integer)(table, column)
        End Function

        ''' <summary>The distinct values of the table's first column (a one-column id query).</summary>
        <Extension()>
        Public Function Distinct(table As DataTable) As List(Of Integer)
            Return Distinct(Of Integer)(table, table.Columns(0).ColumnName)
        End Function

        ''' <summary>The distinct values of a column converted to T, in order of first appearance,
        ''' leaving out nulls and values that can't be converted.</summary>
        <Extension()>
        Public Function Distinct(Of T)(table As DataTable, column As String) As List(Of T)
            If table Is Nothing Then Return New List(Of T)
            RequireColumn(table, column)
            Return DistinctOf(Of T)(table.Rows.Cast(Of DataRow)(), column)
        End Function

        ''' <summary>The distinct integer values of a column over a set of rows (e.g. the result
        ''' of DataTable.Select), in order of first appearance, leaving out nulls. Rows that are
        ''' Nothing or lack the column are skipped.</summary>
        <Extension()>
        Public Function Distinct(rows As IEnumerable(Of DataRow), column As String) As List(Of Integer)
            Return Distinct(Of Integer)(rows, column)
        End Function

        ''' <summary>The same, converted to T.</summary>
        <Extension()>
        Public Function Distinct(Of T)(rows As IEnumerable(Of DataRow), column As String) As List(Of T)
            If rows Is Nothing Then Return New List(Of T)
            Return DistinctOf(Of T)(rows, column)
        End Function

        ''' <summary>A dictionary from the values of keyColumn to the values of valueColumn, both
        ''' converted with Visual Basic's rules. Rows whose key is null are skipped; a null value
        ''' gives Nothing (0 for numbers). A repeated key throws ArgumentException, as
        ''' Dictionary.Add does. Throws ArgumentException when a column is missing.</summary>
        <Extension()>
        Public Function ToDictionary(Of TKey, TValue)(table As DataTable, keyColumn As String, valueColumn As String) As Dictionary(Of TKey, TValue)
            Dim result As New Dictionary(Of TKey, TValue)
            If table Is Nothing Then Return result
            RequireColumn(table, keyColumn)
            RequireColumn(table, valueColumn)
            For Each row As DataRow In table.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim rawKey = row(keyColumn)
                If IsNullValue(rawKey) Then Continue For
                Dim key As TKey
                If Not TryConvert(rawKey, key) Then
                    Throw New InvalidCastException($"The value '{rawKey}' of column '{keyColumn}' can't be converted to {GetType(TKey).Name}.")
                End If
                Dim value As TValue = Nothing
                Dim rawValue = row(valueColumn)
                If Not IsNullValue(rawValue) AndAlso Not TryConvert(rawValue, value) Then
                    Throw New InvalidCastException($"The value '{rawValue}' of column '{valueColumn}' can't be converted to {GetType(TValue).Name}.")
                End If
                result.Add(key, value)
            Next
            Return result
        End Function

        ''' <summary>Replaces every DBNull in the table by the empty value of its column's type:
        ''' "" for text, 0 for numbers, False for Boolean. Columns of other types (dates, Guid,
        ''' binary, Object) keep their nulls. Read-only columns are filled too and stay read-only,
        ''' and rows that had no pending changes still have none afterwards.</summary>
        <Extension()>
        Public Sub UnNullify(table As DataTable)
            If table Is Nothing Then Return
            Dim targets As New List(Of KeyValuePair(Of DataColumn, Object))
            For Each c As DataColumn In table.Columns
                If c.Expression <> "" Then Continue For
                Dim empty = EmptyValue(c.DataType)
                If empty IsNot Nothing Then targets.Add(New KeyValuePair(Of DataColumn, Object)(c, empty))
            Next
            If targets.Count = 0 Then Return

            Dim wasReadOnly = targets.Select(Function(t) t.Key.ReadOnly).ToList()
            Dim enforce = table.DataSet IsNot Nothing AndAlso table.DataSet.EnforceConstraints
            Try
                For Each t In targets
                    t.Key.ReadOnly = False
                Next
                For Each row As DataRow In table.Rows
                    If row.RowState = DataRowState.Deleted Then Continue For
                    Dim unchanged = row.RowState = DataRowState.Unchanged
                    Dim changed = False
                    For Each t In targets
                        If row.IsNull(t.Key) Then
                            row(t.Key) = t.Value
                            changed = True
                        End If
                    Next
                    If changed AndAlso unchanged Then row.AcceptChanges()
                Next
            Finally
                For i = 0 To targets.Count - 1
                    targets(i).Key.ReadOnly = wasReadOnly(i)
                Next
            End Try
        End Sub

        Private Function EmptyValue(type As Type) As Object
            Select Case System.Type.GetTypeCode(type)
                Case TypeCode.String : Return ""
                Case TypeCode.Char : Return " "c
                Case TypeCode.Boolean : Return False
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return Convert.ChangeType(0, type)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Sub RequireColumn(table As DataTable, column As String)
            If column Is Nothing OrElse Not table.Columns.Contains(column) Then
                Throw New ArgumentException($"The table {table.TableName} has no column '{column}'.", NameOf(column))
            End If
        End Sub

        Private Function DistinctOf(Of T)(rows As IEnumerable(Of DataRow), column As String) As List(Of T)
            Dim seen As New HashSet(Of T)
            Dim result As New List(Of T)
            For Each row In rows
                Dim value As T
                If TryConvert(DataRows.RawValue(row, column), value) AndAlso seen.Add(value) Then result.Add(value)
            Next
            Return result
        End Function

    End Module

End Namespace
