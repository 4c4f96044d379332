' Reads enrolment and grade data from the basic-education database for the year in
' SharedVars.AnoExportar, keeping only rows flagged for MISI export. GetMatriculasBasico returns
' one table of enrolments for the export year. In that table, each row carries its class
' evaluation id, and annulled enrolments are either dropped or turned back into active ones.
' GetAvaliacoes and GetAvaliacoesDomestico return per-subject grade rows, selected by enrolment
' ids or by student ids. GetAverbamentoDomestico turns each student's outcome text into a numeric
' code. Every method reads SharedVars (year, export date, period end, student/application map), so
' those values must be set before any call.
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data


Partial Public Class Service1920

    Function GetMatriculasBasico() As DataTable

        ' Lower bound of the enrolment-date filter, paired with SharedVars.DataExportacao as the
        ' upper bound; for AnoExportar 2019 the window is 2019-06-01 up to the export date.
        Dim dDataInicio = New Date(SharedVars.AnoExportar, 6, 1)


        '30-08-2020 
        Dim lIdAlunos = (From a In SharedVars.alunosPorAplicacao Where a.Value = AppItem.Académico Select a.Key).ToList
        ' With no academic students the CSV list would be empty and "IN ()" would be invalid SQL,
        ' so -1 keeps the list non-empty.
        If (Not lIdAlunos.Any()) Then lIdAlunos.Add(-1)


        Dim strSql As String


        ' The "0 AS Fk_AvaliacaoMatricula" column is a placeholder in every row, filled in from
        ' the evaluation table after the query runs.
        strSql = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Columns.DataMatricula, Matricula.Columns.Fk_Nivel, Matricula.Columns.EscalaoAbonoFamilia, Matricula.Columns.Fk_EncarregadoEducacao, Turma.Columns.Fk_Escola, Matricula.Columns.Fk_SituacaoDaMatricula, Matricula.Columns.DataMatricula, Matricula.Columns.DataSituacaoDaMatricula, Matricula.Columns.TrabalhadorEstudante, Matricula.Columns.AlunoComNEE, Matricula.Columns.CurriculoAlternativo, Matricula.Columns.Cei, Matricula.Columns.EscalaoAse, Matricula.Columns.Aec, Matricula.Columns.ReduzTurma, Matricula.Fk_TurmaColumn.QualifiedName, Matricula.Columns.TemComputador, Matricula.Columns.TemInternet, Matricula.Columns.DataConclusaoPIEF, Matricula.Columns.TransitaExtenso, "0 AS " & AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, Matricula.Columns.IDMatriculaMISI).From(Turma.Schema).InnerJoin(Matricula.Fk_TurmaColumn, Turma.Pk_TurmaColumn).BuildSqlStatement()

        ' Orders by student, then by situation descending, so each student's rows sit together
        ' with the highest situation code first.
        strSql &= "WHERE (" & Turma.Columns.AnoLectivo & " = @AnoExportar ) AND " _
            & "(" & DALENSINOBASICO.Tables.Matricula & "." & Matricula.Columns.Fk_SituacaoDaMatricula & " NOT IN " _
            & "(8, 9)) AND " _
                    & "(" & (New UtilService).SQLIsBetweenParam(Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataExportacao") & ")" _
                    & " AND (" & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0)" _
                    & " AND (" & Matricula.Columns.Fk_Aluno & " IN (" & lIdAlunos.ToCsv & "))" _
                    & " ORDER BY " & Matricula.Columns.Fk_Aluno & ", " & Matricula.Columns.Fk_SituacaoDaMatricula & " DESC"

        ' The three parameter names must match the @ names in the WHERE clause, including the two
        ' passed to SQLIsBetweenParam.
        Dim dtMatriculas As DataTable = SQL.Q(BdItem.EnsinoBasico, strSql, SQL.Parameter("AnoExportar", SharedVars.AnoExportar), SQL.Parameter("dataInicioParaFiltro", dDataInicio.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))

        ' Makes the columns writable so the loops below can set the evaluation id, situation and
        ' situation date.
        dtMatriculas.ColumnsAsReadOnly(False)


        'PRENCHER AVALIAÇÃO DE TURMA NA MATRICULA (PASSO1)


        Dim avaliacaoMatriculaQuery As String = "select A.* from M_Turma" &
       " join M_Matricula on PK_Turma = FK_Turma" &
       " join M_AvaliacaoMatriculaTurma A on PK_Turma = a.FK_Turma and PK_Matricula = A.FK_Matricula" &
       " where AnoLectivo = @AnoExportar"

        ' Loads every class evaluation link for the year in one query and matches it in memory,
        ' rather than querying once per enrolment.
        Dim dtAvaliacaoMatricula As DataTable = SQL.Q(BdItem.EnsinoBasico, avaliacaoMatriculaQuery, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))


        For Each dr As DataRow In dtMatriculas.Rows
            Dim idMatricula = dr.Try(Matricula.Columns.Pk_Matricula, 0)
            Dim idTurma = dr.Try(Matricula.Columns.Fk_Turma, 0)
            Dim idAvaliacaoMatricula = 0
            ' Matching needs both enrolment and class; with no match the placeholder stays 0, and
            ' with several matches only the first is used.
            Dim list = dtAvaliacaoMatricula.Select(AvaliacaoMatriculaTurma.Columns.Fk_Matricula & " = " & idMatricula & " AND " & AvaliacaoMatriculaTurma.Columns.Fk_Turma & " = " & idTurma)
            If (list.Length > 0) Then
                idAvaliacaoMatricula = list.First.Try(AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
                dr(AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula) = idAvaliacaoMatricula
            End If
        Next
        ' Commits the in-memory edits so the rows are no longer marked as modified.
        dtMatriculas.AcceptChanges()


        dtMatriculas.UnNullify()
        ' Remover anuladas que tenham vindo de transferida
        Dim drMatriculasAnuladas() = dtMatriculas.Select(Matricula.Columns.Fk_SituacaoDaMatricula & " = 7")
        Dim lMatriculasRemover As New List(Of Integer)
        Dim lAlunoRemover As New List(Of Integer)
        Dim lMatriculasCorrigirSituacao As New List(Of Integer)


        ' Situation 7 rows are sorted into two groups by their situation date. Rows dated before
        ' SharedVars.DataFinalPeriodoParaMT are dropped. Later rows are kept and set back to
        ' situation 1, while the same student's other situation 1 rows are removed.
        For Each drAno As DataRow In drMatriculasAnuladas

            Dim iIdMatricula = drAno.Try(Matricula.Columns.Pk_Matricula, 0)
            Dim iIdAluno = drAno.Try(Matricula.Columns.Fk_Aluno, 0)

            ' A missing situation date falls back to 1900-01-01, which is always before the
            ' cutoff, so such rows are removed.
            Dim matriculaDate = drAno.Try(Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1))

            ' For example, with a cutoff of 2020-03-31, an annulment dated 2020-02-10 is removed,
            ' and one dated 2020-05-04 is corrected.
            If matriculaDate < SharedVars.DataFinalPeriodoParaMT Then
                lMatriculasRemover.Add(iIdMatricula)
            Else
                lMatriculasCorrigirSituacao.Add(iIdMatricula)
                lAlunoRemover.Add(iIdAluno)
            End If


        Next
        '' Remover aluno que tenham matriculas posteriores


        Dim drAlunoRemover() = dtMatriculas.Select(Matricula.Columns.Fk_Aluno & " IN (-1, " & lAlunoRemover.ToCsv & ") AND " & Matricula.Columns.Fk_SituacaoDaMatricula & " = 1")
        ' This must run before the correction below: once the annulled rows are set to situation
        ' 1, this same filter would also remove them. The leading -1 keeps the IN list valid when
        ' no student qualifies.
        For Each drAno As DataRow In drAlunoRemover
            dtMatriculas.Rows.Remove(drAno)
        Next

        '' corrigir Matricula Maior ou igual
        Dim drMatriculasAlterarSituacao() = dtMatriculas.Select(Matricula.Columns.Pk_Matricula & " IN (-1, " & lMatriculasCorrigirSituacao.ToCsv & ")")
        ' The annulled enrolment becomes the student's active one, and its situation date is
        ' cleared.
        For Each drAno As DataRow In drMatriculasAlterarSituacao
            drAno(Matricula.Columns.Fk_SituacaoDaMatricula) = 1
            drAno(Matricula.Columns.DataSituacaoDaMatricula) = DBNull.Value
        Next


        ' Only situation 7 rows with an early date are in this list; the correction step left them
        ' unchanged.
        Dim drMatriculasRemover() = dtMatriculas.Select(Matricula.Columns.Pk_Matricula & " IN (-1, " & lMatriculasRemover.ToCsv & ")")

        For Each drAno As DataRow In drMatriculasRemover
            dtMatriculas.Rows.Remove(drAno)
        Next

        dtMatriculas.UnNullify()

        ' Rows were removed with Rows.Remove, so they are gone from the table rather than marked
        ' deleted.
        Return dtMatriculas


    End Function

    Private Function GetMatriculasProfissional()

    End Function

    Private Function GetMatriculasEFA()

    End Function

    Private Function GetMatriculasRecorrente()

    End Function 'ok


    ''' <summary>
    ''' Builds one row per enrolment line with its three period grades. The line is linked through
    ''' turn, curricular offer and class to the MISI subject row for that class and matrix.
    ''' Selection is by enrolment id only, with no year filter.
    ''' </summary>
    Private Function GetAvaliacoes(ByVal lIdMatricula As IEnumerable(Of Integer)) As DataTable

        Dim strSql As String = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal", DisciplinaTurmaMISI.Columns.CodigoMISI, DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, Turma.Columns.Pk_Turma, Turma.Columns.Designacao, Turma.Columns.Fk_Ano, LinhaMatricula.Columns.Pk_LinhaMatricula, LinhaMatriculaNota.Columns.Nota1P, LinhaMatriculaNota.Columns.Nota2P, LinhaMatriculaNota.Columns.Nota3P, DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina).From(Matricula.Schema).InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).LeftOuterJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(Turma.Pk_TurmaColumn, OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement

        ' Left join paired with the "is null" condition at the end, so any line that has a
        ' curricular-component record is excluded.
        strSql = strSql & " left outer join " & DALENSINOBASICO.Tables.LinhaCompCurricular & " on " & DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName
        ' Inner join: lines whose class and matrix have no MISI subject row are dropped.
        strSql = strSql & " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI &
                                " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName &
                                " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName

        ' Left join, so ParametroDisciplina is empty when the enrolment has no per-student subject
        ' parameter.
        strSql = strSql & " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        ' Ids are written into the SQL text, so the query needs no parameters. Improvement lines
        ' (MelhoriaSecundario not 0) and lines in situation 5 or 8 are left out.
        strSql = strSql & " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ")" _
            & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
            & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
            & " and isnull(" & DALENSINOBASICO.LinhaMatricula.Columns.MelhoriaSecundario & ", 0) = 0 " _
            & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " not in (5, 8) " _
            & " and " & DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null"


        ' EmptyParam is passed because nothing in strSql is parameterised.
        Dim result = SQL.Q(BdItem.EnsinoBasico, strSql, SQL.EmptyParam)
        result.UnNullify()

        Return result
    End Function

    ''' <summary>
    ''' Same columns and joins as GetAvaliacoes, but selected by student ids and the export year. It
    ''' has no curricular-component or improvement filter, and only line situation 5 is excluded.
    ''' </summary>
    Private Function GetAvaliacoesDomestico(ByVal lIdAluno As IEnumerable(Of Integer)) As DataTable

        Dim strSql As String = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Fk_TurmaColumn.QualifiedName & " AS TurmaPrincipal", DisciplinaTurmaMISI.Columns.CodigoMISI, DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, Turma.Columns.Pk_Turma, Turma.Columns.Designacao, Turma.Columns.Fk_Ano, LinhaMatricula.Columns.Pk_LinhaMatricula, LinhaMatriculaNota.Columns.Nota1P, LinhaMatriculaNota.Columns.Nota2P, LinhaMatriculaNota.Columns.Nota3P, DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina).From(Matricula.Schema).InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).LeftOuterJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(Turma.Pk_TurmaColumn, OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement

        strSql = strSql & " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI &
                                " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName &
                                " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName

        strSql = strSql & " left join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISIAluno & " ON " & DALENSINOBASICO.DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & DALENSINOBASICO.Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName

        strSql = strSql & " Where " & Matricula.Columns.Fk_Aluno & " In (" & lIdAluno.ToCsv() & ")" _
                                & " And " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar " _
            & " And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
            & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 " _
                                & " And " & DALENSINOBASICO.LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5 "

        ' @AnoExportar is the only parameter; student ids are inlined in the WHERE clause.
        Dim result = SQL.Q(BdItem.EnsinoBasico, strSql, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))
        result.UnNullify()

        Return result
    End Function 'ok


    ''' <summary>
    ''' Maps each student to a numeric outcome code built from TransitaExtenso, looking only at
    ''' export-year enrolments that are not in situation 7.
    ''' </summary>
    Private Function GetAverbamentoDomestico(ByVal lIdAluno As List(Of Integer)) As Dictionary(Of Integer, Integer)

        Dim dtExtenso = DB.Select("DISTINCT " & Matricula.Columns.Fk_Aluno, Matricula.Columns.TransitaExtenso) _
            .From(Matricula.Schema) _
            .InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn) _
            .Where(Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
            .And(Matricula.Columns.Fk_Aluno).In(lIdAluno) _
            .And(Matricula.Columns.Fk_SituacaoDaMatricula).IsNotEqualTo(7) _
            .ExecuteDataSet().Tables(0)

        Dim dicAverbamento As New Dictionary(Of Integer, Integer)

        For Each dr As DataRow In dtExtenso.Rows

            Dim IdAluno = dr.Try(Matricula.Columns.Fk_Aluno, 0)
            Dim value = dr.Try(Matricula.Columns.TransitaExtenso)

            ' Text that matches none of the cases keeps 5, the same code as "Não Aprovado".
            Dim re As Integer = 5

            ' Both sides are upper-cased, so matching ignores case; "transita" becomes "TRANSITA"
            ' and yields 2.
            Select Case value.ToUpper
                Case "Transita".ToUpper
                    re = 2
                Case "Não Transita".ToUpper
                    re = 3
                Case "Aprovado".ToUpper
                    re = 4
                Case "Não Aprovado".ToUpper
                    re = 5
                Case "CERTIFICADO ESCOLAR".ToUpper
                    re = 12
                Case "EM PROC. AVALIAÇÃO".ToUpper
                    re = 10

            End Select

            ' Indexer assignment means that when a student has several distinct texts, the last
            ' row read decides the code.
            dicAverbamento(IdAluno) = re
        Next
        Return dicAverbamento

    End Function


End Class
