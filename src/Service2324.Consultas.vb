' Helpers for the export: they read student data from the databases through Q and translate
' internal ids and text into export codes. The queries take their bounds from the class's
' DataInicioExportacao, DataExportacao and AnoExportar members, so those must be set before any
' query runs. The lookup helpers search lists the caller has already loaded and return a fixed
' default code when nothing matches. CalculaIdade supplies the age tests in both situation
' mappers, and the remaining helpers derive postal, parish and document check values from stored
' text.
Imports ExportacaoMISI.General
Imports ExportacaoMISI.MomentoXInfo2122.AlunosExportacaoMomentoX
Imports InovarServices.EnsinoBasico.Vocacional
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarDal

Partial Public Class Service2324

    ''' <summary>
    ''' Counts matching absences per student and vocational module inside the export window. Each
    ''' key has the form "student#module", so student 15 with three absences in module 7 gives the
    ''' entry "15#7" → 3.
    ''' </summary>
    Private Function GetFaltasJustificadasModulos(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of String, Integer)
        ' Only absences whose type id is 4 are counted. Grouping by student and module gives one
        ' row per key, and the ID and J aliases are the column names that ToDictionary reads
        ' below.
        Dim query As String = "SELECT CAST(" & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR) ID , COUNT(" & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta & ") J " &
            "FROM " & DALENSINOBASICO.Tables.LinhaMatricula & " JOIN " & DALENSINOBASICO.Tables.Matricula & " ON " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula & " = " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " JOIN " & DALENSINOBASICO.Tables.MatriculaFaltum & " ON " & DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_LinhaMatricula & " WHERE " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta & " = 4 AND " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & " AND " & DALENSINOBASICO.MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
            " GROUP BY " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & ", " & DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional
        ' Both bounds go through .Date, which drops the time of day, and BETWEEN includes both
        ' ends, so absences on the first and last day of the window are counted.
        Return Q(BdItem.DB_ENSINO_Normal, query, Parameter(Of Date)("DataInicioExportacao", DataInicioExportacao.Date), Parameter(Of Date)("DataExportacao", DataExportacao.Date)).ToDictionary(Of String, Integer)("ID", "J")
    End Function

    ''' <summary>
    ''' Loads identification rows for the given student ids from the identification database. The
    ''' birth date is converted with SQL Server style 105 (dd-mm-yyyy), so Nascimento comes back as
    ''' a DATETIME and not as the stored text.
    ''' </summary>
    Private Function GetIdentificacoes(lId As IEnumerable(Of Integer)) As DataTable
        Dim Sql As String = DALIDENT.DB.Select(DALIDENT.IdentAluno.Columns.Pk_IdentAluno,
                                       DALIDENT.IdentAluno.Columns.Nome,
                                       DALIDENT.IdentAluno.Columns.Id_TipoDocIdent,
                                       DALIDENT.IdentAluno.Columns.OutroDocIdent,
                                       DALIDENT.IdentAluno.Columns.Data_Bi,
                                       "CONVERT(DATETIME," & DALIDENT.IdentAluno.Columns.Nascimento & ", 105) AS Nascimento",
                                       DALIDENT.IdentAluno.Columns.Sexo,
                                       DALIDENT.IdentAluno.Columns.SubsidioEntidade,
                                       DALIDENT.IdentAluno.Columns.SubsidioNumero,
                                       DALIDENT.IdentAluno.Columns.Id_NaturalidadePais,
                                       DALIDENT.IdentAluno.Columns.Id_Nacionalidade,
                                       DALIDENT.IdentAluno.Columns.TELEFONE1,
                                       DALIDENT.IdentAluno.Columns.Email,
                                       DALIDENT.IdentAluno.Columns.Residencia,
                                       DALIDENT.IdentAluno.Columns.Id_Codigo_Postal,
                                       DALIDENT.IdentAluno.Columns.Id_Freguesia_Residencia,
                                       DALIDENT.IdentAluno.Columns.Id_Naturalidade_Pai,
                                       DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Pai,
                                       DALIDENT.IdentAluno.Columns.Codigo_Nivel_Pai,
                                       DALIDENT.IdentAluno.Columns.Codigo_Socio_Pai,
                                       DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Pai,
                                       DALIDENT.IdentAluno.Columns.Id_Naturalidade_Mae,
                                       DALIDENT.IdentAluno.Columns.Id_Nacionalidade_Mae,
                                       DALIDENT.IdentAluno.Columns.Codigo_Nivel_Mae,
                                       DALIDENT.IdentAluno.Columns.Codigo_Socio_Mae,
                                       DALIDENT.IdentAluno.Columns.Id_SituacaoEmp_Mae,
                                       DALIDENT.IdentAluno.Columns.NumeroProcesso,
                                       DALIDENT.IdentAluno.Columns.Falecido_Pai,
                                       DALIDENT.IdentAluno.Columns.Falecido_Mae,
                                       DALIDENT.IdentAluno.Columns.NFiscal,
                                       DALIDENT.IdentAluno.Columns.N_Benef,
                                       DALIDENT.IdentAluno.Columns.Id_Servico_Social,
                                       DALIDENT.IdentAluno.Columns.NumUnicoMISI
                                ).From(DALIDENT.IdentAluno.Schema).BuildSqlStatement
        ' The builder yields the statement without a filter, so the id restriction is appended as
        ' raw text. The ids are inlined as a comma-separated list and are not passed as
        ' parameters.
        Sql += " Where " & DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " IN (" & lId.ToCsv & ")"
        Dim dt As DataTable = Q(BdItem.DB_IDENT_Normal, Sql, EmptyParam)
        ' UnNullify is applied to the table before it is returned, so callers receive the table in
        ' that state.
        dt.UnNullify
        Return dt
    End Function

    ''' <summary>
    ''' Loads guardian records by primary key, following the same pattern as GetIdentificacoes: a
    ''' built column list, an appended IN filter, and UnNullify before returning.
    ''' </summary>
    Private Function GetEEs(lIdEE As IEnumerable(Of Integer)) As DataTable
        Dim Sql As String = DALIDENT.DB.Select(
            DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao,
            DALIDENT.EncarregadoEducacao.Columns.Tipo,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Nacionalidade,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Naturalidade,
            DALIDENT.EncarregadoEducacao.Columns.Fk_FormacaoProfissional,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Profissao,
            DALIDENT.EncarregadoEducacao.Columns.Fk_SituacaoEmprego,
            DALIDENT.EncarregadoEducacao.Columns.Nome,
            DALIDENT.EncarregadoEducacao.Columns.IdTipoDoc,
            DALIDENT.EncarregadoEducacao.Columns.DocIdent,
            DALIDENT.EncarregadoEducacao.Columns.DataNascimento,
            DALIDENT.EncarregadoEducacao.Columns.Sexo,
            DALIDENT.EncarregadoEducacao.Columns.Nif,
            DALIDENT.EncarregadoEducacao.Columns.Residencia,
            DALIDENT.EncarregadoEducacao.Columns.Fk_CodigoPostal,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Freguesia,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Concelho,
            DALIDENT.EncarregadoEducacao.Columns.Fk_Distrito,
            DALIDENT.EncarregadoEducacao.Columns.Telefone,
            DALIDENT.EncarregadoEducacao.Columns.Email
        ).From(DALIDENT.EncarregadoEducacao.Schema).BuildSqlStatement
        Sql += " Where " & DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao & " IN (" & lIdEE.ToCsv & ")"
        Dim dt As DataTable = Q(BdItem.DB_IDENT_Normal, Sql, EmptyParam)
        dt.UnNullify
        Return dt
    End Function

    ''' <summary>
    ''' Reads the level from the end of the text, ignoring case. The checks run in order, so A wins
    ''' over B, and a text that only contains "SE" maps to 3 only when it ends in neither letter.
    ''' For example, "escalão c" gives 0 for year 2019 and 3 for year 2020. Nothing and unmatched
    ''' text give 0.
    ''' </summary>
    Private Function GetIDEscalao(anoLetivo As Integer, escalao As String) As Integer
        If escalao Is Nothing Then Return 0
        If escalao.ToUpper.EndsWith("A") Then Return 2
        If escalao.ToUpper.EndsWith("B") Then Return 1
        If (escalao.ToUpper.EndsWith("C") OrElse escalao.ToUpper.Contains("SE")) AndAlso anoLetivo > 2019 Then Return 3
        Return 0
    End Function

    ''' <summary>
    ''' Ids 1, 6, 8 and any unlisted id map to 1. For ids 2 and 4 the code also depends on
    ''' pre-school status and on age at dataSituacao, with 18 as the threshold: id 2 gives 6 under
    ''' 18 and 7 otherwise, while id 4 gives 11 under 18 and 9 otherwise.
    ''' </summary>
    Private Function GetSituacaoAluno(idSit As Integer, nascimento As Date, dataSituacao As Date, cei As Boolean, isPreEscolar As Boolean) As Integer
        Select Case idSit
            Case 1, 6, 8
                Return 1
            Case 2
                If isPreEscolar Then Return 7
                If CalculaIdade(nascimento, dataSituacao) < 18 Then Return 6
                Return 7
            Case 3
                Return 8
            Case 4
                If isPreEscolar Then Return 11
                If CalculaIdade(nascimento, dataSituacao) < 18 Then Return 11
                Return 9
            Case 10
                Return 6
            Case 11
                Return 15
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Ids 2, 3, 4, 10 and 11 map exactly as in GetSituacaoAluno. Any other id takes its code from
    ''' the school year, the averbamento id and the outcome text, tried in the order below.
    ''' </summary>
    Private Function GetSituacaoMomento4(idSit As Integer, transitaExtenso As String, idAverb As Integer, idAno As Integer, cei As Boolean, nascimento As Date, dataSituacao As Date, isPreEscolar As Boolean) As Integer
        Select Case idSit
            Case 2
                If isPreEscolar Then Return 7
                If CalculaIdade(nascimento, dataSituacao) < 18 Then Return 6
                Return 7
            Case 3
                Return 8
            Case 4
                If isPreEscolar Then Return 11
                If CalculaIdade(nascimento, dataSituacao) < 18 Then Return 11
                Return 9
            Case 10
                Return 6
            Case 11
                Return 15
            Case Else
                ' These year ids return 10 before the outcome is examined at all.
                If idAno.IsIn({1, 2, 3, 4}) Then Return 10 '...esta versão do MISI não tem "Sem Avaliação"
                If idAno.IsIn({18, 21, 42}) Then Return 10

                ' When no rule matches, year ids in this list fall back to 5, and all others fall
                ' back to 3.
                Dim situacoesAcabarAno = {8, 10, 13, 16, 19, 20, 22, 23, 43, 44, 45, 47, 48, 49, 51, 53, 56, 59, 62}
                Dim isAnoUltimoPeriodo = {48, 49, 50, 51, 52, 53, 54, 55, 56, 57, 58, 59, 60, 61, 62}.Contains(idAno)

                ' The Integer idAverb is used as a Boolean here, so any nonzero value enters this
                ' block. Only years 14, 15 and 16 use it. An unknown averbamento gives 5 for year
                ' 16, because 16 is in situacoesAcabarAno, and 3 for years 14 and 15. Other years
                ' fall through to the text checks.
                If idAverb Then
                    If idAno.IsIn({14, 15, 16}) Then
                        Select Case idAverb
                            Case 1 : Return 2 'Transita
                            Case 2 : Return 3 'Não Transita
                            Case 3 : Return 4 'Aprovado
                            Case 4 : Return 5 'Não Aprovado
                            Case Else
                                If situacoesAcabarAno.Contains(idAno) Then Return 5 Else Return 3
                        End Select
                    End If
                End If

                '.catch para acabar ano: "Concluiu" / "Não Concluiu"
                If isAnoUltimoPeriodo AndAlso Not transitaExtenso.ToUpper.IsIn({"Aprovado".ToUpper, "Não Aprovado".ToUpper, "Concluiu".ToUpper, "Não Concluiu".ToUpper}) Then
                    ' For year ids in the last-period list, any text other than the four final
                    ' outcomes returns 10 here, before the text switch runs. For example,
                    ' "Transita" on year 50 gives 10 and not 2.
                    Return 10 'EM PROC. AVALIAÇÃO...vem a NULL de BD mas não setar "Sem Avaliação" que é inbutido no MISI, se nao gera erro
                End If

                ' Both sides are upper-cased, so matching ignores case. For example, "transita" on
                ' year 10 gives 2, and unrecognised text on year 10 gives 5 because 10 is in
                ' situacoesAcabarAno.
                Select Case transitaExtenso.ToUpper
                    Case "Transita".ToUpper : Return 2
                    Case "Não Transita".ToUpper : Return 3
                    Case "Aprovado".ToUpper, "Concluiu".ToUpper : Return 4
                    Case "Não Aprovado".ToUpper, "Não Concluiu".ToUpper : Return 5

                    Case "CERTIFICADO ESCOLAR".ToUpper : Return 12
                    Case "EM PROC. AVALIAÇÃO".ToUpper : Return 10
                    Case Else
                        If situacoesAcabarAno.Contains(idAno) Then Return 5 Else Return 3
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Returns whole years completed on outraData, which is the year difference reduced by one when
    ''' the birthday has not yet come round that year.
    ''' </summary>
    Private Function CalculaIdade(dn As Date, outraData As Date) As Integer
        ' Calculate the age.
        Dim age As Integer = outraData.Year - dn.Year
        ' For example, someone born on 10 May and checked on 9 May eighteen years later gives 18 −
        ' 1 = 17. The 18-year checks in the situation mappers rely on this.
        If outraData.Month < dn.Month _
            OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day) Then
            age -= 1
        End If
        Return age
    End Function

    ''' <summary>
    ''' Maps an internal id to its export code through the preloaded list. An id that is not in the
    ''' list gives 99.
    ''' </summary>
    Private Function GetParentesco(id As Integer, parentescos As List(Of DALMISI.Parentesco_Misi)) As Integer
        Dim p = parentescos.Find(Function(x) x.id = id)
        If p Is Nothing Then Return 99
        Return p.CodPar
    End Function

    ''' <summary>
    ''' The same lookup for employment status, with 8 as the code for an id that is not found.
    ''' </summary>
    Private Function GetSituacaoEmprego(id As Integer, sitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)) As Integer
        Dim sit = sitEmprego.Find(Function(x) x.Id = id)
        If sit Is Nothing Then Return 8
        Return sit.CodSitEmp
    End Function

    ''' <summary>
    ''' Profession codes are strings, so a missing id gives the text "9998".
    ''' </summary>
    Private Function GetProfissao(id As Integer, profissoes As List(Of DALMISI.Profissao_Misi)) As String
        Dim prof = profissoes.Find(Function(x) x.Id = id)
        If prof Is Nothing Then Return "9998"
        Return prof.CodProf
    End Function

    ''' <summary>
    ''' Matches on Id_Codigo rather than Id, unlike the other lookups. A missing id gives 98.
    ''' </summary>
    Private Function GetFormacaoAcademica(id As Integer, fAcademica As List(Of DALMISI.FormacaoAcademica_Misi)) As Integer
        Dim prof = fAcademica.Find(Function(x) x.Id_Codigo = id)
        If prof Is Nothing Then Return 98
        Return prof.CodFormacao
    End Function

    ''' <summary>
    ''' Returns the nationality's Sigla, or an empty string when the id is not in the list.
    ''' </summary>
    Private Function GetNacionalidade(id As Integer, nacionalidades As List(Of DALMISI.Nacionalidade_Misi)) As String
        Dim nac = nacionalidades.Find(Function(x) x.Id = id)
        If nac Is Nothing Then Return ""
        Return nac.Sigla
    End Function

    ''' <summary>
    ''' The tuple is ordered parish, municipality, district. The two coarser codes are the 4- and
    ''' 2-character prefixes of the parish code, so "110633" gives ("110633", "1106", "11"). A
    ''' parish that is not found gives three empty strings.
    ''' </summary>
    Public Function GetDistritoConcelhoFreguesia(idFreguesia As Integer, freguesias As List(Of DALMISI.Freguesias_Misi)) As Tuple(Of String, String, String)
        Dim fregFiltered = freguesias.Find(Function(x) x.Id_Freguesia = idFreguesia)
        If fregFiltered Is Nothing Then Return Tuple.Create("", "", "")
        Return Tuple.Create(fregFiltered.CodFreg, Left(fregFiltered.CodFreg, 4), Left(fregFiltered.CodFreg, 2))
    End Function

    ''' <summary>
    ''' Builds "Codigo-CP3 Localidade". For example, Codigo "4700", CP3 "123" and Localidade X give
    ''' "4700-123 X". When CP3 is Nothing, the dash is left out as well. An unknown id gives an
    ''' empty string.
    ''' </summary>
    Public Function GetFullCP(idCP As Integer, lCPs As List(Of DALMISI.T_Codigos_Postai)) As String
        Dim cpFilered As DALMISI.T_Codigos_Postai = lCPs.Find(Function(x) x.Id = idCP)
        If cpFilered Is Nothing Then Return ""
        Dim toRet As String = cpFilered.Codigo
        If cpFilered.CP3 IsNot Nothing Then
            toRet += "-" + cpFilered.CP3
        End If
        toRet += " " + cpFilered.Localidade
        Return toRet
    End Function

    ''' <summary>
    ''' Computes a check digit over a trimmed number of 8 or 9 digits, returning -1 for any other
    ''' length or any non-digit. Digits are weighted from the right starting at 2. For "12345678"
    ''' the sum is 8·2 + 7·3 + … + 1·9 = 156, and (14 + 1)·11 − 156 = 9.
    ''' </summary>
    Public Function DaDigitoBI(bi As String) As Integer
        Dim n_b As String = Trim(bi)
        If n_b.Length < 8 OrElse n_b.Length > 9 Then Return -1
        Dim d = 0
        For i = 0 To n_b.Length - 1
            Dim l As String = n_b(n_b.Length - (i + 1)).ToString()
            If Not IsNumeric(l) Then
                Return -1
            End If

            d += CInt(l) * (i + 2)
        Next
        ' This equals 11 − (d mod 11), so r lies between 1 and 11. Results of 10 and 11 become 0.
        Dim r As Double = (Math.Floor(d / 11) + 1) * 11 - d
        Return If(r > 9, 0, CInt(r))
    End Function

    ''' <summary>
    ''' Splits a document number into {control, number}. A trimmed input shorter than 12 characters
    ''' returns {"", input}. The length check runs before spaces are removed, so spaced input is
    ''' also accepted.
    ''' </summary>
    Public Function DaControloCC(nDoc As String) As List(Of String)
        Dim n_cc As String = nDoc.Trim()
        If n_cc.Length < 12 Then Return {"", n_cc}.ToList()
        Dim n_01 As String = n_cc.Replace(" ", "")
        ' The control part is the last four characters once spaces are removed. The number part is
        ' what remains after that four-character text is removed from the string.
        Dim c_c As String = Right(n_01, 4)
        Dim n_c As String = n_01.Replace(c_c, "")
        Return {c_c, n_c}.ToList()
    End Function

    Private Function GetAno(id As Integer) As String
        Dim ne As New DALIDENT.NomeAnoEscolar(id)
        Return ne.NomeAbreviadoParaTurma
    End Function

    ''' <summary>
    ''' Lists the subject codes of vocational curricula for classes in AnoExportar that are flagged
    ''' for export. DISTINCT is needed because the join starts from the module table, which would
    ''' otherwise repeat each curriculum/class/code row once per module.
    ''' </summary>
    Private Function GetEquivalenciasMISIVocacional() As DataTable
        Dim query = "SELECT DISTINCT " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & "," & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Designacao & ", " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI & " " &
            "FROM " & DALENSINOBASICO.Tables.MatrizModuloVocacional & " v " &
            "JOIN " & DALENSINOBASICO.Tables.MatrizCurricular & " ON v." & DALENSINOBASICO.MatrizModuloVocacional.Columns.Fk_MatrizCurricular & " = " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " " &
            "JOIN " & DALENSINOBASICO.Tables.OfertaCurricular & " m ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular & " " &
            "JOIN " & DALENSINOBASICO.Tables.Turma & " t ON m." & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma & " = " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " " &
            "JOIN " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " d ON " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular & " AND " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = d." & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma & " " &
            "WHERE " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar AND " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " = 1"
        Return Q(BdItem.DB_ENSINO_Normal, query, Parameter(Of Integer)("AnoExportar", AnoExportar))
    End Function

End Class
