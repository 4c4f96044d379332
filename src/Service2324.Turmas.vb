' Builds the class (turma) listing for the MISI export and sets the export period before
' enrolments are fetched. GenerateListagemTurmas runs one SQL query for the year in AnoExportar,
' giving one row per class, professor, MISI subject and shift. When nifBrirelin is set, it copies
' rows from partner classes into that result. It then batch-loads the schools and professors it
' needs and folds the rows into one TurmasEscola per class. GetMatriculasBasico(ano, nMomento)
' writes AnoExportar, DataExportacao and DataFinalPeriodoParaMT into class state before calling
' the parameterless overload.
Imports System.Text.RegularExpressions
Imports InovarDal
Imports InovarDal.DataStructRegular
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports InovarMais.Core.TypeBinding
Imports InovarServices
Imports InovarServices.GLOBAL_
Partial Public Class Service2324
    ''' <summary>
    ''' Returns one TurmasEscola per distinct class in the query result. Each entry holds its
    ''' disciplines, each with its professors, time counts and lesson length, plus the director's
    ''' tax number and the school code.
    ''' </summary>
    Private Function GenerateListagemTurmas() As List(Of MomentoXInfo2122.TurmasEscola)
        Dim exportService = New ExportacaoMISIService()
        Dim turmasEscola = New List(Of MomentoXInfo2122.TurmasEscola)
        ' The extra rows added under nifBrirelin are plain object arrays, so they must follow the
        ' order of these nine selected columns.
        Dim query = DALENSINOBASICO.DB.Select("DISTINCT " + DALENSINOBASICO.Turma.Columns.Pk_Turma,
                             DALENSINOBASICO.Turma.Columns.Fk_Ano,
                             DALENSINOBASICO.Turma.Columns.Fk_Escola,
                             DALENSINOBASICO.Turma.Columns.Designacao,
                             DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName,
                             DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI,
                             DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma,
                             DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria, DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno
                             ).From(DALENSINOBASICO.Turma.Schema) _
                                    .InnerJoin(DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                                    .InnerJoin(DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn, DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn) _
                                    .LeftOuterJoin(DALENSINOBASICO.OfertaProfessor.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn) _
                                    .InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn, DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn) _
                                    .InnerJoin(DALENSINOBASICO.Matricula.Pk_MatriculaColumn, DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn)

        ' The rest of the statement is appended as raw text. The DisciplinaTurmaMISI join needs
        ' three conditions: curriculum matrix, class and AppItem = 2. All joins must come before
        ' the WHERE text added below.
        Dim strSql = query.BuildSqlStatement()
        strSql += " Join " + DALENSINOBASICO.Tables.DisciplinaTurmaMISI + " ON " _
                  + DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName _
                  + " = " + DALENSINOBASICO.DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName + " and " _
                  + DALENSINOBASICO.Turma.Columns.Pk_Turma + " = " _
                  + DALENSINOBASICO.DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName _
                  + " and " _
            + DALENSINOBASICO.DisciplinaTurmaMISI.Columns.AppItem _
            + " = " _
            + CStr(2) _
            + " LEFT OUTER JOIN " + DALENSINOBASICO.Tables.LinhaCompCurricular + " ON " _
            + DALENSINOBASICO.LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName _
            + " = " + DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName

        ' This join matches on both the shift and the professor, so each professor row gets only
        ' that professor's hours for that shift. It is a left join, so a professor with no hours
        ' row gives a null CargaHoraria, which Try later reads as 0.
        strSql += " LEFT OUTER JOIN " + DALENSINOBASICO.Tables.ProfessorCargaHorarium + " ON " _
            + DALENSINOBASICO.ProfessorCargaHorarium.Fk_OfertaTurnoColumn.QualifiedName _
            + " = " + DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName _
            + " AND " _
            + DALENSINOBASICO.ProfessorCargaHorarium.Fk_ProfessorColumn.QualifiedName _
            + " = " + DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName

        ' Filtering on a null LinhaCompCurricular key keeps only enrolment lines with no matching
        ' row in that table. The GROUP BY covers every selected column. It collapses the repeats
        ' created by joining each enrolled student's lines.
        strSql += " Where " + DALENSINOBASICO.Turma.Columns.AnoLectivo _
                  + " = @AnoExportar " _
                  + " And " + DALENSINOBASICO.DisciplinaTurmaMISI.Columns.ExportarParaMISI _
                  + " <> 0 " _
                  + " And " + DALENSINOBASICO.Matricula.Columns.ExportaAlunoMISI _
                  + " <> 0 " _
                  + " And " + DALENSINOBASICO.LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName _
                  + " not in (8) " _
                  + " And " + DALENSINOBASICO.LinhaCompCurricular.Columns.Pk_LinhaCompCurricular + " is null " _
                  + " GROUP BY " _
                  + DALENSINOBASICO.Turma.Columns.Pk_Turma + ", " _
                  + DALENSINOBASICO.Turma.Columns.Fk_Ano + ", " _
                  + DALENSINOBASICO.Turma.Columns.Fk_Escola + ", " _
                  + DALENSINOBASICO.Turma.Columns.Designacao + ", " _
                  + DALENSINOBASICO.OfertaProfessor.Fk_ProfessorColumn.QualifiedName + ", " _
                  + DALENSINOBASICO.DisciplinaTurmaMISI.Columns.CodigoMISI + ", " _
                  + DALENSINOBASICO.Turma.Columns.Fk_ProfessorDirectorTurma + ", " _
                + DALENSINOBASICO.ProfessorCargaHorarium.Columns.CargaHoraria + ", " _
                + DALENSINOBASICO.OfertaTurno.Columns.Pk_OfertaTurno

        ' ds is the working table: the nifBrirelin block appends rows to it, and the class loop
        ' below reads it.
        Dim ds As DataTable = SQL.Q(BdItem.MISI, strSql, SQL.Parameter("AnoExportar", AnoExportar))


        If nifBrirelin Then
            ' As turmas de 3ºCiclo Regimes (anos 14, 15 e 16) que tenham directores de Turma
            ' diferente para os primeiros e segundos ciclos, são partilhadas em def.
            ' Por este motivo, é corres exportar os tempos do professor dos 2 ciclos.
            Dim dtSets As DataTable = SQL.Q(BdItem.MISI, "select distinct tp.PK_Turma TurmaP, ts.PK_Turma TurmaS, PK_OfertaTurno" _
                                            + " from M_Matricula join M_Turma TP on FK_Turma = TP.PK_Turma join M_LinhaMatricula on PK_Matricula = FK_Matricula" _
                                            + " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" _
                                            + " join M_OfertaCurricular OC on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma TS on OC.FK_Turma = TS.PK_Turma" _
                                            + " where tp.FK_Ano in (14, 15, 16) and tp.FK_Ano = ts.FK_Ano" _
                                            + " and tp.PK_Turma <> ts.PK_Turma" _
                                            + " and tp.anolectivo = @AnoExportar ", SQL.Parameter("AnoExportar", AnoExportar))

            For Each ro As DataRow In dtSets.Rows
                Dim pk_turma_p = ro.[Try]("TurmaP", 0)
                Dim pk_turma_s As Integer = ro.[Try]("TurmaS", 0)
                Dim pk_of_turno = ro.[Try]("PK_OfertaTurno", 0)
                ' roOriginal supplies the identity fields of class P: its key, designation and
                ' director. Only its first row is used.
                Dim roOriginal = ds.Select("Pk_Turma = " & pk_turma_p).FirstOrDefault
                ' These are the rows of class S for the shared shift. Each is copied so that it
                ' counts under class P.
                Dim arRows = ds.Select("PK_OfertaTurno = " & pk_of_turno & " AND Pk_Turma = " & pk_turma_s)
                For Each _ro As DataRow In arRows
                    ' The copied row takes year, school, professor, subject, hours and shift from
                    ' class S, and key, designation and director from class P. The values follow
                    ' the SELECT column order.
                    Dim row As New List(Of Object)
                    row.Add(roOriginal.Try(Turma.Columns.Pk_Turma, 0))
                    row.Add(_ro.Try(Turma.Columns.Fk_Ano, 0))
                    row.Add(_ro.Try(Turma.Columns.Fk_Escola, 0))
                    row.Add(roOriginal.Try(Turma.Columns.Designacao))
                    row.Add(_ro.Try(OfertaProfessor.Columns.Fk_Professor, 0))
                    row.Add(_ro.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0))
                    row.Add(roOriginal.Try(Turma.Columns.Fk_ProfessorDirectorTurma, 0))
                    row.Add(_ro.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0))
                    row.Add(_ro.Try(OfertaTurno.Columns.Pk_OfertaTurno, 0))
                    ds.Rows.Add(row.ToArray)
                Next

            Next
        End If


        ' Schools and professors are loaded in one IN query each, instead of once per class. Later
        ' lookups use Find on these lists.
        Dim listaEscolas = ds.Distinct(Turma.Columns.Fk_Escola)
        Dim dicEscolas = New EscolasAgrupamentoCollection().Where(EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, listaEscolas).Load.GetList
        '+ Directores turma
        Dim listaProfessores = ds.Distinct(OfertaProfessor.Columns.Fk_Professor).ToList
        ' Directors are added to the same key list so one query loads both groups. Repeated keys
        ' only repeat values inside the IN list.
        listaProfessores.AddRange(ds.Distinct(Turma.Columns.Fk_ProfessorDirectorTurma))
        Dim dicProfessores = New ProfessorCollection().Where(Professor.Columns.Pk_Professor, SubSonic.Comparison.In, listaProfessores).Load.GetList
        Dim listaTurmas = ds.Distinct(Turma.Columns.Pk_Turma)

        Dim extraTurmaService As New DadosExtraTurmaService()
        ' Copied rows carry class P's key, so they are grouped here together with class P's own
        ' rows.
        For Each turmaId As Integer In listaTurmas
            Dim _ro = ds.Select(Turma.Columns.Pk_Turma & " = " & turmaId)
            Dim anoId As Integer = _ro.FirstOrDefault.Try(Turma.Columns.Fk_Ano, 0)
            Dim idEscola As Integer = _ro.FirstOrDefault.Try(Turma.Columns.Fk_Escola, 0)
            Dim designacao As String = _ro.FirstOrDefault.Try(Turma.Columns.Designacao, "")

            Dim pkProfessorDirectorTurma As Integer = _ro.FirstOrDefault.Try(Turma.Columns.Fk_ProfessorDirectorTurma, 0)
            ' The lesson length defaults to 45 minutes. A class with a ConfigTurmas entry uses its
            ' MinutosTempoLectivo instead.
            Dim duracaoTempoLectivo = 45
            If extraTurmaService.Exists(turmaId, IDadosExtraTurmaService.Key.ConfigTurmas) Then

                duracaoTempoLectivo = extraTurmaService.Get(Of ConfigTurmaSumario)(turmaId).MinutosTempoLectivo

            End If
            Dim listaDisciplinas = _ro.Distinct(DisciplinaTurmaMISI.Columns.CodigoMISI)
            Dim listaDisciplinas_ = New List(Of MomentoXInfo2122.TurmasEscola.Disciplina)
            For Each codigoDisciplinaMISI As Integer In listaDisciplinas
                ' Selects all rows of this class for one MISI subject code. There can be one per
                ' professor and shift.
                Dim rows = _ro.Where(Function(row) row.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0) = codigoDisciplinaMISI)

                Dim rowsProfessores = New List(Of MomentoXInfo2122.TurmasEscola.Disciplina.Professor)

                For Each rowProfessor In rows
                    Dim pkProfessor = rowProfessor.Try(OfertaProfessor.Columns.Fk_Professor, 0)
                    ' A row from the left join with no professor reads as 0. It finds no loaded
                    ' professor and is skipped.
                    Dim dbProfessor = dicProfessores.Find(Function(p) p.Pk_Professor = pkProfessor)
                    If Not dbProfessor Is Nothing Then

                        Dim professorExistente = rowsProfessores.Find(Function(z) z.idProfessor = pkProfessor)
                        If professorExistente Is Nothing Then

                            Dim prof = New MomentoXInfo2122.TurmasEscola.Disciplina.Professor
                            ' idProfessor holds the professor's tax number. For example,
                            ' "123456789" becomes 123456789, and a non-numeric value becomes 0.
                            prof.idProfessor = If(IsNumeric(dbProfessor.NumeroContribuinte), CInt(dbProfessor.NumeroContribuinte), 0)
                            prof.externo = dbProfessor.ProfessorExternoEscola
                            prof.nTempos = rowProfessor.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                            prof.duracaoTempo = duracaoTempoLectivo
                            rowsProfessores.Add(prof)
                        Else
                            professorExistente.nTempos += rowProfessor.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                        End If

                    End If
                Next

                ' A subject is exported only if at least one of its rows matched a loaded
                ' professor.
                If rowsProfessores.Count <> 0 Then
                    Dim sDisciplina = New MomentoXInfo2122.TurmasEscola.Disciplina()
                    sDisciplina.disciplina = codigoDisciplinaMISI
                    sDisciplina.professores = rowsProfessores
                    listaDisciplinas_.Add(sDisciplina)
                End If

            Next

            ' Every class must map to a loaded school. A missing one stops the whole listing with
            ' an exception.
            Dim escola As EscolasAgrupamento = dicEscolas.Find(Function(i) i.Pk_EscolaAgrupamento = idEscola)
            If escola Is Nothing Then
                Throw New Exception("Turma sem escola associada.")
            End If
            ' The director is sent as a tax number. It stays 0 when the class has no director or
            ' the stored number is not numeric.
            Dim pkDirector As Integer = 0
            If pkProfessorDirectorTurma <> 0 Then
                ' The director is loaded separately for each class through the Professor
                ' constructor, not taken from dicProfessores.
                Dim objDirector = New Professor(pkProfessorDirectorTurma)
                If IsNumeric(objDirector.NumeroContribuinte) Then
                    pkDirector = CInt(objDirector.NumeroContribuinte)
                End If
            End If

            Dim codigoAnoMISI = GetAno(anoId)

            Dim ts = New MomentoXInfo2122.TurmasEscola()
            ts.disciplinas = listaDisciplinas_
            ts.dt = pkDirector
            ts.escola = CInt(escola.CodigoEscolaMISI)
            ' id is the MISI class code built by ExportacaoMISIService from the export year and
            ' the class key. pkTurma keeps the internal key.
            ts.id = exportService.ConstroiCodigoTurmaParaMISI(AnoExportar, turmaId, False, False, False)
            ts.pkTurma = turmaId
            turmasEscola.Add(ts)

        Next

        Return turmasEscola
    End Function


    ''' <summary>
    ''' Calls the parameterless overload directly, so it uses whatever year and dates the shared
    ''' fields already hold.
    ''' </summary>
    Private Function GetMatriculas() As DataTable
        Return GetMatriculasBasico()
    End Function
    ''' <summary>
    ''' Sets the export year and the two cut-off dates for the chosen moment, then fetches
    ''' enrolments with the parameterless overload. The AnoLectivo record is loaded by its Ano
    ''' column and supplies the term dates.
    ''' </summary>
    Public Function GetMatriculasBasico(ano As Integer, nMomento As Integer) As DataTable
        Dim a As New AnoLectivo(AnoLectivo.Columns.Ano, ano)
        AnoExportar = ano

        ' Moment 0 uses day 31 of month 8 of the given year for both dates. Moments 1 to 4 use the
        ' AnoLectivo term dates. Any other value leaves both date fields as they were.
        Select Case nMomento
            Case 0
                DataExportacao = New Date(ano, 8, 31)
                DataFinalPeriodoParaMT = New Date(ano, 8, 31)
            Case 1
                DataFinalPeriodoParaMT = a.P1DataInicio
                DataExportacao = a.P1DataInicio
            Case 2
                DataFinalPeriodoParaMT = a.P1DataFim
                ' DataExportacao is the day before the next term starts. For example, if P2 begins
                ' on day 10 of a month, the export date is day 9. DataFinalPeriodoParaMT is the
                ' end of the term just finished.
                DataExportacao = a.P2DataInicio.AddDays(-1)
            Case 3
                DataFinalPeriodoParaMT = a.P2DataFim
                DataExportacao = a.P3DataInicio.AddDays(-1)
            Case 4
                DataFinalPeriodoParaMT = a.P3DataFim
                DataExportacao = a.P3DataFim
        End Select
        ' The fields set above are class state. This call runs only after all of them have been
        ' assigned.
        Return GetMatriculasBasico()
    End Function


End Class
