' Helpers for a partial class that collects student, guardian and enrolment data for an export.
' Query helpers build SQL from DAL column names, run it through Q against a BdItem database and
' return a DataTable or a dictionary, reading the shared fields DataInicioExportacao,
' DataExportacao and AnoExportar. Mapping helpers turn internal ids and texts into export codes
' using lookup lists the caller loads and passes in, and fall back to fixed codes when no entry
' matches. Document helpers compute a BI check digit and split a CC number into number and control
' parts.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.SQL
Imports InovarServices
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared

Partial Public Class Service2425


#Region "2021/2022"

#Region "Helper completar"

    ''' <summary>
    ''' Counts absences of type 4 per student and module for the given enrolments, keyed as
    ''' "student#module". For example, three such absences of student 15 in module 7 give the entry
    ''' "15#7" -&gt; 3. BETWEEN includes both export dates, and .Date drops their time part.
    ''' </summary>
    Private Function GetFaltasJustificadasModulos(ByVal lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of String, Integer)
        Return Q(BdItem.Direto, $"SELECT CAST({DALENSINOBASICO.Matricula.Columns.Fk_Aluno} AS VARCHAR) + '#' + CAST({DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional} AS VARCHAR) ID , COUNT({DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta}) J " &
                        $"FROM {DALENSINOBASICO.Tables.LinhaMatricula} JOIN {DALENSINOBASICO.Tables.Matricula} ON {DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula} = {DALENSINOBASICO.Matricula.Columns.Pk_Matricula} " &
                        $"JOIN {DALENSINOBASICO.Tables.MatriculaFaltum} ON {DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula} = {DALENSINOBASICO.MatriculaFaltum.Columns.Fk_LinhaMatricula} " &
                        $"WHERE {DALENSINOBASICO.MatriculaFaltum.Columns.Fk_TipoFalta} = 4 AND {DALENSINOBASICO.LinhaMatricula.Columns.Fk_Matricula} IN ({lIdMatriculas.ToCsv}) AND {DALENSINOBASICO.MatriculaFaltum.Columns.DataFalta} between @DataInicioExportacao and @DataExportacao " &
                        $" GROUP BY {DALENSINOBASICO.Matricula.Columns.Fk_Aluno}, {DALENSINOBASICO.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional}", Parameter("DataInicioExportacao", DataInicioExportacao.Date), Parameter("DataExportacao", DataExportacao.Date)).ToDictionary(Of String, Integer)("ID", "J")
    End Function

    ''' <summary>
    ''' Loads identification rows for the given student ids from the DadosIdentificacao database,
    ''' one row per matching primary key.
    ''' </summary>
    Private Function GetIdentificacoes(lId As IEnumerable(Of Integer)) As DataTable
        Dim cmd As String = DALIDENT.DB.Select(
                DALIDENT.IdentAluno.Columns.Pk_IdentAluno,
                DALIDENT.IdentAluno.Columns.Nome,
                DALIDENT.IdentAluno.Columns.Id_TipoDocIdent,
                DALIDENT.IdentAluno.Columns.OutroDocIdent,
                DALIDENT.IdentAluno.Columns.Data_Bi,
                $"CONVERT(DATETIME,{DALIDENT.IdentAluno.Columns.Nascimento}, 105) AS Nascimento",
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
            ).From(DALIDENT.IdentAluno.Schema).BuildSqlStatement()
        ' The builder gives no filter, so the IN list is appended as text from the ids joined by
        ' ToCsv.
        cmd &= $" Where {DALIDENT.IdentAluno.Columns.Pk_IdentAluno} IN ({lId.ToCsv})"
        ' The filter is already inside the SQL text, so no parameters are passed.
        Dim dt = Q(BdItem.DadosIdentificacao, cmd, EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    ''' <summary>
    ''' Same pattern as GetIdentificacoes, but for guardian records whose primary key is in lIdEE.
    ''' </summary>
    Private Function GetEEs(ByVal lIdEE As IEnumerable(Of Integer)) As DataTable
        Dim cmd As String = DALIDENT.DB.Select(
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
            ).From(DALIDENT.EncarregadoEducacao.Schema).BuildSqlStatement()
        cmd &= $" Where {DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao} IN ({lIdEE.ToCsv})"
        Dim dt = Q(BdItem.DadosIdentificacao, cmd, EmptyParam)
        dt.UnNullify()
        Return dt
    End Function

    ''' <summary>
    ''' Maps an escalão text to a code by suffix, case-insensitively. The checks run in order, so
    ''' "A" (2) wins over "B" (1), and either wins over a text that merely contains "SE". Ending in
    ''' "C" or containing "SE" gives 3 only for school years after 2019, so "SE" gives 0 in 2019 and
    ''' 3 in 2020. Nothing, an empty text or any other text gives 0.
    ''' </summary>
    Private Function GetIDEscalao(anoLetivo As Integer, escalao As String) As Integer
        If (escalao Is Nothing) Then
            '' sem escalão
            Return 0
        End If

        If (escalao.ToUpper.EndsWith("A")) Then
            Return 2
        End If

        If (escalao.ToUpper.EndsWith("B")) Then
            Return 1
        End If

        If (escalao.ToUpper.EndsWith("C") OrElse (escalao.ToUpper.Contains("SE"))) Then
            If (anoLetivo > 2019) Then
                Return 3
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Maps the internal situation to the export code for an ordinary moment. Statuses 2 and 4
    ''' split on age at dataSituacao: under 18 or pre-school gives 6 or 11, 18 and over gives 7 or
    ''' 9. For example, born on 10 June, 17 years later on 9 June gives 6 and on 10 June gives 7.
    ''' Statuses 1, 6, 8 and any unlisted id give 1.
    ''' </summary>
    Private Function GetSituacaoAluno(ByVal idSit As Integer, nascimento As Date, dataSituacao As Date, ByVal cei As Boolean, isPreEscolar As Boolean) As Integer
        Select Case idSit
            Case 1, 6, 8
                Return 1
            Case 2
                If (isPreEscolar) Then
                    Return 6
                End If

                If (CalculaIdade(nascimento, dataSituacao) >= 18) Then
                    Return 7
                Else
                    Return 6
                End If
            Case 3
                Return 8
            Case 4
                If (isPreEscolar) Then
                    Return 11
                End If
                If (CalculaIdade(nascimento, dataSituacao) >= 18) Then
                    Return 9
                Else
                    Return 11
                End If

            Case 10
                Return 6
            Case 11
                Return 15
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Same leaving-status mapping as GetSituacaoAluno, but an active enrolment is instead coded by
    ''' school year, averbamento and result text.
    ''' </summary>
    Private Function GetSituacaoMomento4(ByVal idSit As Integer, transitaExtenso As String, idAverb As Integer, idAno As Integer, ByVal cei As Boolean, nascimento As Date, dataSituacao As Date, isPreEscolar As Boolean) As Integer
        Select Case idSit
            Case 2 '' Transferido
                If (isPreEscolar) Then
                    Return 6
                End If
                If (CalculaIdade(nascimento, dataSituacao) >= 18) Then
                    Return 7
                Else
                    Return 6
                End If
            Case 3 '' Anulado
                Return 8
            Case 4 '' Desistente
                If (isPreEscolar) Then
                    Return 11
                End If
                If (CalculaIdade(nascimento, dataSituacao) >= 18) Then
                    Return 9
                Else
                    Return 11
                End If
            Case 10 '' Integrou
                Return 6
            Case 11 '' Anexado
                Return 15
            Case Else
                ' Years 1-4 and 18, 21, 42 always give 10, whatever the result text.
                If (idAno.IsIn({1, 2, 3, 4})) Then
                    Return 10
                ElseIf (idAno.IsIn({18, 21, 42})) Then
                    Return 10
                Else
                    Dim anosComExames = {8, 10, 13, 16, 19, 20, 22, 23, 43, 44, 45, 47, 48, 49, 51, 53, 56, 59, 62}
                    Dim anosFinaisModulo As Boolean = {48, 49, 50, 51, 52, 53, 54, 55, 56, 57, 58, 59, 60, 61, 62}.Contains(idAno)

                    ' Averbamento is only considered for years 14, 15 and 16; for any other year
                    ' it is ignored. Codes 1-4 map directly; any other non-zero code gives 5 for
                    ' year 16, which is an exam year, and 3 for years 14 and 15.
                    If (idAverb <> 0 AndAlso idAno.IsIn({14, 15, 16})) Then
                        '' Terá averbamento, profissional
                        Select Case idAverb
                            Case 1
                                Return 2 '' Habilitação Completa
                            Case 2
                                Return 3 '' Habilitação Incompleta
                            Case 3
                                Return 4 '' Sem Efeito
                            Case 4
                                Return 5 '' Anulado
                            Case Else
                                If (anosComExames.Contains(idAno)) Then
                                    Return 5 '' Anulado
                                Else
                                    Return 3 '' Sem Efeito
                                End If
                        End Select
                    End If

                    ' transitaExtenso must not be Nothing from here on, since ToUpper is called on
                    ' it. In module-final years (48-62) any text other than the approved or
                    ' concluded forms gives 10.
                    If (anosFinaisModulo AndAlso
                        (transitaExtenso.ToUpper.IsIn({"Aprovado".ToUpper, "Não Aprovado".ToUpper, "Concluiu".ToUpper, "Não Concluiu".ToUpper}) = False)) Then
                        Return 10
                    End If

                    ' Comparison is on upper case, so "transita" and "TRANSITA" both give 2.
                    Select Case transitaExtenso.ToUpper
                        Case "Transita".ToUpper
                            Return 2 '' Transitou
                        Case "Não Transita".ToUpper
                            Return 3 '' Não Transitou
                        Case "Aprovado".ToUpper, "Concluiu".ToUpper
                            Return 4 '' Aprovado
                        Case "Não Aprovado".ToUpper, "Não Concluiu".ToUpper
                            Return 5 '' Não aprovado
                        Case "CERTIFICADO ESCOLAR".ToUpper
                            Return 12
                        Case "EM PROC. AVALIAÇÃO".ToUpper
                            Return 10
                        Case Else
                            ' Unrecognised text, including an empty one, gives 5 in exam years and
                            ' 3 otherwise; for example year 8 with "" gives 5.
                            If (anosComExames.Contains(idAno)) Then
                                Return 5 '' anulado
                            Else
                                Return 3 '' não transitou
                            End If
                    End Select
                End If
        End Select
    End Function

    ''' <summary>
    ''' Age in whole years: the year difference, minus one if the birthday has not yet come in
    ''' outraData's year. For example, born 15 March, on 14 March eighteen years later gives 17.
    ''' Someone born on 29 February counts as not yet a year older on 28 February.
    ''' </summary>
    Private Function CalculaIdade(dn As Date, outraData As Date) As Integer
        Dim anos As Integer = outraData.Year - dn.Year
        If (outraData.Month < dn.Month OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day)) Then
            anos -= 1
        End If
        Return anos
    End Function

    ''' <summary>
    ''' The lookup helpers below all use Find, which takes the first entry whose CodInt equals the
    ''' id, and return a fixed fallback when none matches; here the fallback is 99.
    ''' </summary>
    Private Function GetParentesco(ByVal id As Integer, parentescos As List(Of DALMISI.Parentesco_Misi)) As Integer
        Dim par = parentescos.Find(Function(x) x.CodInt = id)

        If (par Is Nothing) Then
            '' em falta
            Return 99
        Else
            Return par.CodPar
        End If
    End Function

    ''' <summary>
    ''' Falls back to 8 when the id has no matching entry.
    ''' </summary>
    Private Function GetSituacaoEmprego(ByVal id As Integer, sitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)) As Integer
        Dim sit = sitEmprego.Find(Function(x) x.CodInt = id)

        If (sit Is Nothing) Then
            '' por omissão é "a procurar"
            Return 8
        Else
            Return sit.CodSitEmp
        End If
    End Function

    ''' <summary>
    ''' Profession codes are strings; the fallback is "9998".
    ''' </summary>
    Private Function GetProfissao(ByVal id As Integer, profissoes As List(Of DALMISI.Profissao_Misi)) As String
        Dim prof = profissoes.Find(Function(x) x.CodInt = id)

        If (prof Is Nothing) Then
            '' por omissão é "ignorada"
            Return "9998"
        Else
            Return prof.CodProf
        End If
    End Function


    ''' <summary>
    ''' Falls back to 98 when the id has no matching entry.
    ''' </summary>
    Private Function GetFormacaoAcademica(ByVal id As Integer, fAcademica As List(Of DALMISI.FormacaoAcademica_Misi)) As Integer
        Dim form = fAcademica.Find(Function(x) x.CodInt = id)

        If (form Is Nothing) Then
            '' Habilitações por omissão de momento 1.º ciclo incompleto
            Return 98
        Else
            Return form.CodFormacao
        End If
    End Function

    ''' <summary>
    ''' Returns the entry's Sigla, or an empty string when the id is unknown.
    ''' </summary>
    Private Function GetNacionalidade(ByVal id As Integer, nacionalidades As List(Of DALMISI.Nacionalidade_Misi)) As String
        Dim nac = nacionalidades.Find(Function(x) x.CodInt = id)

        If (nac Is Nothing) Then
            Return ""
        Else
            Return nac.Sigla
        End If
    End Function

    ''' <summary>
    ''' Returns the parish, municipality and district codes in that order, the last two being the
    ''' first 4 and first 2 characters of the parish code. For example, CodFreg "110601" gives
    ''' ("110601", "1106", "11"). An unknown id gives three empty strings.
    ''' </summary>
    Public Function GetDistritoConcelhoFreguesia(ByVal idFreguesia As Integer, freguesias As List(Of DALMISI.Freguesias_Misi)) As Tuple(Of String, String, String)
        Dim fr = freguesias.Find(Function(x) x.CodInt = idFreguesia)

        If (fr Is Nothing) Then
            Return New Tuple(Of String, String, String)("", "", "")
        End If

        Return New Tuple(Of String, String, String)(fr.CodFreg, Left(fr.CodFreg, 4), Left(fr.CodFreg, 2))
    End Function

    ''' <summary>
    ''' Matches on Pk_CodigosPostais, not CodInt, and formats as "Codigo-CP3 Localidade". For
    ''' example, AAAA, BBB and L give "AAAA-BBB L", and with CP3 Nothing "AAAA L". An unknown id
    ''' gives "".
    ''' </summary>
    Public Function GetFullCP(idCP As Integer, lCPs As List(Of DALMISI.T_Codigos_Postai)) As String
        Dim cp = lCPs.Find(Function(x) x.Pk_CodigosPostais = idCP)

        If (cp Is Nothing) Then
            Return ""
        End If

        Dim res = cp.Codigo
        If (cp.CP3 IsNot Nothing) Then
            res &= "-" & cp.CP3
        End If
        Return res & " " + cp.Localidade
    End Function

    ''' <summary>
    ''' Returns the check digit of a BI number, or -1 when the trimmed text is not 8 or 9 characters
    ''' or holds a non-digit. Trim turns Nothing into "", so Nothing also gives -1.
    ''' </summary>
    Public Function DaDigitoBI(ByVal bi As String) As Integer
        Dim bi_ As String = Trim(bi)
        If (bi_.Length < 8 OrElse bi_.Length > 9) Then
            Return -1
        End If

        ' Calculo do digito adicional
        Dim soma = 0
        ' Digits are weighted from the right starting at 2. For "12345678" the sum is
        ' 8*2+7*3+...+1*9 = 156.
        For i = 0 To (bi_.Length - 1)
            Dim charVal As String = bi_.Chars(bi_.Length - (i + 1)).ToString
            If (Not IsNumeric(charVal)) Then
                Return -1
            End If

            Dim val = CInt(charVal)
            soma += val * (i + 2)
        Next

        ' The digit is the distance to the next multiple of 11 above the sum: 156 gives 15*11-156
        ' = 9. A sum already divisible by 11 gives 11, and a result of 10 or 11 is returned as 0.
        Dim digito = ((Math.Floor(soma / 11) + 1) * 11 - soma)
        Return CInt(If(digito > 9, 0, digito))
    End Function

    ''' <summary>
    ''' Splits a CC number into a two-item list, control part first and number second. Under 12
    ''' characters after trimming, the control part is "" and the trimmed text is returned whole.
    ''' </summary>
    Public Function DaControloCC(nDoc As String) As List(Of String)
        Dim verif = nDoc.Trim()
        If (verif.Length < 12) Then
            Return (New String() {"", verif}).ToList
        End If

        ' Spaces are removed only after the length check, so they count towards the 12. Replace
        ' removes the 4-character control text from the number wherever it appears. For example,
        ' "123456789ZZ4" gives control "9ZZ4" and number "12345678".
        Dim cc = verif.Replace(" ", "")
        Dim ctrl = Right(cc, 4)
        cc = cc.Replace(ctrl, "")
        Return (New String() {ctrl, cc}).ToList
    End Function

    ''' <summary>
    ''' Returns NomeAbreviadoParaTurma of a NomeAnoEscolar built from the id.
    ''' </summary>
    Private Function GetAno(id As Integer) As String
        Return New DALIDENT.NomeAnoEscolar(id).NomeAbreviadoParaTurma
    End Function

    ''' <summary>
    ''' Lists, for the export year, each class and curricular matrix with vocational modules
    ''' together with its subject code and parameter, keeping only subjects flagged ExportarParaMISI
    ''' = 1. The joins go from module to matrix, from matrix to offer to class, and then to the
    ''' subject mapping for that matrix and class. DISTINCT collapses the repeats that the several
    ''' modules of one matrix would produce.
    ''' </summary>
    Private Function GetEquivalenciasMISIVocacional() As DataTable
        Dim cmd_vMISI = $"SELECT DISTINCT {DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular}," &
                       $"{DALENSINOBASICO.Turma.Columns.Pk_Turma}, {DALENSINOBASICO.Turma.Columns.Designacao}, " &
                       $"{DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI}, {DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI} " &
                       $"FROM {DALENSINOBASICO.Tables.MatrizModuloVocacional} v JOIN {DALENSINOBASICO.Tables.MatrizCurricular} " &
                       $"ON v.{DALENSINOBASICO.MatrizModuloVocacional.Columns.Fk_MatrizCurricular} = {DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular} " &
                       $"JOIN {DALENSINOBASICO.Tables.OfertaCurricular} m ON {DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular} " &
                       $"= m.{DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular} JOIN {DALENSINOBASICO.Tables.Turma} t " &
                       $"ON m.{DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma} = {DALENSINOBASICO.Turma.Columns.Pk_Turma} " &
                       $"JOIN {DALENSINOBASICO.Tables.DisciplinaTurmaMISI} d ON {DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular} = d.{DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular} AND {DALENSINOBASICO.Turma.Columns.Pk_Turma} = d.{DALENSINOBASICO.DisciplinaTurmaMISI.Columns.Fk_Turma} " &
                       $"WHERE {DALENSINOBASICO.Turma.Columns.AnoLectivo} = @AnoExportar " &
                       $"AND {DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI} = 1"

        Return Q(BdItem.Direto, cmd_vMISI, Parameter("AnoExportar", AnoExportar))
    End Function

#End Region


#End Region

End Class
