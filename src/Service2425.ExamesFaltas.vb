' Reads exam grades, final grades, enrollment lists and absence counts from the basic-education
' database. The results are mostly keyed by enrollment-line id. Each query is built with the
' DB.Select builder and then finished either with an appended IN list made from the caller's ids
' or with the builder's own Where/In chain. GetNotasExame makes two passes over the same ids.
' First it reads grades stored on the secondary-grade rows. Then it overwrites each entry with
' values taken from RegistoExame records and ExamesService. The absence and enrollment queries
' read their date limits from SharedVars.DataInicioExportacao and SharedVars.DataExportacao, so
' those must be set before any of them is called.
Imports InovarServices.GLOBAL_
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarServices.EnsinoBasico
Partial Public Class Service2425
#Region "versão 4.2.0"


#Region "GetNotasExame"

    ''' <summary>
    ''' Returns a NotaExame and NotaFinal pair as strings, keyed by LinhaMatricula id, for the given
    ''' enrollment ids. An empty string means no grade. A later pass replaces entries from the first
    ''' pass whenever both produce the same line id.
    ''' </summary>
    Private Function GetNotasExame(lIdMatricula As List(Of Integer)) As Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim lRet As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim U As New InovarServices.GLOBAL_.UtilService()

        ' Inner joins down to LinhaMatriculaNotasSecundario and
        ' CorrespondenciaTipoDisciplinasSecundario, so only lines that have secondary grade rows
        ' come back. DISTINCT removes repeats caused by the correspondence join.
        Dim strQ As String = DB.Select(
                "DISTINCT " & Matricula.Columns.Pk_Matricula,
                LinhaMatricula.Columns.Pk_LinhaMatricula,
                LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos,
                LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos,
                LinhaMatriculaNotasSecundario.Columns.NotaCF,
                LinhaMatriculaNotasSecundario.Columns.Nota_Cfd
        ).From(Matricula.Schema).InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).InnerJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn, LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn).InnerJoin(CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, MatrizCurricular.Pk_MatrizCurricularColumn).BuildSqlStatement

        ' An empty id list becomes IN (-1), which returns no rows instead of producing an empty IN
        ' clause.
        If lIdMatricula.Count > 0 Then
            strQ &= " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ")"
        Else
            strQ &= " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If
        Dim tbl As DataTable = SQL.Q(BdItem.BDEnsinoBasico, strQ, SQL.EmptyParam)

        ' Try falls back to 0 when a column is null, so a missing exam phase counts as 0 in the
        ' comparisons below.
        For Each r As DataRow In tbl.Rows
            Dim idLinhaMatricula As Integer = r.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)

            'Notas exames CE
            Dim notaExame1F As Integer = r.Try(LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, 0)
            Dim notaexame2F As Integer = r.Try(LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos, 0)
            'Notas Finais
            Dim notaCF As Double = U.CDouble(r.Try(LinhaMatriculaNotasSecundario.Columns.NotaCF))
            Dim notaCFD As Double = U.CDouble(r.Try(LinhaMatriculaNotasSecundario.Columns.Nota_Cfd))

            ' Keeps the higher of the two exam phases. For example, phase 1 = 120 and phase 2 =
            ' 145 gives 145.
            Dim notaExameCE As Integer = If(notaExame1F > notaexame2F, notaExame1F, notaexame2F)
            Dim sNotaExame As String = ""

            ' With an exam grade present, the final grade is taken from Cfd alone. Without one, a
            ' zero CF falls back to Cfd (CF 0, Cfd 14.5 gives 14.5), and when both are non-zero
            ' the larger wins (CF 12, Cfd 13 gives 13).
            If notaExameCE <> 0 Then
                sNotaExame = notaExameCE
                notaCF = notaCFD
            Else
                If notaCF = 0 And notaCFD <> 0 Then
                    notaCF = notaCFD
                End If
                If notaCF <> 0 And notaCFD <> 0 Then
                    notaCF = If(notaCF > notaCFD, notaCF, notaCFD)
                End If
            End If
            Dim sNotaFinal = ""
            ' A zero final grade is left as the empty string rather than written as "0".
            If notaCF <> 0 Then sNotaFinal = notaCF

            lRet(idLinhaMatricula) = New ClassificacaoExameEFinal With {
                .NotaExame = sNotaExame,
                .NotaFinal = sNotaFinal
             }
        Next

        ' Keeps only the requested enrollment ids that the first query actually returned. The
        ' second pass therefore covers just the enrollments that have secondary grade rows.
        Dim rs = tbl.Distinct(Matricula.Columns.Pk_Matricula)
        Dim lIdAlunos = lIdMatricula.Where(Function(x) rs.Contains(x)).Distinct()
        'obter Notas Externo, Notas Domestico, outras Notas Finais nivel secundario 
        strQ = DB.Select(
               LinhaMatricula.Columns.Pk_LinhaMatricula,
               Matricula.Columns.Fk_Aluno,
               MatrizCurricular.Columns.Fk_Disciplina,
               Turma.Columns.AnoLectivo,
               Curso.Columns.Fk_NivelEnsino).From(Matricula.Schema).InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).InnerJoin(Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn).BuildSqlStatement

        ' Same empty-list guard as the first query. Here the filter uses the narrowed id set
        ' instead of the caller's list.
        If lIdAlunos.Count > 0 Then
            strQ &= " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdAlunos.ToCsv() & ")"
        Else
            strQ &= " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        tbl = SQL.Q(BdItem.BDEnsinoBasico, strQ, SQL.EmptyParam)


        ' The exam registers are loaded once, for the school year of the first row only. Every row
        ' in the table is matched against that single year's registers.
        If tbl.Rows.Count > 0 Then
            ' As notas Exame2015
            ' "PARTE 2 - DADOS DOS EXAMES"
            Dim ano1 As Integer = tbl.Rows(0).Try(Turma.Columns.AnoLectivo, 0)
            Dim lRe = (New RegistoExameCollection()).Where(RegistoExame.Columns.AnoLectivo, ano1).Load().GetList()
            Dim aExa As New ExamesService()

            For Each r As DataRow In tbl.Rows
                Dim idLinhaMatricula1 As Integer = r.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim iIdAluno As Integer = r.Try(Matricula.Columns.Fk_Aluno, 0)
                Dim idDisciplina As Integer = r.Try(MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim nivel As Integer = r.Try(Curso.Columns.Fk_NivelEnsino, 0)

                ' A register matches on education level, student and discipline, and only
                ' registers whose FkTurma is 0 are considered. Find returns Nothing when none
                ' match.
                Dim regConsulta = lRe.Find(Function(x) x.FkNivelEnsino = nivel AndAlso x.FkTurma = 0 AndAlso x.FkAluno = iIdAluno AndAlso x.FkDisciplina = idDisciplina)
                Dim sFinalExame = ""
                Dim sFinalScore = ""

                ' With no register, the final score is asked of ExamesService with empty exam
                ' grades and the external flag off. The exam grade stays empty.
                If regConsulta Is Nothing Then
                    sFinalScore = aExa.GetFinalScoreByLinhaMatricula("", "", False, nivel, False, idLinhaMatricula1)
                    lRet(idLinhaMatricula1) = New ClassificacaoExameEFinal With {
                        .NotaExame = "",
                        .NotaFinal = sFinalScore
                    }
                Else
                    Dim notasExames1F = ""
                    Dim notasExames2F = ""
                    Dim isAlunoexterno = False
                    ' Picks the higher exam phase. The If(...) result is numeric and is converted
                    ' to text, so the <= 0 check that follows relies on late-bound
                    ' string-to-number comparison. A best phase of 0 or below becomes empty.
                    sFinalExame = If(regConsulta.NotaExame1Fase > regConsulta.NotaExame2Fase, regConsulta.NotaExame1Fase, regConsulta.NotaExame2Fase)
                    If sFinalExame <= 0 Then sFinalExame = ""
                    ' regConsulta is already known to be non-null inside this branch, so this test
                    ' always passes.
                    If regConsulta IsNot Nothing Then
                        ' For years from 2016 onward, a phase is passed on only when the register
                        ' says it has a value. For earlier years, a negative phase value is what
                        ' marks it as absent.
                        If ano1 >= 2016 Then
                            If regConsulta.NotaExame1FaseHasValue Then
                                notasExames1F = regConsulta.NotaExame1Fase
                            End If
                            If regConsulta.NotaExame2FaseHasValue Then
                                notasExames2F = regConsulta.NotaExame2Fase
                            End If
                        Else
                            notasExames1F = If(regConsulta.NotaExame1Fase < 0, "", regConsulta.NotaExame1Fase)
                            notasExames2F = If(regConsulta.NotaExame2Fase < 0, "", regConsulta.NotaExame2Fase)
                        End If
                        isAlunoexterno = regConsulta.AlunoExterno
                    End If
                    ' Both phase grades are passed as strings, so an absent phase reaches
                    ' ExamesService as "".
                    sFinalScore = aExa.GetFinalScoreByLinhaMatricula(notasExames1F, notasExames2F, False, nivel, isAlunoexterno, idLinhaMatricula1)
                    ' A numeric negative final score is blanked. Non-numeric results are kept as
                    ' returned.
                    If IsNumeric(sFinalScore) AndAlso sFinalScore < 0 Then sFinalScore = ""

                    ' For external students both grades are always emptied, whatever ExamesService
                    ' returned.
                    If isAlunoexterno Then
                        sFinalScore = ""
                        sFinalExame = ""
                    End If

                    lRet(idLinhaMatricula1) = New ClassificacaoExameEFinal With {
                            .NotaExame = sFinalExame,
                            .NotaFinal = sFinalScore
                        }
                End If
            Next
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Keyed by student ids rather than enrollment ids, and limited to SharedVars.AnoExportar
    ''' through the builder's Where/In chain. The result is still keyed by LinhaMatricula id.
    ''' </summary>
    Private Function GetNotasExameDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim lRet As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim tbl As DataTable
        'obter Notas Externo, Notas Domestico, outras Notas Finais nivel secundario 
        tbl = DB.Select(
                LinhaMatricula.Columns.Pk_LinhaMatricula,
                Matricula.Columns.Fk_Aluno,
                MatrizCurricular.Columns.Fk_Disciplina,
                Turma.Columns.AnoLectivo,
                Curso.Columns.Fk_NivelEnsino).From(Matricula.Schema).InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).InnerJoin(Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn).Where(Matricula.Columns.Fk_Aluno).In(lIdAluno).And(Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet().Tables(0)

        ' As in GetNotasExame, registers are loaded for the year of the first row. Because the
        ' query already fixes the year to AnoExportar, every row shares it.
        If tbl.Rows.Count > 0 Then
            ' As notas Exame2015
            ' "PARTE 2 - DADOS DOS EXAMES"
            Dim ano1 As Integer = tbl.Rows(0).Try(Turma.Columns.AnoLectivo, 0)
            Dim lRe = (New RegistoExameCollection()).Where(RegistoExame.Columns.AnoLectivo, ano1).Load().GetList()
            Dim aExa As New ExamesService()

            For Each r As DataRow In tbl.Rows
                Dim idLinhaMatricula1 As Integer = r.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim iIdAluno As Integer = r.Try(Matricula.Columns.Fk_Aluno, 0)
                Dim idDisciplina As Integer = r.Try(MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim nivel As Integer = r.Try(Curso.Columns.Fk_NivelEnsino, 0)

                Dim regConsulta = lRe.Find(Function(x) x.FkNivelEnsino = nivel AndAlso x.FkTurma = 0 AndAlso x.FkAluno = iIdAluno AndAlso x.FkDisciplina = idDisciplina)
                Dim sFinalExame = ""
                Dim sFinalScore = ""

                ' Unlike GetNotasExame, a line with no exam register gets both grades empty. No
                ' final score is requested.
                If regConsulta Is Nothing Then
                    lRet(idLinhaMatricula1) = New ClassificacaoExameEFinal With {
                        .NotaExame = "",
                        .NotaFinal = ""
                    }
                Else
                    Dim notasExames1F = ""
                    Dim notasExames2F = ""
                    Dim isAlunoexterno = False
                    ' The threshold here is < 0, so a best phase of exactly 0 is kept as "0"
                    ' instead of being blanked.
                    sFinalExame = If(regConsulta.NotaExame1Fase > regConsulta.NotaExame2Fase, regConsulta.NotaExame1Fase, regConsulta.NotaExame2Fase)
                    If sFinalExame < 0 Then sFinalExame = ""
                    If regConsulta IsNot Nothing Then
                        ' There is no year split: a negative phase is always treated as absent.
                        notasExames1F = If(regConsulta.NotaExame1Fase < 0, "", regConsulta.NotaExame1Fase)
                        notasExames2F = If(regConsulta.NotaExame2Fase < 0, "", regConsulta.NotaExame2Fase)
                        isAlunoexterno = regConsulta.AlunoExterno
                    End If
                    ' The result is stored as returned. There is no blanking of negative scores
                    ' and no clearing for external students.
                    sFinalScore = aExa.GetFinalScoreByLinhaMatricula(notasExames1F, notasExames2F, False, nivel, isAlunoexterno, idLinhaMatricula1)
                    lRet(idLinhaMatricula1) = New ClassificacaoExameEFinal With {
                            .NotaExame = sFinalExame,
                            .NotaFinal = sFinalScore
                        }
                End If
            Next
        End If
        Return lRet
    End Function

#End Region

    ''' <summary>
    ''' Returns one row per distinct student, level, enrollment and school year, for enrollments
    ''' whose DataMatricula is on or before the export date. No grouping or counting is done here,
    ''' so the caller counts the rows.
    ''' </summary>
    Private Function GetNumeroDeMatriculasAlunos(lIdAlunos As List(Of Integer)) As DataTable
        Dim strQ As String = DB.Select("DISTINCT " & Matricula.Columns.Fk_Aluno, Matricula.Columns.Fk_Nivel, Matricula.Columns.Pk_Matricula, Turma.Columns.AnoLectivo).From(Turma.Schema).InnerJoin(Matricula.Fk_TurmaColumn, Turma.Pk_TurmaColumn).BuildSqlStatement

        ' The -1 is added to the caller's own list, so the caller sees it afterwards.
        If Not lIdAlunos.Any Then lIdAlunos.Add(-1) 'garantir que a query corre de forma a que o result set seja vazio

        Dim u As New GLOBAL_.UtilService

        ' The date condition is built by UtilService.SQLDateLessOrEqual against the
        ' @DataExportacao parameter, which is bound on the next line to the export date with its
        ' time part dropped.
        strQ &= " where " & Matricula.Columns.Fk_Aluno & " in (" & lIdAlunos.ToCsv() & ") and " & u.SQLDateLessOrEqual(Matricula.DataMatriculaColumn.QualifiedName, "@DataExportacao")
        Dim p = SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)
        Return SQL.Q(BdItem.BDEnsinoBasico, strQ, p)
    End Function

    'Registo 3.4 - Quando o registo de tipo “Frequência Ensino Secundário” deve ser incluído no ficheiro de exportação?
    'é incluído quando existe um Plano de Estudos no estado Activo e os seguintes registos na BD:
    'Frequência de Disciplina com Data do Registo menor ou igual à Data da Exportação e 
    '     o Tipo de Falta = “Falta de Presença Injustificada”ou “Falta de Presença Justificada” 
    'Controlo de Assiduidade associado ao Plano de Estudos com a Data da Aula menor ou igual à Data da Exportação.
    Private Function GetFaltasInjustificadasTotais(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        ' Counts absences with Fk_TipoFalta = 1 per LinhaMatricula over all dates, with no
        ' export-window limit. Lines with no such absence do not appear in the dictionary at all,
        ' so callers must treat a missing key as zero.
        Return SQL.Q(BdItem.BDEnsinoBasico, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" &
                                            " FROM " & Tables.LinhaMatricula & " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv() & ")" &
                                            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.EmptyParam).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    Private Function GetFaltasJustificadasTotais(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        ' Same as the total above, but counts Fk_TipoFalta = 4 under the alias J. Again there is
        ' no date limit, and only lines with at least one such absence appear.
        Return SQL.Q(BdItem.BDEnsinoBasico, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J" &
                                            " FROM " & Tables.LinhaMatricula & " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4 AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" &
                                            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.EmptyParam).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    Private Function GetFaltasInjustificadas(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        ' Type 1 counts restricted to DataFalta between the export start and export dates. BETWEEN
        ' includes both ends, and both parameters are bound as dates without time.
        Return SQL.Q(BdItem.BDEnsinoBasico, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" &
                                            " FROM " & Tables.LinhaMatricula & " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
                                            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    Private Function GetFaltasJustificadas(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        ' Type 4 counts over the same inclusive export window as GetFaltasInjustificadas, returned
        ' per LinhaMatricula under the alias J.
        Return SQL.Q(BdItem.BDEnsinoBasico, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J" &
                                            " FROM " & Tables.LinhaMatricula & " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4 AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
                                            " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    Private Function GetFaltasInjustificadasModulos(ByVal lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of String, Integer)
        ' Groups type 1 absences inside the export window by student and vocational module instead
        ' of by enrollment line. The key is built in SQL as student id, '#', module id. For
        ' example, student 532 and module 17 give "532#17", and callers must build keys in the
        ' same form to look up counts.
        Return SQL.Q(BdItem.BDEnsinoBasico, "SELECT CAST(" & Matricula.Columns.Fk_Aluno &
                                            " AS VARCHAR) + '#' + CAST(" & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional &
                                            " AS VARCHAR) ID , COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I" & " FROM " & Tables.LinhaMatricula & " JOIN " & Tables.Matricula & " ON " & LinhaMatricula.Columns.Fk_Matricula & " = " & Matricula.Columns.Pk_Matricula & " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
                                            " GROUP BY " & Matricula.Columns.Fk_Aluno & ", " & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of String, Integer)("ID", "I")
    End Function

#End Region
End Class
