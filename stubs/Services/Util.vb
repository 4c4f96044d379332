' Stand-in for the host's utility services of InovarServices.GLOBAL_ (UtilService) and InovarServices (UtilXml, EncEducacao2122).
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace InovarServices.GLOBAL_

    ''' <summary>Conversions, date parsing and SQL fragments shared by the exports. Every member is
    ''' Shared: callers use them on an instance (New UtilService().X), on the class (UtilService.X)
    ''' and unqualified after Imports InovarServices.GLOBAL_.UtilService.</summary>
    Public Class UtilService

        Private Shared ReadOnly FormatosData As String() = {
            "dd-MM-yyyy", "d-M-yyyy", "dd-MM-yyyy HH:mm:ss", "d-M-yyyy H:mm:ss",
            "dd/MM/yyyy", "d/M/yyyy", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy H:mm:ss",
            "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy/MM/dd"}

        ''' <summary>A date from a Portuguese day-first text ("31-07-2021", "31/07/2021 00:00:00"),
        ''' an ISO text ("2021-07-31") or a Date. Nothing, DBNull, "" and unreadable text give
        ''' Nothing (#1/1/0001#).</summary>
        Public Shared Function CDateMinha(valor As Object) As Date
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing
            If TypeOf valor Is Date Then Return CDate(valor)
            Dim texto = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
            If texto = "" Then Return Nothing
            Dim d As Date
            If Date.TryParseExact(texto, FormatosData, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(texto, CultureInfo.GetCultureInfo("pt-PT"), DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(texto, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>SQL condition "the date part of column is on or before the date parameter".
        ''' column is a (qualified) column name, parametro the parameter's name with or without
        ''' "@". Example: SQLDateLessOrEqual("[M_Matricula].[DataMatricula]", "@DataExportacao").</summary>
        Public Shared Function SQLDateLessOrEqual(coluna As String, parametro As String) As String
            Return "CONVERT(DATE, " & coluna & ") <= CONVERT(DATE, " & NomeParametro(parametro) & ")"
        End Function

        ''' <summary>SQL condition "the date part of column lies between the two date parameters,
        ''' both included". The parameter names may come with or without "@".</summary>
        Public Shared Function SQLIsBetweenParam(coluna As String, parametroInicio As String, parametroFim As String) As String
            Return "CONVERT(DATE, " & coluna & ") BETWEEN CONVERT(DATE, " & NomeParametro(parametroInicio) & ") AND CONVERT(DATE, " & NomeParametro(parametroFim) & ")"
        End Function

        Private Shared Function NomeParametro(nome As String) As String
            nome = nome.Trim()
            Return If(nome.StartsWith("@"), nome, "@" & nome)
        End Function

        ''' <summary>True for the years (NomeAnoEscolar ids) of the education and training courses
        ''' (CEF): 18 to 23 in basic education and 42 to 47 in secondary.</summary>
        Public Shared Function VerificaSeAnoCEF(idAno As Integer) As Boolean
            Return (idAno >= 18 AndAlso idAno <= 23) OrElse (idAno >= 42 AndAlso idAno <= 47)
        End Function

        ''' <summary>The value as an Integer: numbers and numeric text (blanks ignored) convert,
        ''' anything else (Nothing, DBNull, "", "abc", a number too large) gives 0.</summary>
        Public Shared Function CInteger(valor As Object) As Integer
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return 0
            If TypeOf valor Is Boolean Then Return If(CBool(valor), 1, 0)
            Dim d = CDouble(valor)
            If d > Integer.MaxValue OrElse d < Integer.MinValue Then Return 0
            Return CInt(Math.Round(d, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>The value as a Double; text may use "," or "." as decimal mark ("12,5" and
        ''' "12.5" give 12.5). Anything that is not a number gives 0.</summary>
        Public Shared Function CDouble(valor As Object) As Double
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return 0
            If TypeOf valor Is Double OrElse TypeOf valor Is Single OrElse TypeOf valor Is Decimal OrElse
               TypeOf valor Is Integer OrElse TypeOf valor Is Long OrElse TypeOf valor Is Short OrElse TypeOf valor Is Byte Then
                Return Convert.ToDouble(valor, CultureInfo.InvariantCulture)
            End If
            Dim texto = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim().Replace(" ", "")
            If texto = "" Then Return 0
            If texto.Contains(",") AndAlso Not texto.Contains(".") Then texto = texto.Replace(",", ".")
            Dim d As Double
            If Double.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function

        ''' <summary>The value converted to T, or valorPorDefeito when the value is Nothing, DBNull
        ''' or can't be converted. Example: TryGetValue(row("IDTurma"), 0).</summary>
        Public Shared Function TryGetValue(Of T)(valor As Object, valorPorDefeito As T) As T
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return valorPorDefeito
            If TypeOf valor Is T Then Return DirectCast(valor, T)
            Try
                Dim alvo = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
                If alvo Is GetType(String) Then Return CType(CObj(Convert.ToString(valor, CultureInfo.CurrentCulture)), T)
                If alvo.IsEnum Then Return CType([Enum].ToObject(alvo, Convert.ToInt64(valor, CultureInfo.InvariantCulture)), T)
                If alvo Is GetType(Date) Then
                    Dim d = CDateMinha(valor)
                    If d = Nothing Then Return valorPorDefeito
                    Return CType(CObj(d), T)
                End If
                If alvo Is GetType(Integer) OrElse alvo Is GetType(Double) OrElse alvo Is GetType(Decimal) OrElse alvo Is GetType(Long) Then
                    If TypeOf valor Is String Then
                        Dim texto = CStr(valor).Trim()
                        If texto.Contains(",") AndAlso Not texto.Contains(".") Then texto = texto.Replace(",", ".")
                        Dim d As Double
                        If Not Double.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return valorPorDefeito
                        valor = d
                    End If
                End If
                Return CType(Convert.ChangeType(valor, alvo, CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Return valorPorDefeito
            End Try
        End Function

        ''' <summary>The MISI parish code (6 digits, CodFreg) of the parish with id idFreguesia in
        ''' the given MISI parish list; "" when the id is missing or not in the list.</summary>
        Public Shared Function DaCodFreguesia(idFreguesia As Integer?, listaFreguesias As List(Of InovarDal.DALMISI.Freguesias_Misi)) As String
            If Not idFreguesia.HasValue OrElse listaFreguesias Is Nothing Then Return ""
            Dim freguesia = listaFreguesias.Find(Function(f) f.Pk_FreguesiasMISI = idFreguesia.Value)
            If freguesia Is Nothing Then Return ""
            Return If(freguesia.CodFreg, "").Trim()
        End Function

        ''' <summary>The list cut into consecutive pieces of at most tamanho items, in order (so
        ''' that each SQL IN list stays short). An empty list gives no pieces.</summary>
        Public Shared Function GetSplittedList(Of T)(lista As IEnumerable(Of T), tamanho As Integer) As List(Of List(Of T))
            If tamanho < 1 Then tamanho = 1
            Dim resultado As New List(Of List(Of T))
            If lista Is Nothing Then Return resultado
            Dim atual As List(Of T) = Nothing
            For Each item In lista
                If atual Is Nothing OrElse atual.Count = tamanho Then
                    atual = New List(Of T)
                    resultado.Add(atual)
                End If
                atual.Add(item)
            Next
            Return resultado
        End Function

        ''' <summary>The values as an SQL IN list, each enclosed in delimitador: BuildIN({1, 2}, "")
        ''' gives "(1, 2)", BuildIN({"a"}, "'") gives "('a')". An empty list gives "(-1)" (with the
        ''' delimiter), a value no key takes, so "x NOT IN (-1)" keeps every row.</summary>
        Public Shared Function BuildIN(Of T)(lista As IEnumerable(Of T), delimitador As String) As String
            If delimitador Is Nothing Then delimitador = ""
            Dim valores As New List(Of String)
            If lista IsNot Nothing Then
                For Each item In lista
                    Dim texto = Convert.ToString(item, CultureInfo.InvariantCulture)
                    If delimitador = "'" Then texto = texto.Replace("'", "''")
                    valores.Add(delimitador & texto & delimitador)
                Next
            End If
            If valores.Count = 0 Then valores.Add(delimitador & "-1" & delimitador)
            Return "(" & String.Join(", ", valores) & ")"
        End Function

    End Class

End Namespace

Namespace InovarServices

    ''' <summary>Formatting of values for the ministry's XML, and the caches of MISI class codes
    ''' that the exports of the professional, recurrent and adult-training classes fill. A module,
    ''' so its members are reached as UtilXml.X and also unqualified where InovarServices or
    ''' InovarServices.UtilXml is imported.</summary>
    Public Module UtilXml

        ''' <summary>MISI class code by class id (adult-training classes).</summary>
        Public _ListaCodigosTurmaMisiEFA As New Dictionary(Of Integer, String)
        ''' <summary>MISI class code by class id (professional classes); Nothing until built.</summary>
        Public _ListaCodigosTurmaMisiProfissional As Dictionary(Of Integer, String)
        ''' <summary>MISI class code by class id (recurrent classes); Nothing until built.</summary>
        Public _ListaCodigosTurmaMisiRecorrente As Dictionary(Of Integer, String)

        ''' <summary>The value as text padded on the left with zeros to tamanho characters:
        ''' ColocaZerosAEsquerda(1234, 6) gives "001234". Longer text is kept whole; Nothing gives
        ''' tamanho zeros.</summary>
        Public Function ColocaZerosAEsquerda(valor As Object, tamanho As Integer) As String
            Dim texto = If(valor Is Nothing OrElse TypeOf valor Is DBNull, "", Convert.ToString(valor, CultureInfo.InvariantCulture).Trim())
            Return texto.PadLeft(tamanho, "0"c)
        End Function

        ''' <summary>An XML Schema boolean: "true" or "false".</summary>
        Public Function ConvertBooleanParaTexto(valor As Boolean) As String
            Return If(valor, "true", "false")
        End Function

        ''' <summary>An XML Schema date, "yyyy-MM-dd" (the time of day is dropped), of a Date or of
        ''' a date text as UtilService.CDateMinha reads it ("31-07-2021").</summary>
        Public Function FormataData(data As Object) As String
            Return GLOBAL_.UtilService.CDateMinha(data).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

    End Module

    ''' <summary>The guardian's address helpers of the 2021/22 layout.</summary>
    Public Class EncEducacao2122

        ''' <summary>Splits "4700-123 Braga" into ("4700", "123", "Braga"): CP4, CP3 and the postal
        ''' locality. Missing parts give "0000", "000" and "".</summary>
        Public Shared Function SplitCP(codigoPostalLocalidade As String) As Tuple(Of String, String, String)
            Dim cp4 = "0000"
            Dim cp3 = "000"
            Dim localidade = ""
            Dim texto = If(codigoPostalLocalidade, "").Trim()
            Dim m = Regex.Match(texto, "^(\d{4})(?:\s*-\s*(\d{3}))?\s*(.*)$")
            If m.Success Then
                cp4 = m.Groups(1).Value
                If m.Groups(2).Success Then cp3 = m.Groups(2).Value
                localidade = m.Groups(3).Value.Trim()
            ElseIf texto <> "" Then
                localidade = texto
            End If
            Return Tuple.Create(cp4, cp3, localidade)
        End Function

    End Class

End Namespace
