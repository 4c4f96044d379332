' Builds the list of classes exported for one school year, each carrying its school code, class
' code, director's taxpayer number and its subjects with teachers and lesson counts, and sets the
' year and cut-off dates that this export reads. GenerateListagemTurmas runs one grouped enrolment
' query, may append copied rows for paired classes, loads all schools and teachers in two IN
' queries, then groups rows per class and per subject code in memory. The year comes from the
' shared SharedVars.AnoExportar, which the two-argument GetMatriculasBasico sets before it calls
' its parameterless overload.
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports Inovarmais.Core.SQL
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.[Shared]
Imports InovarServices
Imports SubSonic

Partial Public Class Service1920
    ''' <summary>
    ''' Returns one TurmasEscola per distinct class key left in the query result; a class with no
    ''' exportable subject or teacher still appears, with an empty subject list.
    ''' </summary>
    Private Function GenerateListagemTurmas() As List(Of MomentoXInfo1920.TurmasEscola)
        Dim misi As New InovarServices.GLOBAL_.ExportacaoMISIService
        Dim turmas As New List(Of MomentoXInfo1920.TurmasEscola)
        ' The builder produces the fixed joins: class to curricular offer to shift offer, an
        ' optional teacher per shift, then enrolment lines and enrolments. A row is a class,
        ' subject code, teacher and workload combination reached through at least one enrolment
        ' line.
        Dim SQL As String = DB.Select _
                            (
                                "DISTINCT " & Turma.Columns.Pk_Turma,
                                 Turma.Columns.Fk_Ano,
                                 Turma.Columns.Fk_Escola,
                                 Turma.Columns.Designacao,
                                 OfertaProfessor.Fk_ProfessorColumn.QualifiedName,
                                 DisciplinaTurmaMISI.Columns.CodigoMISI,
                                 Turma.Columns.Fk_ProfessorDirectorTurma,
                                 ProfessorCargaHorarium.Columns.CargaHoraria,
                                 OfertaTurno.Columns.Pk_OfertaTurno
                            ).From(Turma.Schema).InnerJoin(OfertaCurricular.Fk_TurmaColumn, Turma.Pk_TurmaColumn).InnerJoin(OfertaTurno.Fk_OfertaCurricularColumn, OfertaCurricular.Pk_OfertaCurricularColumn).LeftOuterJoin(OfertaProfessor.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn).InnerJoin(LinhaMatricula.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn).InnerJoin(Matricula.Pk_MatriculaColumn, LinhaMatricula.Fk_MatriculaColumn).BuildSqlStatement()

        ' Subjects are matched on both curriculum matrix and class, so a matrix shared by several
        ' classes adds only this class's subject codes. The LinhaCompCurricular join exists only
        ' so the WHERE clause can keep lines with no such match.
        SQL &= " Join " & Tables.DisciplinaTurmaMISI & " ON " & OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & Turma.Columns.Pk_Turma & " = " & DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName & " LEFT OUTER JOIN " & Tables.LinhaCompCurricular & " ON " & LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName & " = " & LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName
        ' The workload join needs both shift and teacher, so a shift with no teacher gets a null
        ' workload. GROUP BY repeats every selected column, so it collapses duplicates just as
        ' DISTINCT does. Enrolment lines in situation 8 are left out.
        SQL &= " LEFT OUTER JOIN " & Tables.ProfessorCargaHorarium & " ON " & ProfessorCargaHorarium.Fk_OfertaTurnoColumn.QualifiedName & " = " & OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName & " AND " & ProfessorCargaHorarium.Fk_ProfessorColumn.QualifiedName & " = " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName & " Where " & Turma.Columns.AnoLectivo & " = @AnoExportar  And " & DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0  And " & Matricula.Columns.ExportaAlunoMISI & " <> 0  And " & LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " not in (8)  And " & LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null  GROUP BY " & Turma.Columns.Pk_Turma & ", " & Turma.Columns.Fk_Ano & ", " & Turma.Columns.Fk_Escola & ", " & Turma.Columns.Designacao & ", " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName & ", " & DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & Turma.Columns.Fk_ProfessorDirectorTurma & ", " & ProfessorCargaHorarium.Columns.CargaHoraria & ", " & OfertaTurno.Columns.Pk_OfertaTurno

        ' The column order of this table is relied on below when rows are added from a plain value
        ' array.
        Dim matriculasTurmas As DataTable = Q(BdItem.Cnt_IDU, SQL, Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))
        If (SharedVars.nifBrirelin) Then
            ' Pairs each student's own class (TurmaP) with a different class of the same year
            ' (TurmaS) whose shift that student attends, limited to the listed year keys and the
            ' export year.
            Dim includeFromTurmas As DataTable = Q(BdItem.Cnt_IDU, "select distinct tp.PK_Turma TurmaP, ts.PK_Turma TurmaS, PK_OfertaTurno from M_Matricula join M_Turma TP on FK_Turma = TP.PK_Turma join M_LinhaMatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular OC on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma TS on OC.FK_Turma = TS.PK_Turma where tp.FK_Ano in (14, 15, 16) and tp.FK_Ano = ts.FK_Ano and tp.PK_Turma <> ts.PK_Turma and tp.anolectivo = @AnoExportar", Parameter(Of Integer)("AnoExportar", SharedVars.AnoExportar))
            For Each drx As DataRow In includeFromTurmas.Rows
                Dim PK_TurmaP As Integer = DataRows.Try(drx, "TurmaP", 0)
                Dim PK_TurmaS As Integer = DataRows.Try(drx, "TurmaS", 0)
                Dim PK_OfertaTurno As Integer = DataRows.Try(drx, "PK_OfertaTurno", 0)
                ' The first row of the student's own class supplies key, name and director for the
                ' copied rows; rows added by earlier pairs can also match.
                Dim drTurmaPrincipal As DataRow = matriculasTurmas.Select("Pk_Turma = " & PK_TurmaP).FirstOrDefault
                ' Only the secondary class's rows for that one shift are copied, so its other
                ' subjects stay with it.
                Dim rows As DataRow() = matriculasTurmas.Select("PK_OfertaTurno = " & PK_OfertaTurno & " And Pk_Turma = " & PK_TurmaS)
                For Each dr In rows
                    Dim up As New List(Of Object)
                    ' The values follow the query's column order: class, year, school, name,
                    ' teacher, subject code, director, workload, shift. Key, name and director
                    ' come from the main class, the rest from the secondary row, so those subjects
                    ' are reported under the main class.
                    up.Add(DataRows.Try(drTurmaPrincipal, Turma.Columns.Pk_Turma, 0))
                    up.Add(DataRows.Try(dr, Turma.Columns.Fk_Ano, 0))
                    up.Add(DataRows.Try(dr, Turma.Columns.Fk_Escola, 0))
                    up.Add(DataRows.Try(drTurmaPrincipal, Turma.Columns.Designacao))
                    up.Add(DataRows.Try(dr, OfertaProfessor.Columns.Fk_Professor, 0))
                    up.Add(DataRows.Try(dr, DisciplinaTurmaMISI.Columns.CodigoMISI, 0))
                    up.Add(DataRows.Try(drTurmaPrincipal, Turma.Columns.Fk_ProfessorDirectorTurma, 0))
                    up.Add(DataRows.Try(dr, ProfessorCargaHorarium.Columns.CargaHoraria, 0))
                    up.Add(DataRows.Try(dr, OfertaTurno.Columns.Pk_OfertaTurno, 0))
                    matriculasTurmas.Rows.Add(up.ToArray)
                Next
            Next
        End If
        ' The distinct school keys, used to load the schools in one query.
        Dim idsEscolas As List(Of Integer) = DataTables.Distinct(matriculasTurmas, Turma.Columns.Fk_Escola)

        ' A class whose school is not in this list makes the method throw further down.
        Dim listaEscolasAgrupamento As List(Of DALIDENT.EscolasAgrupamento) = (New DALIDENT.EscolasAgrupamentoCollection).Where(DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, Comparison.[In], idsEscolas).Load().GetList()

        ' Subject teachers and class directors go into one key list so a single IN query loads
        ' both; a key can occur twice in the list.
        Dim professores As List(Of Integer) = DataTables.Distinct(matriculasTurmas, OfertaProfessor.Columns.Fk_Professor).ToList()
        professores.AddRange(DataTables.Distinct(matriculasTurmas, Turma.Columns.Fk_ProfessorDirectorTurma))
        Dim profs As List(Of DALIDENT.Professor) = (New DALIDENT.ProfessorCollection).Where(DALIDENT.Professor.Columns.Pk_Professor, Comparison.[In], professores).Load.GetList

        Dim pkTurmas As List(Of Integer) = DataTables.Distinct(matriculasTurmas, Turma.Columns.Pk_Turma)
        Dim dadosExtras As New DadosExtraTurmaService
        For Each pkTurma As Integer In pkTurmas
            Dim localPkTurma As Integer = pkTurma
            ' All grouped rows for one class, including any copied into it above.
            Dim rows As DataRow() = matriculasTurmas.Select(Turma.Columns.Pk_Turma & " = " & localPkTurma)

            Dim PK_Turma As Integer = localPkTurma
            ' Year, school and director are read from the first row only; the grouped query gives
            ' the same values on every row of a class.
            Dim PK_AnoQ As Integer = DataRows.Try(rows.FirstOrDefault, Turma.Columns.Fk_Ano, 0)
            Dim PK_Escola As Integer = DataRows.Try(rows.FirstOrDefault, Turma.Columns.Fk_Escola, 0)
            Dim Designacao As String = DataRows.Try(rows.FirstOrDefault, Turma.Columns.Designacao, "")
            Dim PK_DirectorTurma As Integer = DataRows.Try(rows.FirstOrDefault, Turma.Columns.Fk_ProfessorDirectorTurma, 0)
            ' Lesson length defaults to 45 minutes and is replaced by the class's stored setting
            ' when one exists.
            Dim tempoLectivoTurma As Integer = 45
            If (DirectCast(dadosExtras, IDadosExtraTurmaService).Exists(localPkTurma, IDadosExtraTurmaService.Key.MinutosTempoLectivo)) Then
                tempoLectivoTurma = DirectCast(dadosExtras, IDadosExtraTurmaService).Get(Of DataStructRegular.ConfigTurmaSumario)(localPkTurma).MinutosTempoLectivo
            End If
            Dim codigosMISIdisciplinasUnicas As List(Of Integer) = DataTables.Distinct(rows, DisciplinaTurmaMISI.Columns.CodigoMISI)
            Dim discips As New List(Of MomentoXInfo1920.TurmasEscola.Disciplina)

            For Each cod As Integer In codigosMISIdisciplinasUnicas
                Dim localcod As Integer = cod
                ' Rows for one subject code; one row per teacher and shift combination.
                Dim linhasOfProf As IEnumerable(Of DataRow) = rows.Where(Function(row) DataRows.Try(row, DisciplinaTurmaMISI.Columns.CodigoMISI, 0) = localcod)
                Dim lstProfs As New List(Of MomentoXInfo1920.TurmasEscola.Disciplina.Professor)
                For Each _dt As DataRow In linhasOfProf
                    Dim pkProf As Integer = DataRows.Try(_dt, OfertaProfessor.Columns.Fk_Professor, 0)
                    ' Rows whose teacher key is not among the loaded teachers are skipped, which
                    ' includes shifts with no teacher.
                    Dim _prof As DALIDENT.Professor = profs.Find(Function(prof) prof.IdProfessor = pkProf)
                    If (Not _prof Is Nothing) Then
                        ' Teachers are merged by taxpayer number converted to Integer, not by
                        ' record key, so two records with the same number count as one teacher.
                        Dim instance As MomentoXInfo1920.TurmasEscola.Disciplina.Professor = lstProfs.Find(Function(p) p.idProfessor = CType(_prof.NumeroContribuinte, Integer))
                        If (instance Is Nothing) Then
                            instance = New MomentoXInfo1920.TurmasEscola.Disciplina.Professor
                            instance.idProfessor = CType(_prof.NumeroContribuinte, Integer)
                            instance.externo = _prof.ProfessorExternoEscola
                            instance.nTempos = DataRows.Try(_dt, ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                            instance.duracaoTempo = tempoLectivoTurma
                            lstProfs.Add(instance)
                        Else
                            ' Workloads add up across shifts. For example, the same teacher with 2
                            ' lessons in one shift and 3 in another gives nTempos = 5, with the
                            ' lesson length taken from the first row.
                            instance.nTempos += DataRows.Try(_dt, ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                        End If
                    End If
                Next
                ' Or 0 leaves the count unchanged, so a subject is kept only when at least one
                ' teacher was found.
                If (lstProfs.Count Or 0) Then
                    Dim discipline As New MomentoXInfo1920.TurmasEscola.Disciplina
                    With discipline
                        .disciplina = localcod
                        .professores = lstProfs
                    End With
                    discips.Add(discipline)
                End If
            Next
            Dim escolaDaTurma As DALIDENT.EscolasAgrupamento = listaEscolasAgrupamento.Find(Function(p) p.Pk_EscolaAgrupamento = PK_Escola)
            ' A missing school stops the whole listing instead of skipping the class.
            If (escolaDaTurma Is Nothing) Then Throw New Exception("Turma sem escola associada.")
            Dim pkProfessor As Integer = 0
            ' A nonzero director key loads that teacher on its own, one query per class, to report
            ' the taxpayer number; zero leaves dt at 0.
            If (PK_DirectorTurma) Then
                pkProfessor = CType(New DALIDENT.Professor(PK_DirectorTurma).NumeroContribuinte, Integer)
            End If
            Dim ano As Integer = GetAno(PK_AnoQ)
            Dim nt As New MomentoXInfo1920.TurmasEscola
            nt.disciplinas = discips
            nt.dt = pkProfessor
            nt.escola = CType(escolaDaTurma.CodigoEscolaMISI, Integer)
            ' The exported class code is built from the export year and the class key. The main
            ' class's key is used, so copied rows share its code.
            nt.id = misi.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, localPkTurma, False, False, False)
            nt.pkTurma = localPkTurma

            turmas.Add(nt)
        Next
        Return turmas
    End Function
    ''' <summary>
    ''' Uses the parameterless overload with whatever year and dates SharedVars already holds.
    ''' </summary>
    Private Function GetMatriculas() As DataTable
        Return GetMatriculasBasico()
    End Function
    ''' <summary>
    ''' Sets the shared export year and two cut-off dates for the moment nMomento, then runs the
    ''' parameterless overload.
    ''' </summary>
    Public Function GetMatriculasBasico(ByVal ano As Integer, ByVal nMomento As Integer) As DataTable
        ' Loads the school-year record whose Ano column equals ano; its term dates drive the cases
        ' below.
        Dim anoLectivo As New DALIDENT.AnoLectivo(DALIDENT.AnoLectivo.Columns.Ano, ano)
        SharedVars.AnoExportar = ano
        ' Moments 1 to 4 read the school year's term dates. Moment 0 uses 31 August of ano. Any
        ' other value leaves both dates at their earlier values.
        Select Case nMomento
            Case 0
                SharedVars.DataExportacao = New DateTime(ano, 8, 31)
                SharedVars.DataFinalPeriodoParaMT = New DateTime(ano, 8, 31)
            Case 1
                SharedVars.DataFinalPeriodoParaMT = anoLectivo.P1DataInicio
                SharedVars.DataExportacao = anoLectivo.P1DataInicio
            Case 2
                SharedVars.DataFinalPeriodoParaMT = anoLectivo.P1DataFim
                ' The export date is the day before the next term starts, while the cut-off for MT
                ' is the end of the term just finished.
                SharedVars.DataExportacao = anoLectivo.P2DataInicio.AddDays(-1)
            Case 3
                SharedVars.DataFinalPeriodoParaMT = anoLectivo.P2DataFim
                SharedVars.DataExportacao = anoLectivo.P3DataInicio().AddDays(-1)
            Case 4
                SharedVars.DataFinalPeriodoParaMT = anoLectivo.P3DataFim()
                SharedVars.DataExportacao = anoLectivo.P3DataFim()
        End Select
        ' The year and dates are assigned before this call, so the overload runs with this
        ' moment's values.
        Return GetMatriculasBasico()
    End Function
End Class
