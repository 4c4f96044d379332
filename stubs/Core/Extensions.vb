' Stand-in for the host's InovarMais.Core extension methods: the modules of the namespace
' InovarMais.Core.Extensions itself (Dates, String) and the value conversion that all the
' stand-in extension modules share.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices

Namespace InovarMais.Core.Extensions

    ''' <summary>Date helpers. Callers use them as extensions, qualified (Dates.X) or unqualified.</summary>
    Public Module Dates

        ''' <summary>The date as zero-padded "dd/MM/yyyy" text, e.g. 5 March 2008 gives "05/03/2008"
        ''' and 1 January 1900 gives "01/01/1900". The time of day is dropped. The code reads this
        ''' text back with CDate under the Portuguese (day-first) culture.</summary>
        <Extension()>
        Public Function To_ddmmyyyy_ZeroPadded(value As Date) As String
            Return value.ToString("dd'/'MM'/'yyyy", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The same for a nullable date; a date without value gives "".</summary>
        <Extension()>
        Public Function To_ddmmyyyy_ZeroPadded(value As Date?) As String
            If Not value.HasValue Then Return ""
            Return To_ddmmyyyy_ZeroPadded(value.Value)
        End Function

        ''' <summary>True when value lies between the two bounds, both bounds included
        ''' (first &lt;= value &lt;= last). The time of day takes part in the comparison.</summary>
        <Extension()>
        Public Function IsBetween(Of T As IComparable(Of T))(value As T, first As T, last As T) As Boolean
            Return value.CompareTo(first) >= 0 AndAlso value.CompareTo(last) <= 0
        End Function

    End Module

    ''' <summary>String helpers (imported by callers as InovarMais.Core.Extensions.String).</summary>
    Public Module [String]

        ''' <summary>True when the whole text is a 32-bit integer (optional sign, surrounding blanks
        ''' allowed), so that CInt of it succeeds. Nothing and "" are not integers.</summary>
        <Extension()>
        Public Function IsInteger(value As System.String) As Boolean
            Dim result As Integer
            Return value IsNot Nothing AndAlso Integer.TryParse(value, NumberStyles.Integer, CultureInfo.CurrentCulture, result)
        End Function

    End Module

    ''' <summary>Conversion shared by the stand-in extension modules (not part of the host's API).</summary>
    Friend Module ValueConversion

        ''' <summary>True when the value is Nothing or DBNull.</summary>
        Public Function IsNullValue(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        ''' <summary>Converts value to T with Visual Basic's conversion rules (as CType would at run
        ''' time). Returns False, leaving result untouched, when value is Nothing/DBNull or cannot be
        ''' converted.</summary>
        Public Function TryConvert(Of T)(value As Object, ByRef result As T) As Boolean
            If IsNullValue(value) Then Return False
            If TypeOf value Is T Then
                result = DirectCast(value, T)
                Return True
            End If
            Dim converted As Object = Nothing
            If Not TryConvert(value, converted, GetType(T)) Then Return False
            result = DirectCast(converted, T)
            Return True
        End Function

        ''' <summary>The same for a target type known only at run time.</summary>
        Public Function TryConvert(value As Object, ByRef result As Object, target As Type) As Boolean
            If IsNullValue(value) Then Return False
            Dim underlying As Type = If(Nullable.GetUnderlyingType(target), target)
            If underlying.IsInstanceOfType(value) Then
                result = value
                Return True
            End If
            Try
                If underlying.IsEnum Then
                    If TypeOf value Is System.String Then
                        Dim text = CStr(value).Trim()
                        If text = "" Then Return False
                        Dim number As Long
                        If Long.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, number) Then
                            result = [Enum].ToObject(underlying, number)
                        Else
                            result = [Enum].Parse(underlying, text, True)
                        End If
                    Else
                        result = [Enum].ToObject(underlying, Conversions.ChangeType(value, [Enum].GetUnderlyingType(underlying)))
                    End If
                ElseIf underlying Is GetType(System.String) Then
                    result = Conversions.ToString(value)
                Else
                    If TypeOf value Is System.String AndAlso CStr(value).Trim() = "" Then Return False
                    result = Conversions.ChangeType(value, underlying)
                End If
                Return True
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse
                                       TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return False
            End Try
        End Function

        ''' <summary>The default that the one-argument Try forms use: "" for String, else Nothing.</summary>
        Public Function EmptyOf(Of T)() As T
            If GetType(T) Is GetType(System.String) Then Return DirectCast(CObj(""), T)
            Return Nothing
        End Function

        ''' <summary>The value of a column of a data row or of a record object: DataRow and
        ''' DataRowView by column name; other objects through their GetColumnValue(column) method
        ''' (active records) or else a public property of that name (case and underscores ignored).
        ''' Throws ArgumentException when the item has no such column.</summary>
        Public Function ColumnValue(item As Object, column As System.String) As Object
            If item Is Nothing Then Return Nothing
            Dim row = TryCast(item, DataRow)
            If row IsNot Nothing Then
                If Not row.Table.Columns.Contains(column) Then Throw New ArgumentException($"The table has no column '{column}'.", NameOf(column))
                Return row(column)
            End If
            Dim view = TryCast(item, DataRowView)
            If view IsNot Nothing Then Return ColumnValue(view.Row, column)

            Dim type = item.GetType()
            Dim getter = type.GetMethod("GetColumnValue", BindingFlags.Public Or BindingFlags.Instance, Nothing, {GetType(System.String)}, Nothing)
            If getter IsNot Nothing AndAlso Not getter.IsGenericMethodDefinition Then Return getter.Invoke(item, {column})

            Dim wanted = column.Replace("_", "")
            For Each p In type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If p.GetIndexParameters().Length = 0 AndAlso p.CanRead AndAlso
                   System.String.Equals(p.Name.Replace("_", ""), wanted, StringComparison.OrdinalIgnoreCase) Then
                    Return p.GetValue(item)
                End If
            Next
            Throw New ArgumentException($"{type.Name} has no column '{column}'.", NameOf(column))
        End Function

    End Module

End Namespace
