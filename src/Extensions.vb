' Sets ReadOnly on each column named by ColumnNames (true by default), then commits the table's
' pending row changes.
Imports InovarMais.Core.Extensions.Data

Public Module Extensions

    <System.Runtime.CompilerServices.Extension>
    Public Sub ColumnsAsReadOnly(ByRef dt As DataTable, Optional [readOnly] As Boolean = True)
        Dim colNames As List(Of String) = dt.ColumnNames
        For Each colName As String In colNames
            dt.Columns(colName).ReadOnly = [readOnly]
        Next
        ' This also resets every row's pending edits to Unchanged, clearing their change tracking.
        dt.AcceptChanges()
    End Sub


End Module
