' Part of Service2324 that reads exam grades, final grades, enrolment history and absence counts
' from the database for an export run. Results are mostly dictionaries keyed by the enrolment-line
' id (Pk_LinhaMatricula), so callers can look values up per subject line. GetNotasExame makes two
' passes into one dictionary, and the second pass overwrites what the first wrote for the same
' line. Queries are built with the Modelos DAL builder and then run through SQL.Q or
' ExecuteDataSet. The date-bounded methods read SharedVars.AnoExportar, DataInicioExportacao and
' DataExportacao, so these must be set before calling.
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports Modelos = InovarDal.DALENSINOBASICO
Imports InovarMais.Core

Partial Public Class Service2324

    ''' <summary>
    ''' Returns exam and final grades per enrolment line for the given enrolments. The first pass
    ''' derives them from the stored secondary-level grade columns. The second pass recomputes lines
    ''' of enrolments that appear in the first result, using RegistoExame records and ExamesService.
    ''' </summary>
    Private Function GetNotasExame(ByVal lIdMatricula As List(Of Int32)) As Dictionary(Of Int32, ClassificacaoExameEFinal)

        Dim dic As New Dictionary(Of Int32, ClassificacaoExameEFinal)
        Dim util As New InovarServices.GLOBAL_.UtilService

        '//Buscar as notas de exame e finais a todas as disciplinas dos alunos exportados

        Dim str = Modelos.DB.Select("DISTINCT " & Modelos.Matricula.Columns.Pk_Matricula,
                                    Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula,
                                    Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos,
                                    Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos,
                                    Modelos.LinhaMatriculaNotasSecundario.Columns.NotaCF,
                                    Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_Cfd).
           From(Modelos.Matricula.Schema).
           InnerJoin(Modelos.Turma.Pk_TurmaColumn, Modelos.Matricula.Fk_TurmaColumn).
           InnerJoin(Modelos.LinhaMatricula.Fk_MatriculaColumn, Modelos.Matricula.Pk_MatriculaColumn).
           InnerJoin(Modelos.OfertaTurno.Pk_OfertaTurnoColumn, Modelos.LinhaMatricula.Fk_OfertaTurnoColumn).
           InnerJoin(Modelos.OfertaCurricular.Pk_OfertaCurricularColumn, Modelos.OfertaTurno.Fk_OfertaCurricularColumn).
           InnerJoin(Modelos.MatrizCurricular.Pk_MatrizCurricularColumn, Modelos.OfertaCurricular.Fk_MatrizCurricularColumn).
           InnerJoin(Modelos.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, Modelos.LinhaMatricula.Pk_LinhaMatriculaColumn).
           InnerJoin(Modelos.LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn, Modelos.LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn).
           InnerJoin(Modelos.CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, Modelos.MatrizCurricular.Pk_MatrizCurricularColumn).BuildSqlStatement

        ' An empty IN () list is invalid SQL, so -1 is used instead, and the query then returns no
        ' rows.
        If lIdMatricula.Count > 0 Then
            str &= " Where " & Modelos.Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv & ")"
        Else
            str &= " Where " & Modelos.Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dt As DataTable = SQL.Q(, str)

        'Running para 17/18

        '//Percorrer disciplinas, guardar notas
        For Each rw As DataRow In dt.Rows

            ' Missing or null integer columns fall back to 0. Zero therefore counts as "no grade"
            ' in the rules below.
            Dim lmId As Int32 = rw.Try(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, CType(0, Int32))
            Dim nce1 As Int32 = rw.Try(Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, CType(0, Int32))
            Dim nce2 As Int32 = rw.Try(Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos, CType(0, Int32))
            Dim nf As Double = util.CDouble(rw.Try(Modelos.LinhaMatriculaNotasSecundario.Columns.NotaCF))
            Dim nfd As Double = util.CDouble(rw.Try(Modelos.LinhaMatriculaNotasSecundario.Columns.Nota_Cfd))
            ' The better of the two exam attempts is kept. For example, CE1 = 120 and CE2 = 145
            ' gives ne = 145.
            Dim ne As Int32 = If(nce1 > nce2, nce1, nce2)

            Dim notaExame As String = ""
            ' When an exam grade exists, the final grade is taken from Nota_Cfd alone, even if
            ' NotaCF is higher.
            If ne <> 0 Then
                notaExame = ne
                nf = nfd
            Else
                ' With no exam, the larger non-zero of NotaCF and Nota_Cfd is used. For example,
                ' NotaCF 14 and Cfd 16 give 16, while NotaCF 14 and Cfd 0 keep 14.
                If nf = 0 And nfd <> 0 Then nf = nfd
                If nf <> 0 And nfd <> 0 Then nf = If(nf > nfd, nf, nfd)
            End If

            ' A final grade of zero is exported as an empty string, not "0".
            Dim notaFinal As String = ""
            If nf <> 0 Then
                notaFinal = nf
            End If

            ' Indexer assignment rather than Add, so a repeated line id in the result keeps the
            ' last row instead of throwing.
            dic(lmId) = New ClassificacaoExameEFinal With {.NotaExame = notaExame, .NotaFinal = notaFinal}

        Next


        'Running para 16/17

        '//Se o aluno possui nota final numa disciplina, então devo levar na exportação também nota de exame (mesmo que inferior)

        Dim matriculasComNotas = dt.Distinct(Modelos.Matricula.Columns.Pk_Matricula)

        ' Keeps only the requested enrolments that returned at least one graded row in the first
        ' query. This limits the second pass to those enrolments.
        Dim lidLinhasRegime = From id In lIdMatricula
                              Where matriculasComNotas.Contains(id)
                              Distinct

        ' This query has no join to the grade tables, so it returns every subject line of the
        ' selected enrolments. Lines not present in the first result get added, and lines that
        ' were present get replaced.
        str = Modelos.DB.Select(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, Modelos.Matricula.Columns.Fk_Aluno, Modelos.MatrizCurricular.Columns.Fk_Disciplina,
                                Modelos.Turma.Columns.AnoLectivo, Modelos.Curso.Columns.Fk_NivelEnsino).
           From(Modelos.Matricula.Schema).
           InnerJoin(Modelos.Turma.Pk_TurmaColumn, Modelos.Matricula.Fk_TurmaColumn).
           InnerJoin(Modelos.LinhaMatricula.Fk_MatriculaColumn, Modelos.Matricula.Pk_MatriculaColumn).
           InnerJoin(Modelos.OfertaTurno.Pk_OfertaTurnoColumn, Modelos.LinhaMatricula.Fk_OfertaTurnoColumn).
           InnerJoin(Modelos.OfertaCurricular.Pk_OfertaCurricularColumn, Modelos.OfertaTurno.Fk_OfertaCurricularColumn).
           InnerJoin(Modelos.MatrizCurricular.Pk_MatrizCurricularColumn, Modelos.OfertaCurricular.Fk_MatrizCurricularColumn).
           InnerJoin(Modelos.Curso.Pk_CursoColumn, Modelos.MatrizCurricular.Fk_CursoColumn).BuildSqlStatement

        ' Same -1 guard as above, so an empty selection yields an empty table and the dictionary
        ' from the first pass is returned unchanged.
        If lidLinhasRegime.Count > 0 Then
            str &= " Where " & Modelos.Matricula.Columns.Pk_Matricula & " In (" & lidLinhasRegime.ToCsv & ")"
        Else
            str &= " Where " & Modelos.Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dtSec As DataTable = SQL.Q(, str)

        If dtSec.Rows.Count > 0 Then

            ' The school year is read from the first row only. Exam records are then loaded for
            ' that single year, so all selected enrolments are expected to share it.
            Dim anoLe As Int32 = dtSec.Rows(0).Try(Modelos.Turma.Columns.AnoLectivo, CType(0, Int32))

            ' Loads every RegistoExame of that year once. Each row below is then matched in memory
            ' rather than by a query per line.
            Dim historicos = New InovarDal.DALENSINOBASICO.RegistoExameCollection() _
                                    .Where(Modelos.RegistoExame.Columns.AnoLectivo, anoLe).Load().GetList()

            Dim servicoExames As New InovarServices.EnsinoBasico.ExamesService

            For Each rw As DataRow In dtSec.Rows
                Dim idLM As Int32 = rw.Try(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, CType(0, Int32))
                Dim aluno As Int32 = rw.Try(Modelos.Matricula.Columns.Fk_Aluno, CType(0, Int32))
                Dim disciplina As Int32 = rw.Try(Modelos.MatrizCurricular.Columns.Fk_Disciplina, CType(0, Int32))
                Dim nivelEnsino As Int32 = rw.Try(Modelos.Curso.Columns.Fk_NivelEnsino, CType(0, Int32))

                ' An exam record is matched by student and subject. Find returns the first match,
                ' so duplicates for the same pair are ignored.
                Dim regExame As Modelos.RegistoExame = historicos.Find(Function(_x) _x.Fk_Aluno = aluno AndAlso _x.Fk_Disciplina = disciplina)

                If IsNothing(regExame) Then

                    ' Without an exam record the final score is computed with empty phase grades,
                    ' and no exam grade is exported.
                    Dim finalScore As String = servicoExames.GetFinalScoreByLinhaMatricula("", "", False, nivelEnsino, False, idLM)

                    dic(idLM) = New ClassificacaoExameEFinal With {.NotaExame = "", .NotaFinal = finalScore}

                Else
                    Dim externo As Boolean = False

                    Dim nf1 As String = ""
                    Dim nf2 As String = ""
                    ' The higher of the two phase grades becomes the exported exam grade. A value
                    ' of zero or less is blanked on the next line.
                    Dim notaExame As String = If(regExame.NotaExame1Fase > regExame.NotaExame2Fase, regExame.NotaExame1Fase, regExame.NotaExame2Fase)

                    If notaExame <= 0 Then notaExame = ""

                    If Not regExame Is Nothing Then

                        ' From 2016 on, a phase is passed only when its HasValue flag is set.
                        ' Earlier years treat a negative grade as "no grade".
                        If anoLe >= 2016 Then
                            If regExame.NotaExame1FaseHasValue Then nf1 = regExame.NotaExame1Fase
                            If regExame.NotaExame2FaseHasValue Then nf2 = regExame.NotaExame2Fase
                        Else
                            nf1 = If(regExame.NotaExame1Fase < 0, "", regExame.NotaExame1Fase)
                            nf2 = If(regExame.NotaExame2Fase < 0, "", regExame.NotaExame2Fase)
                        End If

                        externo = regExame.AlunoExterno

                    End If

                    Dim finalScore As String = servicoExames.GetFinalScoreByLinhaMatricula(nf1, nf2, False, nivelEnsino, externo, idLM)
                    ' A numeric negative result from the exam service is blanked. Non-numeric text
                    ' is left as returned.
                    If IsNumeric(finalScore) AndAlso finalScore < 0 Then finalScore = ""

                    ' For a student flagged AlunoExterno both grades are exported empty, whatever
                    ' the service computed.
                    If externo Then
                        finalScore = ""
                        notaExame = ""
                    End If

                    dic(idLM) = New ClassificacaoExameEFinal With {.NotaExame = notaExame, .NotaFinal = finalScore}

                End If
            Next

        End If

        Return dic

    End Function

    ''' <summary>
    ''' Same exam-record lookup as the second pass of GetNotasExame, but selected by student and
    ''' limited to SharedVars.AnoExportar. Differences: lines without a record get two empty grades
    ''' without calling the exam service, a zero exam grade is kept, phases are always filtered by
    ''' sign (no 2016 rule), and external students and negative final scores are not blanked.
    ''' </summary>
    Private Function GetNotasExameDomestico(ByVal lIdAluno As List(Of Int32)) As Dictionary(Of Int32, ClassificacaoExameEFinal)

        Dim dic As New Dictionary(Of Int32, ClassificacaoExameEFinal)

        ' The student filter goes through the builder's In() instead of string concatenation. The
        ' year condition ties every row to the export year.
        Dim dtSec As DataTable = Modelos.DB.Select(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, Modelos.Matricula.Columns.Fk_Aluno, Modelos.MatrizCurricular.Columns.Fk_Disciplina, _
                                                   Modelos.Turma.Columns.AnoLectivo, Modelos.Curso.Columns.Fk_NivelEnsino).
                                  From(Modelos.Matricula.Schema).
                                  InnerJoin(Modelos.Turma.Pk_TurmaColumn, Modelos.Matricula.Fk_TurmaColumn).
                                  InnerJoin(Modelos.LinhaMatricula.Fk_MatriculaColumn, Modelos.Matricula.Pk_MatriculaColumn).
                                  InnerJoin(Modelos.OfertaTurno.Pk_OfertaTurnoColumn, Modelos.LinhaMatricula.Fk_OfertaTurnoColumn).
                                  InnerJoin(Modelos.OfertaCurricular.Pk_OfertaCurricularColumn, Modelos.OfertaTurno.Fk_OfertaCurricularColumn).
                                  InnerJoin(Modelos.MatrizCurricular.Pk_MatrizCurricularColumn, Modelos.OfertaCurricular.Fk_MatrizCurricularColumn).
                                  InnerJoin(Modelos.Curso.Pk_CursoColumn, Modelos.MatrizCurricular.Fk_CursoColumn).
                                  Where(Modelos.Matricula.Columns.Fk_Aluno).In(lIdAluno).
                                  And(Modelos.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet.Tables(0)

        If dtSec.Rows.Count > 0 Then

            ' The first row's year equals AnoExportar because of the filter above, so the exam
            ' records loaded match every row.
            Dim anoLe As Int32 = dtSec.Rows(0).Try(Modelos.Turma.Columns.AnoLectivo, CType(0, Int32))

            Dim historicos = New Modelos.RegistoExameCollection() _
                             .Where(Modelos.RegistoExame.Columns.AnoLectivo, anoLe).Load().GetList()

            Dim servicoExames As New InovarServices.EnsinoBasico.ExamesService

            For Each rw As DataRow In dtSec.Rows
                Dim idLM As Int32 = rw.Try(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, CType(0, Int32))
                Dim aluno As Int32 = rw.Try(Modelos.Matricula.Columns.Fk_Aluno, CType(0, Int32))
                Dim disciplina As Int32 = rw.Try(Modelos.MatrizCurricular.Columns.Fk_Disciplina, CType(0, Int32))
                Dim nivelEnsino As Int32 = rw.Try(Modelos.Curso.Columns.Fk_NivelEnsino, CType(0, Int32))

                Dim regExame As Modelos.RegistoExame = historicos.Find(Function(_x) _x.Fk_Aluno = aluno AndAlso _x.Fk_Disciplina = disciplina)

                ' Lines with no exam record still get an entry, so the result holds every returned
                ' line.
                If IsNothing(regExame) Then
                    dic(idLM) = New ClassificacaoExameEFinal With {.NotaExame = "", .NotaFinal = ""}
                    Continue For
                End If

                Dim externo As Boolean = False

                Dim nf1 As String = ""
                Dim nf2 As String = ""
                Dim notaExame As String = If(regExame.NotaExame1Fase > regExame.NotaExame2Fase, regExame.NotaExame1Fase, regExame.NotaExame2Fase)

                ' Only strictly negative values are blanked here, so an exam grade of 0 is
                ' exported as "0".
                If notaExame < 0 Then notaExame = ""

                If Not regExame Is Nothing Then

                    nf1 = If(regExame.NotaExame1Fase < 0, "", regExame.NotaExame1Fase)
                    nf2 = If(regExame.NotaExame2Fase < 0, "", regExame.NotaExame2Fase)

                    externo = regExame.AlunoExterno

                End If

                ' The service result is stored as returned, including negative or non-numeric
                ' text.
                Dim finalScore As String = servicoExames.GetFinalScoreByLinhaMatricula(nf1, nf2, False, nivelEnsino, externo, idLM)

                dic(idLM) = New ClassificacaoExameEFinal With {.NotaExame = notaExame, .NotaFinal = finalScore}

            Next

        End If

        Return dic
    End Function

    ''' <summary>
    ''' Returns one row per distinct student, level, enrolment and school year for all enrolments of
    ''' the given students dated on or before the export date. Repetition is decided later from this
    ''' table instead of in the initial query.
    ''' </summary>
    Private Function GetNumeroDeMatriculasAlunos(ByVal lIdAlunos As List(Of Int32)) As DataTable

        '//Vamos buscar todas as Matriculas de cada aluno uma vez que no final vamos decidir se o aluno é ou não repetente, em vez de na query inicial (dística)

        Dim str As String = Modelos.DB.Select("DISTINCT " & Modelos.Matricula.Columns.Fk_Aluno, Modelos.Matricula.Columns.Fk_Nivel, Modelos.Matricula.Columns.Pk_Matricula, Modelos.Turma.Columns.AnoLectivo).
            From(Modelos.Turma.Schema).InnerJoin(Modelos.Matricula.Fk_TurmaColumn, Modelos.Turma.Pk_TurmaColumn).BuildSqlStatement

        ' Adds -1 to the caller's own list when it is empty, so the IN clause stays valid. The
        ' caller's list keeps that entry afterwards.
        If lIdAlunos.Any = False Then lIdAlunos.Add(-1)


        ' The date comparison is produced by UtilService.SQLDateLessOrEqual against the
        ' @DataExportacao parameter. The parameter is bound below to the date part of
        ' SharedVars.DataExportacao.
        str &= " where " & Modelos.Matricula.Columns.Fk_Aluno & " in (" & lIdAlunos.ToCsv & ") " & _
                         "and " & New InovarServices.GLOBAL_.UtilService().SQLDateLessOrEqual(Modelos.Matricula.DataMatriculaColumn.QualifiedName, "@DataExportacao")

        Return SQL.Q(, str, SQL.Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date))

    End Function

    ''' <summary>
    ''' Counts absences of type 1 per enrolment line over all dates for the given enrolments. The
    ''' inner join and the filter leave lines with no such absence out of the dictionary, so callers
    ''' must treat a missing key as zero.
    ''' </summary>
    Private Function GetFaltasInjustificadasTotais(ByVal lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(, "SELECT " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & ", " & _
                       "COUNT(" & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & ") I " & _
                       "FROM " & Modelos.Tables.LinhaMatricula & " " & _
                       "JOIN " & Modelos.Tables.MatriculaFaltum & " ON " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & Modelos.MatriculaFaltum.Columns.Fk_LinhaMatricula & " " & _
                       "WHERE " & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 " & _
                       "AND " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & _
                       " GROUP BY " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula).ToDictionary(Of Int32, Int32)(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    ''' <summary>
    ''' Same as the total for type 1, but counts type 4 absences, with the count column named J.
    ''' </summary>
    Private Function GetFaltasJustificadasTotais(ByVal lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(, "SELECT " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & ", " & _
                       "COUNT(" & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & ") J " & _
                       "FROM " & Modelos.Tables.LinhaMatricula & " " & _
                       "JOIN " & Modelos.Tables.MatriculaFaltum & " ON " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & Modelos.MatriculaFaltum.Columns.Fk_LinhaMatricula & " " & _
                       "WHERE " & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & " = 4 " & _
                       "AND " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & _
                       " GROUP BY " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula).ToDictionary(Of Int32, Int32)(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Like the type 1 total, but only absences whose DataFalta lies between the export start and
    ''' end dates. Both bounds are inclusive and bound as date-only parameters.
    ''' </summary>
    Private Function GetFaltasInjustificadas(ByVal lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(, "SELECT " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & ", " & _
                       "COUNT(" & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & ") I " & _
                       "FROM " & Modelos.Tables.LinhaMatricula & " " & _
                       "JOIN " & Modelos.Tables.MatriculaFaltum & " ON " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & Modelos.MatriculaFaltum.Columns.Fk_LinhaMatricula & " " & _
                       "WHERE " & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 " & _
                       "AND " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & _
                       " AND " & Modelos.MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
                       " GROUP BY " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, _
                       SQL.Parameter(Of Date)("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), New Data.SqlClient.SqlParameter() {SQL.Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date)}).ToDictionary(Of Int32, Int32)(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    Private Function GetFaltasJustificadas(ByVal lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return SQL.Q(, "SELECT " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & ", " & _
                       "COUNT(" & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & ") J " & _
                       "FROM " & Modelos.Tables.LinhaMatricula & " " & _
                       "JOIN " & Modelos.Tables.MatriculaFaltum & " ON " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & Modelos.MatriculaFaltum.Columns.Fk_LinhaMatricula & " " & _
                       "WHERE " & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & " = 4 " & _
                       "AND " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & _
                       " AND " & Modelos.MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
                       " GROUP BY " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, _
                       SQL.Parameter(Of Date)("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), New Data.SqlClient.SqlParameter() {SQL.Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date)}).ToDictionary(Of Int32, Int32)(Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Counts type 1 absences in the export date range per student and vocational module rather
    ''' than per line. The key is built in SQL as student id, '#', module id; for example student
    ''' 512 and module 33 give "512#33".
    ''' </summary>
    Private Function GetFaltasInjustificadasModulos(ByVal lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of String, Int32)
        Return SQL.Q(, "SELECT CAST(" & Modelos.Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & Modelos.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR) ID , " & _
                       "COUNT(" & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & ") I " & _
                       "FROM " & Modelos.Tables.LinhaMatricula & " " & _
                       "JOIN " & Modelos.Tables.Matricula & " ON " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " = " & Modelos.Matricula.Columns.Pk_Matricula & " " & _
                       "JOIN " & Modelos.Tables.MatriculaFaltum & " ON " & Modelos.LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & Modelos.MatriculaFaltum.Columns.Fk_LinhaMatricula & " " & _
                       "WHERE " & Modelos.MatriculaFaltum.Columns.Fk_TipoFalta & " = 1 " & _
                       "AND " & Modelos.LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" & _
                       " AND " & Modelos.MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " & _
                       " GROUP BY " & Modelos.Matricula.Columns.Fk_Aluno & ", " & Modelos.MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, _
                       SQL.Parameter(Of Date)("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), New Data.SqlClient.SqlParameter() {SQL.Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date)}).ToDictionary(Of String, Int32)("ID", "I")
    End Function


End Class
