' Builds per-enrolment-line exam and final grade values and absence counts for an export, reading
' the Inovar database through SQL strings and the query builder. GetNotasExame first reads grades
' from secondary grade rows. For enrolments that yield no such row, it falls back to the year's
' RegistoExame records and the exams service. GetNotasExameDomestico runs only that fallback, for
' students in SharedVars.AnoExportar. The absence helpers count MatriculaFaltum rows per
' LinhaMatricula key, or per student and module, and some read the SharedVars export dates, which
' must be set first.
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports System.Runtime.CompilerServices
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports System.Data.SqlClient
Imports InovarDal.DALENSINOBASICO
Imports InovarDal

Partial Public Class Service1920

    ''' <summary>
    ''' Returns a map from LinhaMatricula key to exam and final grade strings, where an empty string
    ''' means no value. Lines reachable through the secondary grade tables are filled from those
    ''' rows. The remaining enrolments are resolved later from exam records.
    ''' </summary>
    Private Function GetNotasExame(lIdMatricula As List(Of Integer)) As Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim dictNotas As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim gs As New InovarServices.GLOBAL_.UtilService
        Dim sSql = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula,
                              LinhaMatricula.Columns.Pk_LinhaMatricula,
                              LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos,
                              LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos,
                              LinhaMatriculaNotasSecundario.Columns.NotaCF,
                              LinhaMatriculaNotasSecundario.Columns.Nota_Cfd
                        ).From(Matricula.Schema).
                        InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).
                        InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).
                        InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).
                        InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).
                        InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).
                        InnerJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).
                        InnerJoin(LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn, LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn).
                        InnerJoin(CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, MatrizCurricular.Pk_MatrizCurricularColumn).
                        BuildSqlStatement()
        ' An empty id list would produce "IN ()", which is not valid SQL, so -1 keeps the clause
        ' well formed.
        If lIdMatricula.Count > 0 Then
            sSql &= " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ")"
        Else
            sSql &= " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dt = SQL.Q(BdItem.InovarDb, sSql)
        For Each dr As DataRow In dt.Rows
            ' Missing or null columns fall back to 0 through Try, so a 0 below means "no grade" as
            ' well as a real zero.
            Dim idLm As Integer = dr.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
            Dim nota1fase As Integer = dr.Try(LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, 0)
            Dim nota2fase As Integer = dr.Try(LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos, 0)
            Dim notaCF As Double = gs.CDouble(dr.Try(LinhaMatriculaNotasSecundario.Columns.NotaCF))
            Dim notaCFD As Double = gs.CDouble(dr.Try(LinhaMatriculaNotasSecundario.Columns.Nota_Cfd))

            ' The exam grade is the higher of the two phase scores, for example 120 and 145 give
            ' 145.
            Dim notaExame As Integer = If(nota1fase > nota2fase, nota1fase, nota2fase)

            Dim sNotaExame As String = ""
            Dim sNotaFinal As String = ""

            ' When an exam exists, the final grade is taken from the Cfd column alone, whatever
            ' NotaCF held.
            If notaExame <> 0 Then
                sNotaExame = notaExame
                notaCF = notaCFD
            Else
                ' Without an exam, a zero CF takes the Cfd value. When both are non-zero the
                ' larger wins, for example CF 14.0 and Cfd 15.5 give 15.5.
                If notaCF = 0 And notaCFD <> 0 Then
                    notaCF = notaCFD
                End If

                If notaCF <> 0 And notaCFD <> 0 Then
                    notaCF = If(notaCF > notaCFD, notaCF, notaCFD)
                End If
            End If

            ' A zero final grade is left as an empty string rather than "0".
            If notaCF <> 0 Then
                sNotaFinal = notaCF
            End If

            ' Item assignment overwrites earlier entries, so if the joins return several rows for
            ' one line, the last row read decides its grades.
            dictNotas.Item(idLm) = New ClassificacaoExameEFinal With {
                    .NotaExame = sNotaExame,
                    .NotaFinal = sNotaFinal
                    }
        Next

        ' Collects the enrolment ids that produced rows above. Ids left over had no secondary
        ' grade rows and need the exam-record path.
        Dim dtDistinct = dt.Distinct(Matricula.Columns.Pk_Matricula)
        Dim lIdsMatriculasRestantes = lIdMatricula.Where(Function(x) Not dtDistinct.Any(Function(nx) nx = x)).Distinct

        ' This query has no join to the grade tables, so it returns every line of the leftover
        ' enrolments with the student, discipline, year and level needed to match exam records.
        sSql = DB.Select(LinhaMatricula.Columns.Pk_LinhaMatricula, Matricula.Columns.Fk_Aluno, MatrizCurricular.Columns.Fk_Disciplina, Turma.Columns.AnoLectivo, Curso.Columns.Fk_NivelEnsino).
                                From(Matricula.Schema).
                                InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).
                                InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).
                                InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).
                                InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).
                                InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).
                                InnerJoin(Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn).
                                BuildSqlStatement()
        If lIdsMatriculasRestantes.Count > 0 Then
            sSql &= " Where " & Matricula.Columns.Pk_Matricula & " In (" & (lIdsMatriculasRestantes).ToCsv() & ")"
        Else
            sSql &= " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dtExames = SQL.Q(BdItem.InovarDb, sSql)

        If dtExames.Rows.Count > 0 Then
            ' The academic year comes from the first row only, so all leftover enrolments are
            ' assumed to share one year. Exam records for that year are loaded once and searched
            ' in memory per row.
            Dim anoLect As Integer = dtExames.Rows(0).Try(Turma.Columns.AnoLectivo, 0)
            Dim lRegistosExames = (New RegistoExameCollection).Where(RegistoExame.Columns.AnoLectivo, anoLect).Load.GetList
            Dim exameService = New InovarServices.EnsinoBasico.ExamesService
            For Each dr As DataRow In dtExames.Rows
                Dim idLm As Integer = dr.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim idAluno As Integer = dr.Try(Matricula.Columns.Fk_Aluno, 0)
                Dim idDisc As Integer = dr.Try(MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim idNivel As Integer = dr.Try(Curso.Columns.Fk_NivelEnsino, 0)

                ' An exam record is matched by student and discipline. Find returns the first
                ' match, or Nothing when there is none.
                Dim reg = lRegistosExames.Find(Function(x) x.Fk_Aluno = idAluno AndAlso x.Fk_Disciplina = idDisc)
                If reg Is Nothing Then
                    ' With no exam record, the service still computes a final score from empty
                    ' phase grades, and the exam grade stays blank.
                    Dim sClassFinal = exameService.GetFinalScoreByLinhaMatricula("", "", False, idNivel, False, idLm)
                    dictNotas(idLm) = New ClassificacaoExameEFinal With {
                                .NotaExame = "",
                                .NotaFinal = sClassFinal
                            }
                Else
                    Dim bAlunoExterno = False
                    Dim sNotaExame1Fase = ""
                    Dim sNotaExame2Fase = ""
                    ' The larger phase grade is converted to a string. The next line compares that
                    ' string with 0 numerically, so zero or negative grades become empty.
                    Dim sNotaExame As String = If(reg.NotaExame1Fase > reg.NotaExame2Fase, reg.NotaExame1Fase, reg.NotaExame2Fase)
                    If sNotaExame <= 0 Then sNotaExame = ""

                    If reg Is Nothing = False Then

                        ' From 2016 on, a phase grade is passed only when its HasValue flag is
                        ' set. For earlier years, negative grades become empty, for example -1
                        ' becomes "" while 0 is passed as "0".
                        If anoLect >= 2016 Then
                            If reg.NotaExame1FaseHasValue Then
                                sNotaExame1Fase = reg.NotaExame1Fase
                            End If
                            If reg.NotaExame2FaseHasValue Then
                                sNotaExame2Fase = reg.NotaExame2Fase
                            End If
                        Else
                            sNotaExame1Fase = If(reg.NotaExame1Fase < 0, "", reg.NotaExame1Fase)
                            sNotaExame2Fase = If(reg.NotaExame2Fase < 0, "", reg.NotaExame2Fase)
                        End If
                        bAlunoExterno = reg.AlunoExterno
                    End If

                    Dim sClassFinal = exameService.GetFinalScoreByLinhaMatricula(sNotaExame1Fase, sNotaExame2Fase, False, idNivel, bAlunoExterno, idLm)
                    ' A numeric negative final score from the service is treated as no score.
                    If IsNumeric(sClassFinal) AndAlso sClassFinal < 0 Then sClassFinal = ""
                    ' External students get both grades blanked after the service call, even
                    ' though the flag was also passed to it.
                    If bAlunoExterno Then
                        sClassFinal = ""
                        sNotaExame = ""
                    End If
                    dictNotas(idLm) = New ClassificacaoExameEFinal With {
                                .NotaExame = sNotaExame,
                                .NotaFinal = sClassFinal
                            }
                End If
            Next

        End If

        Return dictNotas

    End Function

    ''' <summary>
    ''' Mirrors the fallback path of GetNotasExame, but selects lines by student id for
    ''' SharedVars.AnoExportar using the query builder. Despite its name, sSql holds the first
    ''' result table.
    ''' </summary>
    Private Function GetNotasExameDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim dictNotas As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim sSql = DB.Select(LinhaMatricula.Columns.Pk_LinhaMatricula, Matricula.Columns.Fk_Aluno, MatrizCurricular.Columns.Fk_Disciplina, Turma.Columns.AnoLectivo, Curso.Columns.Fk_NivelEnsino).
                            From(Matricula.Schema).
                        InnerJoin(Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).
                        InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).
                        InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).
                        InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).
                        InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).
                        InnerJoin(Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn).
                        Where(Matricula.Columns.Fk_Aluno).In(lIdAluno).
                        And(Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet.Tables(0)
        ' As in GetNotasExame, the first row's year selects which exam records are loaded.
        If sSql.Rows.Count > 0 Then
            Dim anoLect As Integer = sSql.Rows(0).Try(Turma.Columns.AnoLectivo, 0)
            Dim lRegistosExames = (New RegistoExameCollection).Where(RegistoExame.Columns.AnoLectivo, anoLect).Load.GetList
            Dim exameService = New InovarServices.EnsinoBasico.ExamesService
            For Each dr As DataRow In sSql.Rows
                Dim idLm As Integer = dr.Try(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim idAluno As Integer = dr.Try(Matricula.Columns.Fk_Aluno, 0)
                Dim idDisc As Integer = dr.Try(MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim idNivel As Integer = dr.Try(Curso.Columns.Fk_NivelEnsino, 0)

                Dim reg = lRegistosExames.Find(Function(x) x.Fk_Aluno = idAluno AndAlso x.Fk_Disciplina = idDisc)
                If reg Is Nothing Then
                    ' Unlike GetNotasExame, a line with no exam record gets both grades empty, and
                    ' the service is not called.
                    dictNotas(idLm) = New ClassificacaoExameEFinal With {
                                .NotaExame = "",
                                .NotaFinal = ""
                            }
                Else
                    Dim bAlunoExterno = False
                    Dim sNotaExame1Fase = ""
                    Dim sNotaExame2Fase = ""
                    Dim sNotaExame As String = If(reg.NotaExame1Fase > reg.NotaExame2Fase, reg.NotaExame1Fase, reg.NotaExame2Fase)
                    ' Only negative values are cleared here, so a zero exam grade stays "0",
                    ' unlike the <= 0 test in GetNotasExame.
                    If sNotaExame < 0 Then sNotaExame = ""
                    If reg Is Nothing = False Then sNotaExame1Fase = If(reg.NotaExame1Fase < 0, "", reg.NotaExame1Fase)
                    If reg Is Nothing = False Then sNotaExame2Fase = If(reg.NotaExame2Fase < 0, "", reg.NotaExame2Fase)
                    If reg Is Nothing = False Then bAlunoExterno = reg.AlunoExterno

                    ' The service result is stored as returned. Negative scores and external
                    ' students are not blanked here.
                    Dim sClassFinal = exameService.GetFinalScoreByLinhaMatricula(sNotaExame1Fase, sNotaExame2Fase, False, idNivel, bAlunoExterno, idLm)

                    dictNotas(idLm) = New ClassificacaoExameEFinal With {
                                .NotaExame = sNotaExame,
                                .NotaFinal = sClassFinal
                            }
                End If
            Next
        End If

        Return dictNotas
    End Function

    ''' <summary>
    ''' Returns one row per distinct student, level, enrolment and academic year for enrolments
    ''' dated on or before SharedVars.DataExportacao, with the time of day dropped.
    ''' </summary>
    Private Function GetNumeroDeMatriculasAlunos(lIdAlunos As List(Of Integer)) As DataTable
        Dim sSql = DB.Select("DISTINCT " & Matricula.Columns.Fk_Aluno, Matricula.Columns.Fk_Nivel, Matricula.Columns.Pk_Matricula, Turma.Columns.AnoLectivo).
                            From(Turma.Schema).
                            InnerJoin(Matricula.Fk_TurmaColumn, Turma.Pk_TurmaColumn).
                            BuildSqlStatement()
        ' An empty list gets -1 added so the IN clause stays valid. This changes the caller's
        ' list, not a copy.
        If lIdAlunos.Any = False Then lIdAlunos.Add(-1)
        sSql &= " where " & Matricula.Columns.Fk_Aluno & " in (" & lIdAlunos.ToCsv & ")" &
            " and " & New InovarServices.GLOBAL_.UtilService().SQLDateLessOrEqual(Matricula.DataMatriculaColumn.QualifiedName, "@DataExportacao")

        Return SQL.Q(BdItem.InovarDb, sSql, SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))
    End Function

    ''' <summary>
    ''' Counts absences with type 1 per LinhaMatricula key over all dates. Lines without any such
    ''' absence drop out through the inner join, so callers must treat a missing key as zero.
    ''' </summary>
    Private Function GetFaltasInjustificadasTotais(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Return SQL.Q(BdItem.InovarDb, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I FROM " & Tables.LinhaMatricula &
              " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
              " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" &
              " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" &
              " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    ''' <summary>
    ''' Same as GetFaltasInjustificadasTotais, but counts absences with type 4, aliased as J.
    ''' </summary>
    Private Function GetFaltasJustificadasTotais(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Return SQL.Q(BdItem.InovarDb, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J FROM " & Tables.LinhaMatricula &
                            " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4" &
              " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ")" &
              " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Like GetFaltasInjustificadasTotais, but only absences dated from
    ''' SharedVars.DataInicioExportacao to DataExportacao. BETWEEN includes both ends.
    ''' </summary>
    Private Function GetFaltasInjustificadas(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Return SQL.Q(BdItem.InovarDb, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I FROM " & Tables.LinhaMatricula &
              " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
              " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" &
              " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
              " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "I")
    End Function

    ''' <summary>
    ''' Type 4 counterpart of GetFaltasInjustificadas, with the same inclusive date window and the
    ''' same missing-key-means-zero rule.
    ''' </summary>
    Private Function GetFaltasJustificadas(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
        Return SQL.Q(BdItem.InovarDb, "SELECT " & LinhaMatricula.Columns.Pk_LinhaMatricula & ", COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") J FROM " & Tables.LinhaMatricula &
                            " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 4" &
              " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
              " GROUP BY " & LinhaMatricula.Columns.Pk_LinhaMatricula, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of Integer, Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, "J")
    End Function

    ''' <summary>
    ''' Counts type 1 absences in the export window per student and vocational module, keyed as
    ''' "student#module", for example student 57 and module 12 give "57#12". Absences of one student
    ''' in the same module across the given enrolments are summed into one key.
    ''' </summary>
    Private Function GetFaltasInjustificadasModulos(lIdMatriculas As IEnumerable(Of Integer)) As Dictionary(Of String, Integer)
        Return SQL.Q(BdItem.InovarDb, "SELECT CAST(" & Matricula.Columns.Fk_Aluno & " AS VARCHAR) + '#' + CAST(" & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional & " AS VARCHAR) ID , COUNT(" & MatriculaFaltum.Columns.Fk_TipoFalta & ") I FROM " & Tables.LinhaMatricula &
                            " JOIN " & Tables.Matricula & " ON " & LinhaMatricula.Columns.Fk_Matricula & " = " & Matricula.Columns.Pk_Matricula &
                            " JOIN " & Tables.MatriculaFaltum & " ON " & LinhaMatricula.Columns.Pk_LinhaMatricula & " = " & MatriculaFaltum.Columns.Fk_LinhaMatricula &
                            " WHERE " & MatriculaFaltum.Columns.Fk_TipoFalta & " = 1" &
                            " AND " & LinhaMatricula.Columns.Fk_Matricula & " IN (" & lIdMatriculas.ToCsv & ") AND " & MatriculaFaltum.Columns.DataFalta & " between @DataInicioExportacao and @DataExportacao " &
                            " GROUP BY " & Matricula.Columns.Fk_Aluno & ", " & MatriculaFaltum.Columns.Fk_MatrizModuloVocacional, SQL.Parameter("DataInicioExportacao", SharedVars.DataInicioExportacao.Date), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date)).ToDictionary(Of String, Integer)("ID", "I")
    End Function

End Class
