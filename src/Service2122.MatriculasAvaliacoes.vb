' Builds the basic-education enrolment and assessment tables for the export year.
' GetMatriculasBasico loads enrolments for students mapped to the basic-education application and
' fills each row's assessment id from a second year-wide query. It then keeps or drops each
' situation-7 enrolment depending on a cutoff date. GetAvaliacoes and GetAvaliacoesDomestico load
' per-subject grade lines, one by enrolment ids and the other by student ids.
' GetAverbamentoDomestico turns each student's outcome text into an integer code. All of them read
' AnoExportar, and GetMatriculasBasico also uses alunosPorAplicacao and the SharedVars dates.
Imports ExportacaoMISI.General
Imports InovarDal.Classes
Imports Inovar.MIS.Sincronizer.InovarDAL
Imports System.Data.SqlClient
Imports InovarDal
Imports InovarServices.GLOBAL_
Imports Infrastructure
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports DALENSINOBASICO = InovarDal.DALENSINOBASICO
Imports InovarMais.DAL.Classes


Partial Public Class Service2122

    ''' <summary>
    ''' Returns one row per enrolment. Fk_AvaliacaoMatricula is filled in memory after the query,
    ''' and situation-7 rows are then removed or rewritten as situation 1.
    ''' </summary>
    Public Function GetMatriculasBasico() As DataTable

        ' Lower bound of the enrolment-date window, 1 June of the export year (AnoExportar 2021
        ' gives 2021-06-01). SharedVars.DataExportacao is passed as the other bound of the same
        ' condition.
        Dim DataInicioParaFiltro As New Date(AnoExportar, 6, 1)

        ' alunosPorAplicacao is keyed by student id. Only students whose value is the
        ' basic-education application are exported by this method.
        Dim IdAlunosForExport = From x In alunosPorAplicacao Where x.Value = InovarMais.Core.Shared.AppItem.APP_ENSINO_BASICO
                                Select x.Key

        Dim AlunosComplete = IdAlunosForExport.ToList()

        ' Adds -1 when no student qualifies, so the IN list built below always has at least one
        ' value.
        If Not AlunosComplete.Any Then
            AlunosComplete.Add(-1)
        End If

        ' The literal "0 AS Fk_AvaliacaoMatricula" creates the assessment column with a
        ' placeholder that the loop below overwrites. The school comes from the class, through the
        ' join of Matricula.Fk_Turma to Turma.Pk_Turma.
        Dim sql As String = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula, DALENSINOBASICO.Matricula.Columns.Fk_Aluno, DALENSINOBASICO.Matricula.Columns.DataMatricula,
                                      DALENSINOBASICO.Matricula.Columns.Fk_Nivel, DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia,
                                      DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao, DALENSINOBASICO.Turma.Columns.Fk_Escola,
                                      DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula, DALENSINOBASICO.Matricula.Columns.DataMatricula, DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula,
                                      DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante,
                                      DALENSINOBASICO.Matricula.Columns.AlunoComNEE, DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo, DALENSINOBASICO.Matricula.Columns.Cei,
                                      DALENSINOBASICO.Matricula.Columns.EscalaoAse, DALENSINOBASICO.Matricula.Columns.Aec,
                                      DALENSINOBASICO.Matricula.Columns.ReduzTurma,
                                      DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName, DALENSINOBASICO.Matricula.Columns.TemComputador,
                                      DALENSINOBASICO.Matricula.Columns.TemInternet, DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF, DALENSINOBASICO.Matricula.Columns.TransitaExtenso,
                                      "0 AS " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI) _
                                  .From(DALENSINOBASICO.Turma.Schema).InnerJoin(DALENSINOBASICO.Matricula.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn).BuildSqlStatement()

        ' The filters keep enrolments in the export year whose situation is not 8 or 9, whose date
        ' falls in the window, whose export flag is non-zero, and whose student is in the list.
        ' Ordering by student, then situation descending, groups each student's rows together with
        ' the higher situation codes first.
        sql &= "WHERE (" & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar) AND " &
            "(" & DALENSINOBASICO.Tables.Matricula & "." & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula &
            " NOT IN (8, 9)) AND (" & New UtilService().SQLIsBetweenParam(DALENSINOBASICO.Matricula.DataMatriculaColumn.QualifiedName,
                                                                        "dataInicioParaFiltro", "DataExportacao") &
            ") AND (" & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0)" &
            " AND (" & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (" & AlunosComplete.ToCsv() & "))" &
            " ORDER BY " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & ", " & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " DESC"
        ' The query runs against the basic-education database. The year and both window dates are
        ' bound as parameters, while the student ids are inlined in the SQL text.
        Dim matriculasBasico As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.APP_ENSINO_BASICO, sql,
                                                  InovarMais.Core.SQL.Parameter("AnoExportar", AnoExportar),
                                                  InovarMais.Core.SQL.Parameter("dataInicioParaFiltro", DataInicioParaFiltro.Date),
                                                  InovarMais.Core.SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))
        ' The columns must be writable, because later steps overwrite Fk_AvaliacaoMatricula,
        ' Fk_SituacaoDaMatricula and DataSituacaoDaMatricula in place.
        matriculasBasico.ColumnsAsReadOnly(False)


        'Get já retornou os dados, agora altera os dados de MISI para encaxar com o campo "fk_AvaliacaoMatricula"
        Dim strSql = "select A.* from M_Turma join M_Matricula on PK_Turma = FK_Turma join M_AvaliacaoMatriculaTurma A on PK_Turma = a.FK_Turma and PK_Matricula = A.FK_Matricula where AnoLectivo = @AnoExportar"
        ' Loads every assessment-class row for the year in one query, so each enrolment is matched
        ' in memory rather than with a query per row.
        Dim dtAvalicoesMISI As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.APP_ENSINO_BASICO, strSql,
                                                    InovarMais.Core.SQL.Parameter("AnoExportar", AnoExportar))

        For Each dr As DataRow In matriculasBasico.Rows
            ' Try falls back to 0 when the value is missing. The filter below would then look for
            ' enrolment 0 and class 0.
            Dim idMatricula = dr.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim idTurmaPrincipal = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)

            ' The match needs both the enrolment and its main class, so an assessment row stored
            ' against another class of the same enrolment is ignored.
            Dim DrsNo = dtAvalicoesMISI.Select(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Matricula & " = " & idMatricula & " AND " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Turma & " = " & idTurmaPrincipal)
            ' Rows with no match keep the 0 placeholder. When several rows match, only the first
            ' one returned by Select is used.
            If DrsNo.Length <> 0 Then
                Dim idAvaliacao = DrsNo.First().Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                dr(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula) = idAvaliacao
            End If
        Next
        ' Commits the assessment ids written above, so every row is in the unchanged state before
        ' the removals and rewrites that follow.
        matriculasBasico.AcceptChanges()
        matriculasBasico.UnNullify()

        'Verifica quantas matriculas do tipo "Não transita" existem. Remove as matrículas do tipo "Anuladas"  
        Dim dr4Remove() As DataRow = matriculasBasico.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 7")
        ' lIdMatriculaRemove and lIdAlunoValid both collect enrolment ids. lIdAlunoRemove collects
        ' student ids.
        Dim lIdMatriculaRemove As New List(Of Integer)
        Dim lIdAlunoRemove As New List(Of Integer)
        Dim lIdAlunoValid As New List(Of Integer)
        ' Each situation-7 enrolment dated before SharedVars.DataFinalPeriodoParaMT is marked for
        ' removal. Otherwise it is kept and converted later, and its student's situation-1 rows
        ' are marked for removal. A missing date defaults to 1 January 1900, so that enrolment
        ' falls before the cutoff and is dropped.
        For Each dr As DataRow In dr4Remove
            Dim idMatricula = dr.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim idAluno = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim dataSituacao = dr.Try(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))

            If dataSituacao < SharedVars.DataFinalPeriodoParaMT Then
                lIdMatriculaRemove.Add(idMatricula)
            Else
                lIdAlunoValid.Add(idMatricula)  ' Não Transita
                lIdAlunoRemove.Add(idAluno)
            End If
        Next


        'Alterar o parâmetro das situações das matrículas de 'Não Transita' para 'Transita' e mover a data
        ' PATCH: Remover todos os alunos com Status = TRANSITA para não dar duplicados:
        Dim drsTRANSITA() = matriculasBasico.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (-1, " & lIdAlunoRemove.ToCsv() & ") AND " &
                                                    DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = " & 1)
        ' Removes the situation-1 rows of students whose situation-7 enrolment is kept. This must
        ' happen before the conversion below, so each of those students ends with only the
        ' converted row as situation 1. The -1 keeps the IN list non-empty, and the loop walks the
        ' array returned by Select rather than Rows while it deletes.
        For Each dr As DataRow In drsTRANSITA
            matriculasBasico.Rows.Remove(dr)
        Next

        'Move todos os que tem parâmetro "não transita" para "Transita" a exportação tem um filtro e coloca a data para as aulas começarem
        Dim drs() = matriculasBasico.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & lIdAlunoValid.ToCsv() & ")")
        ' Turns each kept situation-7 enrolment into situation 1 and clears its situation date.
        ' For example, an enrolment dated after the cutoff is exported as situation 1 with an
        ' empty date.
        For Each dr In drs
            dr.Item(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula) = 1 'Transita
            dr.Item(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula) = DBNull.Value
        Next


        'Remove as matrículas do tipo "Não transita"  
        Dim dr2Remove() As DataRow = matriculasBasico.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & lIdMatriculaRemove.ToCsv() & ")")
        ' Drops the situation-7 enrolments dated before the cutoff. The -1 again only keeps the IN
        ' list non-empty.
        For Each dr As DataRow In dr2Remove
            matriculasBasico.Rows.Remove(dr)
        Next


        ' Applied again because the situation date was set to DBNull after the first call.
        matriculasBasico.UnNullify()
        Return matriculasBasico

    End Function

    Private Function GetMatriculasProfissional()
    End Function

    Private Function GetMatriculasEFA()
    End Function

    Private Function GetMatriculasRecorrente()
    End Function


    ''' <summary>
    ''' Returns one row per grade line of the given enrolments, holding period grades 1 to 3, the
    ''' MISI subject code and parameter, and any per-enrolment parameter. No year filter is applied,
    ''' and no -1 placeholder is added, so the IN list is exactly the ids passed in.
    ''' </summary>
    Private Function GetAvaliacoes(lIdMatricula As IEnumerable(Of Integer)) As DataTable

#Region "DOUSTM"
        Dim strSql As String = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                                                         DALENSINOBASICO.Matricula.Columns.Fk_Aluno,
                                                         DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal",
                                                         DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI,
                                                         DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI,
                                                         DALENSINOBASICO.Turma.Columns.Pk_Turma,
                                                         DALENSINOBASICO.Turma.Columns.Designacao,
                                                         DALENSINOBASICO.Turma.Columns.Fk_Ano,
                                                         DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P,
                                                         DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina) _
                                              .From(DALENSINOBASICO.Matricula.Schema) _
                                              .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn) _
                                              .LeftOuterJoin(DALENSINOBASICO.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn) _
                                              .InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn) _
                                              .InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn) _
                                              .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn) _
                                              .BuildSqlStatement()
#End Region
        ' Left join to LinhaCompCurricular, paired with the "is null" condition in the WHERE
        ' clause, keeps only grade lines that have no LinhaCompCurricular row.
        strSql &= " left outer join " & DALENSINOBASICO.Tables.LinhaCompCurricular & " on " & DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName
        ' Inner join on both the curricular matrix and the class. Grade lines whose offer has no
        ' MISI subject for that class drop out of the result.
        strSql &= " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName
        ' Left join on both the MISI subject and the enrolment, so ParametroDisciplina is null
        ' when the enrolment has no row for that subject.
        strSql &= " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName
        ' Besides the export flags, the filter drops improvement lines (a null flag counts as 0),
        ' lines in situation 5 or 8, and lines that have a LinhaCompCurricular row.
        strSql &= " Where " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ") And " &
                  DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " &
                  " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " &
                  " and isnull(" & DALENSINOBASICO.LinhaMatricula.Columns.MelhoriaSecundario & ", 0) = 0 " &
                  " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " not in (5, 8) " &
                  " and " & DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null"

        ' Takes no parameters, because the enrolment ids are inlined in the SQL text.
        Dim avaliacoes As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.APP_ENSINO_BASICO, strSql, InovarMais.Core.SQL.EmptyParam)

        avaliacoes.UnNullify()
        Return avaliacoes

    End Function
    ''' <summary>
    ''' Same columns and joins as GetAvaliacoes, but selected by student ids within the export year.
    ''' It does not exclude LinhaCompCurricular lines, improvement lines or situation 8; only line
    ''' situation 5 is dropped.
    ''' </summary>
    Private Function GetAvaliacoesDomestico(lIdAluno As IEnumerable(Of Integer)) As DataTable
#Region "DOUSTM"
        ' Ver DOU
        Dim strSql As String = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                                                         DALENSINOBASICO.Matricula.Columns.Fk_Aluno,
                                                         DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal",
                                                         DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI,
                                                         DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI,
                                                         DALENSINOBASICO.Turma.Columns.Pk_Turma,
                                                         DALENSINOBASICO.Turma.Columns.Designacao,
                                                         DALENSINOBASICO.Turma.Columns.Fk_Ano,
                                                         DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota1P,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota2P,
                                                         DALENSINOBASICO.LinhaMatriculaNota.Columns.Nota3P,
                                                         DALENSINOBASICO.DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina) _
                                              .From(DALENSINOBASICO.Matricula.Schema) _
                                              .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn) _
                                              .LeftOuterJoin(DALENSINOBASICO.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn) _
                                              .InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn) _
                                              .InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn) _
                                              .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn) _
                                              .BuildSqlStatement()
#End Region

        strSql &= " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName
        strSql &= " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName
        ' The year is bound through @AnoExportar, while the student ids are inlined as a
        ' comma-separated list.
        strSql &= " Where " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " In (" & lIdAluno.ToCsv() & ") And " &
                  DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar " &
                  " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " &
                  " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " &
                  " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5 "

        Dim avaliacoes As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.APP_ENSINO_BASICO, strSql, InovarMais.Core.SQL.Parameter("AnoExportar", AnoExportar))

        avaliacoes.UnNullify()
        Return avaliacoes

    End Function
    ''' <summary>
    ''' Maps each student id to an outcome code read from TransitaExtenso on that student's
    ''' non-situation-7 enrolments in the export year. DISTINCT applies to the student and text
    ''' pair, so a student whose enrolments carry different texts yields several rows. Each row
    ''' overwrites the previous entry, so the last row read decides the code.
    ''' </summary>
    Private Function GetAverbamentoDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, Integer)

        Dim dtSituacaoMatricula As DataTable = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno,
                                                                         DALENSINOBASICO.Matricula.Columns.TransitaExtenso) _
                                                              .From(DALENSINOBASICO.Matricula.Schema).InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn) _
                                                              .Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(AnoExportar) _
                                                              .And(DALENSINOBASICO.Matricula.Columns.Fk_Aluno).In(lIdAluno) _
                                                              .And(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula).IsNotEqualTo(7) _
                                                              .ExecuteDataSet().Tables(0)


        Dim rtn As New Dictionary(Of Integer, Integer)
        For Each dr As DataRow In dtSituacaoMatricula.Rows
            Dim idAluno As Integer = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim SituacaoMatricula As String = dr.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
            ' Any text that matches none of the cases keeps 5, the same code as "Não Aprovado".
            Dim TransitaEnum As Integer = 5
            ' Both sides are upper-cased, so the comparison ignores case. For example, "transita"
            ' becomes "TRANSITA" and yields 2.
            Select Case SituacaoMatricula.ToUpper
                Case "Transita".ToUpper : TransitaEnum = 2
                Case "Não Transita".ToUpper : TransitaEnum = 3
                Case "Aprovado".ToUpper : TransitaEnum = 4
                Case "Não Aprovado".ToUpper : TransitaEnum = 5
                Case "CERTIFICADO ESCOLAR".ToUpper : TransitaEnum = 12
                Case "EM PROC. AVALIAÇÃO".ToUpper : TransitaEnum = 10 'Novo 24-01-2022 Procedimento de avaliação
            End Select
            rtn(idAluno) = TransitaEnum
        Next

        Return rtn

    End Function

End Class
