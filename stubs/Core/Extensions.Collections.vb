' Stand-in for the host's InovarMais.Core extension methods on collections
' (namespace InovarMais.Core.Extensions.Collections: modules Lists and Dictionaries).
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices

Namespace InovarMais.Core.Extensions.Collections

    ''' <summary>Helpers on values and sequences. Callers use them as extensions, qualified
    ''' (Lists.IsIn(...)) or unqualified (IsIn(x, 1, 2)).</summary>
    Public Module Lists

        ''' <summary>True when value equals one of the given values: x.IsIn(1, 2, 3), x.IsIn({1, 2}),
        ''' s.IsIn("a", "b"), and unqualified IsIn(x, 1, 2) / IsIn(x, {1, 2}). The extensions take
        ''' value types and strings only, so that an unqualified call inside a class is not taken as
        ''' Me.IsIn(...) and reaches the plain functions below. Values compare as Visual Basic's = would
        ''' (1 = "1"); Nothing matches only Nothing.</summary>
        <Extension()>
        Public Function IsIn(Of T As Structure)(value As T, ParamArray values As T()) As Boolean
            Return IsIn(CObj(value), CType(values, IEnumerable))
        End Function

        <Extension()>
        Public Function IsIn(Of T As Structure)(value As T, values As IEnumerable(Of T)) As Boolean
            Return IsIn(CObj(value), CType(values, IEnumerable))
        End Function

        <Extension()>
        Public Function IsIn(Of T As Structure)(value As T?, ParamArray values As T()) As Boolean
            Return IsIn(If(value.HasValue, CObj(value.Value), Nothing), CType(values, IEnumerable))
        End Function

        <Extension()>
        Public Function IsIn(value As System.String, ParamArray values As System.String()) As Boolean
            Return IsIn(CObj(value), CType(values, IEnumerable))
        End Function

        <Extension()>
        Public Function IsIn(value As System.String, values As IEnumerable) As Boolean
            Return IsIn(CObj(value), values)
        End Function

        Public Function IsIn(value As Object, ParamArray values As Object()) As Boolean
            Return IsIn(value, CType(values, IEnumerable))
        End Function

        Public Function IsIn(value As Object, values As IEnumerable) As Boolean
            If values Is Nothing Then Return False
            For Each candidate In values
                If IsNullValue(value) OrElse IsNullValue(candidate) Then
                    If IsNullValue(value) AndAlso IsNullValue(candidate) Then Return True
                    Continue For
                End If
                If Object.Equals(value, candidate) Then Return True
                Try
                    If Operators.ConditionalCompareObjectEqual(value, candidate, False) Then Return True
                Catch ex As InvalidCastException
                End Try
            Next
            Return False
        End Function

        ''' <summary>The items joined with "," and no spaces, ready for an SQL "IN (...)" list:
        ''' {1, 2, 3} gives "1,2,3"; an empty sequence (or Nothing) gives "". Items are written
        ''' with the invariant culture; Nothing items give empty entries.</summary>
        <Extension()>
        Public Function ToCsv(Of T)(values As IEnumerable(Of T)) As String
            If values Is Nothing Then Return ""
            Return String.Join(",", values.Select(Function(v) ItemText(v)))
        End Function

        ''' <summary>The distinct integer values of one column over a list of records (active
        ''' records of the data layer, whose column is read with GetColumnValue or the property of
        ''' that name) or of data rows, in order of first appearance, leaving out nulls.
        ''' Example: Lists.Distinct(registos, "NumeroDeProcesso").</summary>
        <Extension()>
        Public Function Distinct(Of T)(items As IEnumerable(Of T), column As String) As List(Of Integer)
            Dim result As New List(Of Integer)
            If items Is Nothing Then Return result
            Dim seen As New HashSet(Of Integer)
            For Each item In items
                If item Is Nothing Then Continue For
                Dim value As Integer
                If TryConvert(ColumnValue(item, column), value) AndAlso seen.Add(value) Then result.Add(value)
            Next
            Return result
        End Function

        Private Function ItemText(Of T)(value As T) As String
            If value Is Nothing Then Return ""
            Dim formattable = TryCast(value, IFormattable)
            If formattable IsNot Nothing Then Return formattable.ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return value.ToString()
        End Function

    End Module

    ''' <summary>Dictionary lookups with a fallback.</summary>
    Public Module Dictionaries

        ''' <summary>The value stored under key, or defaultValue when the dictionary is Nothing,
        ''' the key is Nothing or the key is absent. Example: faltas.Try(idLinha, 0).</summary>
        <Extension()>
        Public Function [Try](Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, defaultValue As TValue) As TValue
            If dictionary Is Nothing OrElse key Is Nothing Then Return defaultValue
            Dim value As TValue = Nothing
            If dictionary.TryGetValue(key, value) Then Return value
            Return defaultValue
        End Function

        ''' <summary>The same lookup with the key and value types given by the caller, as in
        ''' dic.Try(Of Integer, Nota)(id, Nothing). The stored value is converted to TValue with
        ''' Visual Basic's rules; defaultValue is returned when the key is absent or the value
        ''' can't be converted.</summary>
        <Extension()>
        Public Function [Try](Of TKey, TValue)(dictionary As System.Collections.IDictionary, key As TKey, defaultValue As TValue) As TValue
            If dictionary Is Nothing OrElse key Is Nothing Then Return defaultValue
            Dim k As Object = key
            ' A key typed Object (or of another type) is converted to the dictionary's key type
            ' first, so 5 finds the key "5" of a Dictionary(Of String, ...).
            Dim keyType = DictionaryKeyType(dictionary)
            If keyType IsNot Nothing AndAlso Not keyType.IsInstanceOfType(k) Then
                Dim converted As Object = Nothing
                If Not TryConvert(k, converted, keyType) Then Return defaultValue
                k = converted
            End If
            If Not dictionary.Contains(k) Then Return defaultValue
            Dim stored = dictionary(k)
            If stored Is Nothing Then Return Nothing
            Dim result As TValue = defaultValue
            If TryConvert(stored, result) Then Return result
            Return defaultValue
        End Function

        ''' <summary>The TKey of the IDictionary(Of TKey, TValue) that the dictionary implements, if any.</summary>
        Private Function DictionaryKeyType(dictionary As System.Collections.IDictionary) As Type
            For Each i In dictionary.GetType().GetInterfaces()
                If i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IDictionary(Of ,)) Then Return i.GetGenericArguments()(0)
            Next
            Return Nothing
        End Function

    End Module

End Namespace
