' Builds the class list for export: for each class, its school code, its director's taxpayer
' number and, per subject code, the professors with their summed teaching time counts. One SQL
' query gathers one row per class, subject code, professor, hours and offer turn for
' SharedVars.AnoExportar. When SharedVars.nifCamoes is set, rows of other classes in the same year
' are copied under the class whose students attend them. Schools and professors are then loaded in
' bulk and each class's rows are grouped by subject code and professor. The two-argument
' GetMatriculasBasico sets SharedVars.AnoExportar and the export dates, then calls the
' parameterless overload.
Imports Agrupamento
Imports System.Linq.Expressions
Imports InovarDal
Imports InovarMais.Core.SQL
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core
Imports InovarMais.Core.Extensions

Partial Public Class Service2122
    ''' <summary>
    ''' Returns one TurmasEscola per distinct Pk_Turma left in dtMatriculas. A class whose rows
    ''' yield no professor still appears, with an empty subject list.
    ''' </summary>
    Private Function GenerateListagemTurmas() As List(Of MomentoXInfo2122.TurmasEscola)

        Dim serviceExportacaoMISI As New InovarServices.GLOBAL_.ExportacaoMISIService()
        Dim ret As New List(Of MomentoXInfo2122.TurmasEscola)

        ' The inner joins keep only offer turns that have at least one enrolment line. The left
        ' join to OfertaProfessor keeps turns with no professor, leaving Fk_Professor null in
        ' those rows.
        Dim query As String = DALENSINOBASICO.DB.Select(String.Concat("DISTINCT ", DALENSINOBASICO.Turma.Columns.Pk_Turma), DALENSINOBASICO.Turma.Columns.Fk_Ano, DALENSINOBASICO.Turma.Columns.Fk_Escola, DALENSINOBASICO.Turma.Columns.Designacao, DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName, DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma, DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria, DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno) _
                    .From(DALENSINOBASICO.Turma.Schema) _
                    .InnerJoin(DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                    .InnerJoin(DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn, DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn) _
                    .LeftOuterJoin(DALENSINOBASICO.OfertaProfessor.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn) _
            .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn) _
            .InnerJoin(DALENSINOBASICO.Matricula.Pk_MatriculaColumn, DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn) _
            .BuildSqlStatement()

        ' DisciplinaTurmaMISI must match on both curricular matrix and class. LinhaCompCurricular
        ' is left-joined only so the WHERE clause can drop enrolment lines that have a matching
        ' row there.
        query += " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI & " ON " & DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName & " LEFT OUTER JOIN " & DALENSINOBASICO.Tables.LinhaCompCurricular & " ON " & DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName & " = " & DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName
        ' Hours are matched per offer turn and per professor, so CargaHoraria is null where that
        ' professor has no load row for the turn.
        query += " LEFT OUTER JOIN " & DALENSINOBASICO.Tables.ProfessorCargaHorarium & " ON " & DALENSINOBASICO.ProfessorCargaHorarium.Fk_OfertaTurnoColumn.QualifiedName & " = " & DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName & " AND " & DALENSINOBASICO.ProfessorCargaHorarium.Fk_ProfessorColumn.QualifiedName & " = " & DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName
        ' Only rows flagged for export on both the subject and the enrolment are kept, for the
        ' year bound to @AnoExportar.
        query += " Where " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoExportar And " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " _
                    & " And " & DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI & " <> 0 "
        ' Enrolment lines with situation 8 are dropped, and so is any line that has a
        ' LinhaCompCurricular row.
        query += " And " & DALENSINOBASICO.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " not in (8) " _
                & " And " & DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null "
        ' Grouping on every selected column collapses the many students of one offer turn into a
        ' single row. Hours are therefore counted once per turn, not once per student.
        query += " GROUP BY " & DALENSINOBASICO.Turma.Columns.Pk_Turma & ", " & DALENSINOBASICO.Turma.Columns.Fk_Ano & ", " & DALENSINOBASICO.Turma.Columns.Fk_Escola & ", " & DALENSINOBASICO.Turma.Columns.Designacao & ", " _
                            & DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName & ", " & DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma & ", " & DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria & ", " & DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno

        Dim dtMatriculas As DataTable = Q(dbDEFAULT.DALENSINOBASICO, query, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))

        If SharedVars.nifCamoes Then
            ' Pairs each class TP, reached through its students' enrolments, with a different
            ' class TS of the same FK_Ano that owns the offer turn. Only FK_Ano values 14, 15 and
            ' 16 take part. The query yields one row per pair and turn.
            Dim dtTurmasPartilha = Q(
                    dbDEFAULT.DALENSINOBASICO,
                    "select distinct tp.PK_Turma TurmaP, ts.PK_Turma TurmaS, PK_OfertaTurno" &
                    " from M_Matricula" &
                    " join M_Turma TP on FK_Turma = TP.PK_Turma" &
                    " join M_LinhaMatricula on PK_Matricula = FK_Matricula" &
                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" &
                    " join M_OfertaCurricular OC on FK_OfertaCurricular = PK_OfertaCurricular" &
                    " join M_Turma TS on OC.FK_Turma = TS.PK_Turma" &
                    " where tp.FK_Ano in (14, 15, 16) and tp.FK_Ano = ts.FK_Ano and tp.PK_Turma <> ts.PK_Turma and tp.anolectivo = @AnoExportar",
                    Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar)
            )

            For Each dr As DataRow In dtTurmasPartilha.Rows
                Dim pkTurma As Integer = dr.Try(Of Integer)("TurmaP", 0)
                Dim pkTurmaPartilha As Integer = dr.Try(Of Integer)("TurmaS", 0)
                Dim pkOfertaTurno As Integer = dr.Try(Of Integer)("PK_OfertaTurno", 0)

                Dim drTurmaPrivada = dtMatriculas.Select("Pk_Turma = " & pkTurma).FirstOrDefault()
                ' Only TS rows for this exact offer turn are copied, so a TS turn that TP's
                ' students do not attend is not attributed to TP.
                Dim drsTurmaPartilha = dtMatriculas.Select("PK_OfertaTurno = " & pkOfertaTurno & " And Pk_Turma = " & pkTurmaPartilha)

                For Each drTurmaPartilha In drsTurmaPartilha

                    ' Rows.Add fills columns by position, so the values must follow the SELECT
                    ' column order. Identity, designation and director come from TP; year, school,
                    ' professor, subject, hours and turn come from TS.
                    Dim newRow As New List(Of Object)
                    newRow.Add(drTurmaPrivada.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0))
                    newRow.Add(drTurmaPrivada.Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor, 0))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI, 0))
                    newRow.Add(drTurmaPrivada.Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma, 0))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria, 0))
                    newRow.Add(drTurmaPartilha.Try(Of Integer)(DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno, 0))

                    ' Rows are added to dtMatriculas, not to the table being looped over. A later
                    ' pair on the same offer turn reads only the owning class's rows.
                    dtMatriculas.Rows.Add(newRow.ToArray())
                Next

            Next
        End If

        ' Lists the distinct school ids so all schools load in one IN query instead of one query
        ' per class.
        Dim listaPkEscolha As List(Of Integer) = dtMatriculas.Distinct(DALENSINOBASICO.Turma.Columns.Fk_Escola)
        Dim listaEscolas = (New DALIDENT.EscolasAgrupamentoCollection).Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, listaPkEscolha).Load.GetList()

        Dim listaPkProfessores As List(Of Integer) = dtMatriculas.Distinct(DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor).ToList()
        ' Directors are added to the professor ids, though the director's taxpayer number is read
        ' later through a separate Professor load.
        listaPkProfessores.AddRange(dtMatriculas.Distinct(DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma))
        Dim listaProfessores = (New DALIDENT.ProfessorCollection).Where(DALIDENT.Professor.Columns.Pk_Professor, SubSonic.Comparison.In, listaPkProfessores).Load.GetList()


        Dim listaPkTurmas As List(Of Integer) = dtMatriculas.Distinct(DALENSINOBASICO.Turma.Columns.Pk_Turma)

        Dim service As New InovarServices.DadosExtraTurmaService

        For Each pkTurma In listaPkTurmas
            Dim drsTurma = dtMatriculas.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & pkTurma)

            ' Class-level fields are read from the class's first row. Its school decides the
            ' lookup at the throw below.
            Dim idAno As Integer = drsTurma.FirstOrDefault().Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_Ano, 0)
            Dim idEscola As Integer = drsTurma.FirstOrDefault().Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_Escola, 0)
            Dim designacaoTurma As String = drsTurma.FirstOrDefault().Try(Of String)(DALENSINOBASICO.Turma.Columns.Designacao, "")
            Dim idProfessorDTurma As Integer = drsTurma.FirstOrDefault().Try(Of Integer)(DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma, 0)

            'Duração do tempo
            Dim duracaoTempo As Integer = 45
            ' Defaults to 45 minutes. The stored ConfigTurmaSumario overrides this only when the
            ' class has that extra-data key.
            If CType(service, InovarServices.IDadosExtraTurmaService).Exists(pkTurma, InovarServices.IDadosExtraTurmaService.Key.ConfigTurmaSumario) Then
                duracaoTempo = CType(service, InovarServices.IDadosExtraTurmaService).Get(Of InovarDal.DataStructRegular.ConfigTurmaSumario)(pkTurma).MinutosTempoLectivo
            End If

            Dim listaDisciplinas As List(Of Integer) = drsTurma.Distinct(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI)

            Dim _listaDisciplinas = New List(Of MomentoXInfo2122.TurmasEscola.Disciplina)

            For Each _pkDisc In listaDisciplinas

                ' The comparison uses Try without a default, so it depends on CodigoMISI being
                ' present in each row.
                Dim drsDisc = drsTurma.Where(Function(dr) dr.Try(Of Integer)(DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI) = _pkDisc)

                Dim listaProfs = New List(Of MomentoXInfo2122.TurmasEscola.Disciplina.Professor)

                For Each drDisc In drsDisc
                    ' A professor left null by the outer join becomes 0. It matches no loaded
                    ' professor, so that row is skipped.
                    Dim idProfessor As Integer = drDisc.Try(Of Integer)(DALENSINOBASICO.OfertaProfessor.Columns.Fk_Professor, 0)

                    Dim prof = listaProfessores.Find(
                            Function(p)
                                Return p.Pk_Professor = idProfessor
                            End Function
                    )

                    If prof IsNot Nothing Then
                        ' Professors are merged by taxpayer number, not by Pk_Professor, so one
                        ' person teaching several turns of a subject gets a single entry.
                        Dim findProfessor = listaProfs.Find(Function(p) p.idProfessor = CInt(prof.NumeroContribuinte))

                        If findProfessor Is Nothing Then
                            Dim _prof As New MomentoXInfo2122.TurmasEscola.Disciplina.Professor()
                            _prof.idProfessor = CInt(prof.NumeroContribuinte)
                            _prof.externo = prof.ProfessorExternoEscola
                            _prof.nTempos = drDisc.Try(Of Integer)(DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                            _prof.duracaoTempo = duracaoTempo
                            listaProfs.Add(_prof)
                        Else
                            ' Turn hours add up. For example, loads of 3 and 2 on two turns give
                            ' nTempos 5, with duracaoTempo taken from the first row.
                            findProfessor.nTempos = findProfessor.nTempos + drDisc.Try(Of Integer)(DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                        End If

                    End If
                Next

                ' A subject with no resolved professor is left out of the class.
                If listaProfs.Count <> 0 Then
                    Dim disc = New MomentoXInfo2122.TurmasEscola.Disciplina()
                    disc.disciplina = _pkDisc
                    disc.professores = listaProfs
                    _listaDisciplinas.Add(disc)
                End If

            Next
            Dim _escola As DALIDENT.EscolasAgrupamento = listaEscolas.Find(Function(e) e.Pk_EscolaAgrupamento = idEscola)
            ' A missing school aborts the whole listing, not just this class.
            If _escola Is Nothing Then Throw New Exception("Turma sem escola associada.")

            Dim idProfessorDT As Integer = 0
            ' A director id of 0 means no director and leaves dt at 0. Otherwise one extra
            ' Professor load runs per class.
            If idProfessorDTurma <> 0 Then
                idProfessorDT = CInt(New DALIDENT.Professor(idProfessorDTurma).NumeroContribuinte)
            End If

            Dim ano As String = GetAno(idAno)

            Dim turma As New MomentoXInfo2122.TurmasEscola()
            turma.disciplinas = _listaDisciplinas
            turma.dt = idProfessorDT
            turma.escola = CInt(_escola.CodigoEscolaMISI)
            ' The export id comes from the shared MISI export service for the export year and this
            ' class key.
            turma.id = serviceExportacaoMISI.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, pkTurma, False, False, False)
            turma.pkTurma = pkTurma
            ret.Add(turma)
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Uses whatever SharedVars already hold. The two-argument overload sets them first.
    ''' </summary>
    Private Function GetMatriculas() As DataTable
        Return GetMatriculasBasico()
    End Function

    ''' <summary>
    ''' Sets SharedVars.AnoExportar and picks the export date and the period end date for moment
    ''' nMomento, then returns the enrolment table.
    ''' </summary>
    Public Function GetMatriculasBasico(ano As Integer, nMomento As Integer) As DataTable

        ' Loads the school year whose Ano column equals ano. Its period dates drive moments 1 to
        ' 4.
        Dim a As New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)

        SharedVars.AnoExportar = ano

        Select Case nMomento
            Case 0
                ' Moment 0 uses 31 August of ano for both dates, without reading the loaded year.
                SharedVars.DataExportacao = New Date(ano, 8, 31)
                SharedVars.DataFinalPeriodoParaMT = New Date(ano, 8, 31)
            Case 1
                SharedVars.DataFinalPeriodoParaMT = a.P1DataInicio
                SharedVars.DataExportacao = a.P1DataInicio
            Case 2
                SharedVars.DataFinalPeriodoParaMT = a.P1DataFim
                ' The export date is the day before period 2 starts. For example, if it starts on
                ' 3 January, the date is 2 January.
                SharedVars.DataExportacao = a.P2DataInicio.AddDays(-1)
            Case 3
                SharedVars.DataFinalPeriodoParaMT = a.P2DataFim
                SharedVars.DataExportacao = a.P3DataInicio.AddDays(-1)
            Case 4
                SharedVars.DataFinalPeriodoParaMT = a.P3DataFim
                ' Any nMomento outside 0 to 4 leaves both dates as they were.
                SharedVars.DataExportacao = a.P3DataFim
        End Select

        Return GetMatriculasBasico()
    End Function


End Class
