' Builds two data sets for a yearly export: a per-class list of subject codes with their teachers
' and weekly periods, and a filtered table of basic-education enrollments. Both read shared fields
' on SharedVars, mainly AnoExportar, DataExportacao, DataFinalPeriodoParaMT and
' alunosPorAplicacao, so those must be set before either runs. GenerateListagemTurmas runs one
' grouped query and folds its rows into nested class, subject and teacher objects.
' GetMatriculasBasico(ano, nMomento) sets the year and two cut-off dates for the chosen moment,
' then hands off to the parameterless overload. That overload queries enrollments, copies
' evaluation ids in, and rewrites or drops rows with status 7 against the period cut-off.
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core.SQL
Imports InovarMais.Core.Shared
Imports InovarDal.DataStructRegular
Imports System.Xml.Serialization
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarMais.Core.Extensions.Collections

Partial Public Class Service
    ''' <summary>
    ''' Returns one TurmasEscola for each distinct class id in the query result. Schools and
    ''' teachers are loaded once up front and then looked up in memory for each class.
    ''' </summary>
    Private Function GenerateListagemTurmas() As List(Of MomentoXInfo.TurmasEscola)
        Dim exportService As New InovarServices.GLOBAL_.ExportacaoMISIService()
        Dim turmas As New List(Of MomentoXInfo.TurmasEscola)
        ' Grouping on every selected column yields one row per combination of class, teacher, MISI
        ' code, workload and shift. Because the teacher join is a left join, shifts with no
        ' teacher still come back, with a null teacher.
        Dim query As String = DB.Select(New String() {"DISTINCT " & Turma.Columns.Pk_Turma, Turma.Columns.Fk_Ano, Turma.Columns.Fk_Escola, Turma.Columns.Designacao, OfertaProfessor.Fk_ProfessorColumn.QualifiedName, DisciplinaTurmaMISI.Columns.CodigoMISI, Turma.Columns.Fk_ProfessorDirectorTurma, ProfessorCargaHorarium.Columns.CargaHoraria, OfertaTurno.Columns.Pk_OfertaTurno}).From(Turma.Schema).
            InnerJoin(OfertaCurricular.Fk_TurmaColumn, Turma.Pk_TurmaColumn).
            InnerJoin(OfertaTurno.Fk_OfertaCurricularColumn, OfertaCurricular.Pk_OfertaCurricularColumn).
            LeftOuterJoin(OfertaProfessor.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn).
            InnerJoin(LinhaMatricula.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn).
            InnerJoin(Matricula.Pk_MatriculaColumn, LinhaMatricula.Fk_MatriculaColumn).BuildSqlStatement
        ' DisciplinaTurmaMISI must match both the curricular matrix and the class. The left join
        ' to LinhaCompCurricular, paired with the later "is null" test, keeps only enrollment
        ' lines that have no LinhaCompCurricular row.
        query &= " Join " & Tables.DisciplinaTurmaMISI & " ON " & OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & Turma.Columns.Pk_Turma & " = " & DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName & " LEFT OUTER JOIN " & Tables.LinhaCompCurricular & " ON " & LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName & " = " & LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName
        ' The workload is matched on both shift and teacher, so CargaHoraria is per teacher per
        ' shift and is null where none is recorded. Enrollment lines with situation 8 are
        ' excluded.
        query &= " LEFT OUTER JOIN " & Tables.ProfessorCargaHorarium & " ON " & ProfessorCargaHorarium.Fk_OfertaTurnoColumn.QualifiedName & " = " & OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName & " AND " & ProfessorCargaHorarium.Fk_ProfessorColumn.QualifiedName & " = " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName & " Where " & Turma.Columns.AnoLectivo & " = @AnoExportar " &
         " And " & DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " &
         " And " & Matricula.Columns.ExportaAlunoMISI & " <> 0 " &
         " And " & LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " not in (8) " &
         " And " & LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null " &
         " GROUP BY " & Turma.Columns.Pk_Turma & ", " & Turma.Columns.Fk_Ano & ", " & Turma.Columns.Fk_Escola & ", " & Turma.Columns.Designacao & ", " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName & ", " & DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & Turma.Columns.Fk_ProfessorDirectorTurma & ", " & ProfessorCargaHorarium.Columns.CargaHoraria & ", " & OfertaTurno.Columns.Pk_OfertaTurno


        ' SharedVars.AnoExportar must already hold the export year, because it is the only query
        ' parameter.
        Dim dt As DataTable = Q(BdItem.InovarDb, query, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))
        Dim idsEscola As List(Of Integer) = dt.Distinct(Turma.Columns.Fk_Escola)
        Dim escolas = New DALIDENT.EscolasAgrupamentoCollection().Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, idsEscola).Load.GetList
        Dim idsProfFromCH = dt.Distinct(OfertaProfessor.Columns.Fk_Professor).ToList
        Dim idsProfDirTurma = dt.Distinct(Turma.Columns.Fk_ProfessorDirectorTurma)
        ' Offer teachers and class directors are merged into one id list so that a single load
        ' covers both groups. The same id can appear twice in the In list.
        idsProfFromCH.AddRange(idsProfDirTurma)
        Dim professores = New DALIDENT.ProfessorCollection().Where(DALIDENT.Professor.Columns.Pk_Professor, SubSonic.Comparison.In, idsProfFromCH).Load.GetList
        Dim ids = dt.Distinct(Turma.Columns.Pk_Turma)
        Dim dadosExtra As New DadosExtraTurmaService
        For Each idTurma In ids
            ' Holds all query rows for this class; the filter text is built by concatenating the
            ' integer id.
            Dim row() As DataRow = dt.Select(Turma.Columns.Pk_Turma & " = " & idTurma)
            ' Year, school, name and director repeat on every row of a class, so the first row is
            ' enough. Try falls back to 0 or "" when a value is missing.
            Dim anoTurma As Integer = row.FirstOrDefault.Try(Turma.Columns.Fk_Ano, 0)
            Dim idescola As Integer = row.FirstOrDefault.Try(Turma.Columns.Fk_Escola, 0)
            Dim designacao As String = row.FirstOrDefault.Try(Turma.Columns.Designacao, "")
            Dim idDirectorDeTurma As Integer = row.FirstOrDefault.Try(Turma.Columns.Fk_ProfessorDirectorTurma, 0)
            ' Defaults to 45 minutes per period unless the class has a stored summary
            ' configuration.
            Dim nMinutosTempoLectivo As Integer = 45
            If DirectCast(dadosExtra, IDadosExtraTurmaService).Exists(idTurma, IDadosExtraTurmaService.Key.SumarioLinha) Then
                nMinutosTempoLectivo = DirectCast(dadosExtra, IDadosExtraTurmaService).Get(Of InovarDal.DataStructRegular.ConfigTurmaSumario)(idTurma).MinutosTempoLectivo
            End If
            Dim idsDisciplinas As List(Of Integer) = row.Distinct(DisciplinaTurmaMISI.Columns.CodigoMISI)
            Dim lDisciplinas As New List(Of MomentoXInfo.TurmasEscola.Disciplina)
            For Each idDisciplina In idsDisciplinas
                ' Holds the rows for one MISI subject code, one for each teacher and shift
                ' combination.
                Dim row1 = row.Where(Function(r) r.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0) = idDisciplina)
                Dim lProfessores As New List(Of MomentoXInfo.TurmasEscola.Disciplina.Professor)
                For Each row2 In row1
                    Dim idProfessor = row2.Try(OfertaProfessor.Columns.Fk_Professor, 0)
                    ' Rows whose teacher id is not among the loaded teachers are skipped,
                    ' including a null teacher read as 0.
                    Dim prof = professores.Find(Function(l) l.Pk = idProfessor)
                    If prof Is Nothing Then
                        Continue For
                    End If
                    ' Teachers are merged by NumeroContribuinte and their periods are summed
                    ' across shifts. For example, rows with workloads of 3 and 2 for the same
                    ' teacher give nTempos = 5.
                    Dim add = lProfessores.Find(Function(l) l.idProfessor = prof.NumeroContribuinte)
                    If add Is Nothing Then
                        Dim p = New MomentoXInfo.TurmasEscola.Disciplina.Professor
                        p.idProfessor = prof.NumeroContribuinte
                        p.externo = prof.ProfessorExternoEscola
                        p.nTempos = (row2.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0))
                        p.duracaoTempo = nMinutosTempoLectivo
                        lProfessores.Add(p)
                    Else
                        add.nTempos += row2.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                    End If
                Next

                ' A subject with no matched teacher is left out of the class.
                If lProfessores.Count = 0 Then
                    Continue For
                End If

                Dim disciplina = New MomentoXInfo.TurmasEscola.Disciplina
                disciplina.disciplina = idDisciplina
                disciplina.professores = lProfessores
                lDisciplinas.Add(disciplina)
            Next
            Dim escola = escolas.Find(Function(l) l.Pk = idescola)
            ' A class whose school is not found stops the whole listing with an exception.
            If escola Is Nothing Then
                Throw New Exception("Turma sem escola associada.")
            End If
            Dim naturezaProfessor = 0
            ' An Integer in an If counts as true when it is nonzero, so with no director the dt
            ' field stays 0.
            If idDirectorDeTurma Then
                naturezaProfessor = New DALIDENT.Professor(idDirectorDeTurma).NumeroContribuinte
            End If
            Dim ano = GetAno(anoTurma)

            Dim turmaInfo As New MomentoXInfo.TurmasEscola
            turmaInfo.disciplinas = lDisciplinas
            turmaInfo.dt = naturezaProfessor
            turmaInfo.escola = escola.CodigoEscolaMISI
            ' The class code comes from the export service, built from the export year and the
            ' class id.
            turmaInfo.id = exportService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, idTurma, False, False, False)
            turmaInfo.pkTurma = idTurma
            turmas.Add(turmaInfo)
        Next
        Return turmas
    End Function


    ''' <summary>
    ''' Uses whatever year and dates are currently set on SharedVars.
    ''' </summary>
    Private Function GetMatriculas() As Data.DataTable
        Return GetMatriculasBasico()
    End Function


    ''' <summary>
    ''' Expects nMomento from 0 to 4. Any other value leaves DataExportacao and
    ''' DataFinalPeriodoParaMT as they were before the call.
    ''' </summary>
    Public Function GetMatriculasBasico(ByVal ano As Integer, ByVal nMomento As Integer) As DataTable
        Dim anoLectivoInfo As New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        SharedVars.AnoExportar = ano

        Select Case nMomento
            Case 0
                ' Moment 0 sets both dates to 31 August of the given year.
                SharedVars.DataExportacao = New Date(ano, 8, 31)
                SharedVars.DataFinalPeriodoParaMT = New Date(ano, 8, 31)
            Case 1
                SharedVars.DataFinalPeriodoParaMT = anoLectivoInfo.P1DataInicio
                SharedVars.DataExportacao = anoLectivoInfo.P1DataInicio
            Case 2
                SharedVars.DataFinalPeriodoParaMT = anoLectivoInfo.P1DataFim
                ' For moment 2, status 7 rows are judged against the end of period 1, while
                ' enrollments count up to the day before period 2 starts. Moment 3 uses the same
                ' pattern with the next period.
                SharedVars.DataExportacao = anoLectivoInfo.P2DataInicio.AddDays(-1)
            Case 3
                SharedVars.DataFinalPeriodoParaMT = anoLectivoInfo.P2DataFim
                SharedVars.DataExportacao = anoLectivoInfo.P3DataInicio.AddDays(-1)
            Case 4
                SharedVars.DataFinalPeriodoParaMT = anoLectivoInfo.P3DataFim
                SharedVars.DataExportacao = anoLectivoInfo.P3DataFim
        End Select

        ' The parameterless overload keeps the students that this map gives to basic education,
        ' so it is built for this year and date, as the builders build it before an export.
        CrossPlatformValidator.BuildStucture()
        Return GetMatriculasBasico()
    End Function
    Public Function GetMatriculasBasico() As Data.DataTable
        ' 1 June of the export year is the lower bound of the enrollment-date range, and
        ' DataExportacao is the upper bound.
        Dim xDate = New Date(SharedVars.AnoExportar, 6, 1)
        Dim alunos = SharedVars.alunosPorAplicacao.Where(Function(x) x.Value = InovarMais.Core.Shared.AppItem.Basico).Select(Function(e) e.Key).ToList
        ' The -1 placeholder keeps the SQL IN list from being empty, which would make the
        ' statement invalid.
        If Not alunos.Any Then alunos.Add(-1)
        ' The constant 0 column reserves Fk_AvaliacaoMatricula in the result so the evaluation id
        ' can be filled in later. Situations 8 and 9 are filtered out below.
        Dim query = DB.Select(New String() {"DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Columns.DataMatricula, Matricula.Columns.Fk_Nivel, Matricula.Columns.EscalaoAbonoFamilia, Matricula.Columns.Fk_EncarregadoEducacao, Turma.Columns.Fk_Escola, Matricula.Columns.Fk_SituacaoDaMatricula, Matricula.Columns.DataMatricula, Matricula.Columns.DataSituacaoDaMatricula,
                                             Matricula.Columns.TrabalhadorEstudante, Matricula.Columns.AlunoComNEE, Matricula.Columns.CurriculoAlternativo, Matricula.Columns.Cei, Matricula.Columns.EscalaoAse, Matricula.Columns.Aec, Matricula.Columns.ReduzTurma, Matricula.Fk_TurmaColumn.QualifiedName, Matricula.Columns.TemComputador, Matricula.Columns.TemInternet, Matricula.Columns.DataConclusaoPIEF, Matricula.Columns.TransitaExtenso, "0 AS " & AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula}).From(Turma.Schema).
            InnerJoin(Matricula.Fk_TurmaColumn, Turma.Pk_TurmaColumn).BuildSqlStatement()
        query &= "WHERE (" & Turma.Columns.AnoLectivo & " = @AnoExportar ) AND (" & Tables.Matricula & "." & Matricula.Columns.Fk_SituacaoDaMatricula & " NOT IN (8, 9))" &
         " AND (" & (New GLOBAL_.UtilService).SQLIsBetweenParam(Matricula.DataMatriculaColumn.QualifiedName, "dataInicioParaFiltro", "DataExportacao") & ")" &
         " AND (" & Matricula.Columns.ExportaAlunoMISI & " <> 0)" &
         " AND (" & Matricula.Columns.Fk_Aluno & " IN (" & alunos.ToCsv & "))" &
         " ORDER BY " & Matricula.Columns.Fk_Aluno & ", " & Matricula.Columns.Fk_SituacaoDaMatricula & " DESC"

        Dim matriculas As Data.DataTable = Q(BdItem.InovarDb, query, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar), Parameter(Of Date)("dataInicioParaFiltro", xDate.Date), Parameter(Of Date)("DataExportacao", SharedVars.DataExportacao.Date))
        ' The columns are made writable so the later steps can set the evaluation id, the status
        ' and the status date.
        Extensions.ColumnsAsReadOnly(matriculas, False)


        ' All evaluations for the year's classes are fetched in one query and then matched in
        ' memory for each enrollment.
        query = "select A.* from M_Turma join M_Matricula on PK_Turma = FK_Turma join M_AvaliacaoMatriculaTurma A on PK_Turma = a.FK_Turma and PK_Matricula = A.FK_Matricula where AnoLectivo = @AnoExportar"

        Dim avaliacoes As Data.DataTable = Q(BdItem.InovarDb, query, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))
        For Each rowMatricula As Data.DataRow In matriculas.Rows
            Dim idMatricula = rowMatricula.Try(Matricula.Columns.Pk_Matricula, 0)
            Dim idTurma = rowMatricula.Try(Matricula.Columns.Fk_Turma, 0)
            ' A match needs both the enrollment and the class, and only the first matching row is
            ' used.
            Dim row() = avaliacoes.Select(AvaliacaoMatriculaTurma.Columns.Fk_Matricula & " = " & idMatricula & " AND " & AvaliacaoMatriculaTurma.Columns.Fk_Turma & " = " & idTurma)
            If row.Length = 0 Then
                Continue For
            End If

            Dim idAvalMatricula = row(0).Try(AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula, 0)
            rowMatricula(AvaliacaoMatriculaTurma.Columns.Fk_AvaliacaoMatricula) = idAvalMatricula
        Next

        ' AcceptChanges commits the evaluation ids before UnNullify runs.
        matriculas.AcceptChanges()
        matriculas.UnNullify()


        ' Status 7 rows are compared against DataFinalPeriodoParaMT and split into two lists.
        Dim rowMatriculaAnterior() As Data.DataRow = matriculas.Select(Matricula.Columns.Fk_SituacaoDaMatricula & " = 7")

        Dim idMatriculasAntes = New List(Of Integer)
        Dim idAlunosDesistentesMatriculasDepois As New List(Of Integer)
        Dim idMatriculasDesistencia = New List(Of Integer)
        For Each rowAnterior In rowMatriculaAnterior
            Dim idMatricula = rowAnterior.Try(Matricula.Columns.Pk_Matricula, 0)
            Dim idAluno = rowAnterior.Try(Matricula.Columns.Fk_Aluno, 0)
            ' A missing status date becomes 1900, which is always before the cut-off, so such a
            ' row is removed later.
            If rowAnterior.Try(Matricula.Columns.DataSituacaoDaMatricula, New Date(1900, 1, 1)) < SharedVars.DataFinalPeriodoParaMT Then
                idMatriculasAntes.Add(idMatricula)
            Else
                idMatriculasDesistencia.Add(idMatricula)
                idAlunosDesistentesMatriculasDepois.Add(idAluno)
            End If
        Next

        ' For each student with a status 7 row on or after the cut-off, that student's status 1
        ' rows are removed. The -1 keeps the list valid when it is empty.
        Dim rowsMatriculasAtivas() As Data.DataRow = matriculas.Select(Matricula.Columns.Fk_Aluno & " IN (-1, " & idAlunosDesistentesMatriculasDepois.ToCsv & ") AND " & Matricula.Columns.Fk_SituacaoDaMatricula & " = 1")
        For i = 0 To rowsMatriculasAtivas.Length - 1
            matriculas.Rows.Remove(rowsMatriculasAtivas(i))
        Next

        Dim rowsMatriculasDesistencia() = matriculas.Select(Matricula.Columns.Pk_Matricula & " IN (-1, " & idMatriculasDesistencia.ToCsv & ")")
        For i = 0 To rowsMatriculasDesistencia.Length - 1
            ' A status 7 row dated on or after the cut-off is exported as active (status 1) with
            ' no status date. This replaces the student's status 1 rows removed above, so the
            ' student appears as still enrolled at the chosen moment.
            rowsMatriculasDesistencia(i)(Matricula.Columns.Fk_SituacaoDaMatricula) = 1
            rowsMatriculasDesistencia(i)(Matricula.Columns.DataSituacaoDaMatricula) = DBNull.Value
        Next

        ' Status 7 rows dated before the cut-off are dropped entirely.
        Dim rowsMatriculasAnteriores() As Data.DataRow = matriculas.Select(Matricula.Columns.Pk_Matricula & " IN (-1, " & idMatriculasAntes.ToCsv & ")")
        For i = 0 To rowsMatriculasAnteriores.Length - 1
            matriculas.Rows.Remove(rowsMatriculasAnteriores(i))
        Next

        ' UnNullify runs again because the status dates cleared above were set to DBNull.
        matriculas.UnNullify()
        Return matriculas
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

End Class
