' Builds the enrolment and grade tables for a MISI export of the school year in
' SharedVars.AnoExportar, reading from the basic-education database. GetMatriculasBasico selects
' the year's enrolments for students flagged for the Basico application. It attaches each
' enrolment's evaluation link and collapses a student's situation-7 enrolment with their
' situation-1 ones into a single row. GetAvaliacoes and GetAvaliacoesDomestico return per-subject
' grade rows for a set of enrolments or students. GetAverbamentoDomestico turns each student's
' TransitaExtenso text into a numeric outcome code.
Imports ExportacaoMISI.MISIEstruturas
Imports InovarDal
Imports InovarServices
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections

Partial Public Class Service2425

    ''' <summary>
    ''' Returns one row per exported enrolment. Fk_AvaliacaoMatricula holds the matching evaluation
    ''' id, or 0 when none exists, and situation-7 enrolments have been reconciled with the
    ''' student's other rows.
    ''' </summary>
    Public Function GetMatriculasBasico() As DataTable
        ' 1 June of the export year is the lower bound of the DataMatricula window, and
        ' SharedVars.DataExportacao is the upper bound.
        Dim dataInicioParaFiltro As New DateTime(SharedVars.AnoExportar, 6, 1)
        Dim alunosDoAno = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = AppItem.Basico).ToList
        Dim lAluno = alunosDoAno.Select(Function(f) f.Key).ToList
        ' A student list with no entries would leave the IN clause below empty, so -1 is added to
        ' keep the SQL valid.
        If Not lAluno.Any Then
            lAluno.Add(-1)
        End If

        ' The "0 AS Fk_AvaliacaoMatricula" column adds a zero-filled slot to every row, and the
        ' loop below overwrites it when an evaluation is found.
        Dim strSql = DALENSINOBASICO.DB.Select(
            New String() {
                "DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                DALENSINOBASICO.Matricula.Columns.Fk_Aluno,
                DALENSINOBASICO.Matricula.Columns.DataMatricula,
                DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                DALENSINOBASICO.Matricula.Columns.EscalaoAbonoFamilia,
                DALENSINOBASICO.Matricula.Columns.Fk_EncarregadoEducacao,
                DALENSINOBASICO.Turma.Columns.Fk_Escola,
                DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula,
                DALENSINOBASICO.Matricula.Columns.DataMatricula,
                DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula,
                DALENSINOBASICO.Matricula.Columns.TrabalhadorEstudante,
                DALENSINOBASICO.Matricula.Columns.AlunoComNEE,
                DALENSINOBASICO.Matricula.Columns.CurriculoAlternativo,
                DALENSINOBASICO.Matricula.Columns.Cei,
                DALENSINOBASICO.Matricula.Columns.EscalaoAse,
                DALENSINOBASICO.Matricula.Columns.Aec,
                DALENSINOBASICO.Matricula.Columns.ReduzTurma,
                DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName,
                DALENSINOBASICO.Matricula.Columns.TemComputador,
                DALENSINOBASICO.Matricula.Columns.TemInternet,
                DALENSINOBASICO.Matricula.Columns.DataConclusaoPIEF,
                DALENSINOBASICO.Matricula.Columns.TransitaExtenso,
                "0 AS " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula,
                DALENSINOBASICO.Matricula.Columns.IDMatriculaMISI}).From(DALENSINOBASICO.Turma.Schema).
                    InnerJoin(DALENSINOBASICO.Matricula.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn).BuildSqlStatement

        ' Only the export year's classes count, situations 8 and 9 are excluded and the student
        ' must be flagged for export. Ordering by student and then situation descending keeps each
        ' student's enrolments together, with the higher situation codes first.
        strSql &= "WHERE (" & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar) AND (" & DALENSINOBASICO.Tables.Matricula & "." & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " NOT IN (8, 9)) AND (" & New GLOBAL_.UtilService().SQLIsBetweenParam(DALENSINOBASICO.Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataExportacao") & ") AND (" & _
                   DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0) AND (" & _
                   DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (" & lAluno.ToCsv & ")) ORDER BY " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & ", " & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " DESC"


        Dim dt = SQL.Q(BdItem.InovarDalEnsinoBasico, strSql, SQL.Parameter("AnoExportar", SharedVars.AnoExportar), SQL.Parameter("dataInicioParaFiltro", dataInicioParaFiltro.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))
        ' Called with False before the loop below writes into Fk_AvaliacaoMatricula and the later
        ' code edits situation columns.
        Extensions.ColumnsAsReadOnly(dt, False)

        Dim dtavAluno As DataTable
        ' All evaluation links for the year are loaded in one query and matched in memory, which
        ' avoids one query per enrolment.
        strSql = "select A.* from M_Turma join M_Matricula on PK_Turma = FK_Turma join M_AvaliacaoMatriculaTurma A on PK_Turma = a.FK_Turma and PK_Matricula = A.FK_Matricula where AnoLectivo = @AnoExportar"
        dtavAluno = SQL.Q(BdItem.InovarDalEnsinoBasico, strSql, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))

        For Each dr As DataRow In dt.Rows
            Dim idMat = dr.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim idTurma = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)

            ' The match uses both enrolment and class, so an evaluation recorded for the same
            ' enrolment in another class is not picked up.
            Dim drs() As DataRow = dtavAluno.Select(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Matricula & " = " & idMat & " AND " & DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_Turma & " = " & idTurma)
            ' Length is converted to Boolean, so any match counts, and only the first matched row
            ' supplies the evaluation id.
            If drs.Length Then
                Dim idavmat = drs.First.Try(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                dr(DALENSINOBASICO.AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula) = idavmat
            End If
        Next
        dt.AcceptChanges()
        dt.UnNullify()

        ' Situation-7 rows are split by DataSituacaoDaMatricula against
        ' SharedVars.DataFinalPeriodoParaMT. Rows dated before the cutoff are dropped, and rows
        ' dated on or after it replace the student's situation-1 rows.
        Dim drsAR() As DataRow = dt.Select(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 7")
        Dim matProxTurma As New List(Of Integer)
        Dim lIdAlunoAR As New List(Of Integer)
        Dim lIdMatriculaAR As New List(Of Integer)
        For Each drAR In drsAR
            Dim idMatricula = drAR.Try(DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)
            Dim idAluno = drAR.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            ' A missing date defaults to 1900-01-01, which falls before the cutoff, so that
            ' enrolment goes to the removal list.
            If drAR.Try(Of DateTime)(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula, New DateTime(1900, 1, 1)) < SharedVars.DataFinalPeriodoParaMT Then
                matProxTurma.Add(idMatricula)
            Else
                lIdMatriculaAR.Add(idMatricula)
                lIdAlunoAR.Add(idAluno)
            End If
        Next

        'Remover as anteriores a atual (as matrículas de AR)
        Dim drsRemover() As DataRow = dt.Select(DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " IN (-1, " & lIdAlunoAR.ToCsv & ") AND " & DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula & " = 1")
        ' This must run before the reset below. Otherwise the situation-7 rows just changed to 1
        ' would also match and be removed. Example: student 10 has enrolment 100 in situation 1
        ' and enrolment 101 in situation 7 dated after the cutoff. Enrolment 100 is removed here,
        ' and 101 then becomes situation 1.
        For Each dr In drsRemover
            dt.Rows.Remove(dr)
        Next

        ' The kept situation-7 enrolments are reported as situation 1, and their situation date is
        ' cleared.
        drsRemover = dt.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & lIdMatriculaAR.ToCsv & ")")
        For Each dr In drsRemover
            dr(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula) = 1
            dr(DALENSINOBASICO.Matricula.Columns.DataSituacaoDaMatricula) = DBNull.Value
        Next

        ' Situation-7 enrolments dated before the cutoff are removed outright. The student's
        ' situation-1 rows stay, because that student was never added to lIdAlunoAR.
        drsRemover = dt.Select(DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " IN (-1, " & matProxTurma.ToCsv & ")")
        For Each dr In drsRemover
            dt.Rows.Remove(dr)
        Next

        ' Runs again because the reset above wrote DBNull into DataSituacaoDaMatricula.
        dt.UnNullify

        Return dt
    End Function

    Private Function GetMatriculasProfissional()

        Return Nothing

    End Function

    Private Function GetMatriculasEFA()

        Return Nothing

    End Function

    Private Function GetMatriculasRecorrente()
        Return Nothing

    End Function


    ''' <summary>
    ''' Returns one row per enrolment line and MISI subject, with the three period grades and the
    ''' student-specific ParametroDisciplina when one exists. TurmaPrincipal is the enrolment's own
    ''' class, while Pk_Turma is the class that offers the line.
    ''' </summary>
    Private Function GetAvaliacoes(lIdMatricula As IEnumerable(Of Integer)) As DataTable


        Dim strSql = DALENSINOBASICO.DB.Select(
                "DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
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
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement

        ' This left join, together with the "is null" test in the WHERE clause, keeps only lines
        ' that have no LinhaCompCurricular row.
        strSql &= " left outer join " & DALENSINOBASICO.Tables.LinhaCompCurricular & " on " & DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName


        ' A subject row must exist for both the curricular matrix and the class of the offer, so
        ' lines without a MISI subject mapping drop out.
        strSql &= " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName

        ' Joining on both the subject and the enrolment gives at most the student's own parameter,
        ' and the value stays null when none is recorded.
        strSql &= " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName _
            & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        ' Lines marked MelhoriaSecundario (null counts as 0) are excluded, as are lines in
        ' situations 5 and 8. Both the subject and the student must be flagged for export.
        strSql &= " Where " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv & ")" _
               & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
               & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
               & " and isnull(" & DALENSINOBASICO.LinhaMatricula.Columns.MelhoriaSecundario & ", 0) = 0 " _
               & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " not in (5, 8) " _
               & " and " & DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null"

        ' The ids are written into the SQL as text, so this query passes no parameters.
        Dim dt = SQL.Q(BdItem.InovarDalEnsinoBasico, strSql, SQL.EmptyParam)
        dt.UnNullify

        Return dt
    End Function


    ''' <summary>
    ''' Same columns and joins as GetAvaliacoes, but filtered by student and export year. Only line
    ''' situation 5 is excluded, and rows are kept even when a LinhaCompCurricular or
    ''' MelhoriaSecundario flag exists.
    ''' </summary>
    Private Function GetAvaliacoesDomestico(lIdAluno As IEnumerable(Of Integer)) As DataTable


        Dim strSql = DALENSINOBASICO.DB.Select(
                "DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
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
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement


        strSql &= " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName

        strSql &= " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName _
            & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName _
            & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        ' Because the filter is on students, every enrolment a student has in the year is
        ' included, not only a chosen list of enrolments.
        strSql &= " Where " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " In (" & lIdAluno.ToCsv & ")" _
               & " And " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar " _
               & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
               & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
               & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5 "

        ' AnoExportar is the only bound parameter. The student ids are written into the SQL as
        ' text.
        Dim dt = SQL.Q(BdItem.InovarDalEnsinoBasico, strSql, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))
        dt.UnNullify

        Return dt
    End Function

    ''' <summary>
    ''' Maps each student to an outcome code from TransitaExtenso, using the year's enrolments that
    ''' are not in situation 7.
    ''' </summary>
    Private Function GetAverbamentoDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, Integer)

        ' DISTINCT on student and text can still return several rows for one student when their
        ' enrolments hold different texts.
        Dim dt = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno, DALENSINOBASICO.Matricula.Columns.TransitaExtenso) _
            .From(DALENSINOBASICO.Matricula.Schema) _
            .InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn) _
             .Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
             .And(DALENSINOBASICO.Matricula.Columns.Fk_Aluno).In(lIdAluno) _
             .And(DALENSINOBASICO.Matricula.Columns.Fk_SituacaoDaMatricula).IsNotEqualTo(7) _
            .ExecuteDataSet().Tables(0)

        ' A later row for the same student overwrites an earlier one, so the last row in the
        ' result decides the code.
        Dim dicAverbamento As New Dictionary(Of Integer, Integer)

        For Each drAlunoMat As DataRow In dt.Rows
            Dim idAluno = drAlunoMat.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim strAverbamento = drAlunoMat.Try(DALENSINOBASICO.Matricula.Columns.TransitaExtenso)
            ' Any text not matched below, including an empty one, keeps the default 5, which is
            ' the same code as "Não Aprovado".
            Dim idAverbamento = 5
            ' Both sides are upper-cased, so the match ignores case. For example, "transita"
            ' becomes "TRANSITA", matches the first case and gives 2.
            Select Case strAverbamento.ToUpper
                Case "Transita".ToUpper
                    idAverbamento = 2
                Case "Não Transita".ToUpper
                    idAverbamento = 3
                Case "Aprovado".ToUpper
                    idAverbamento = 4
                Case "Não Aprovado".ToUpper
                    idAverbamento = 5
                Case "CERTIFICADO ESCOLAR".ToUpper
                    idAverbamento = 12
                Case "EM PROC. AVALIAÇÃO".ToUpper
                    idAverbamento = 10
            End Select
            ' The indexer adds the student if missing or replaces the existing code, so duplicate
            ' students do not throw.
            dicAverbamento(idAluno) = idAverbamento
        Next


        Return dicAverbamento
    End Function

End Class
