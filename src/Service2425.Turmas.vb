' Builds the class listing for the export year held in AnoExportar and selects the enrolment data
' for a chosen year and moment. One SQL query returns one row per class, MISI subject code,
' teacher and shift. When nifBrirelin is set, extra rows move linked subjects under a primary
' class. The rows are then grouped by class and subject into TurmasEscola objects, with teachers
' identified by NumeroContribuinte. AnoExportar, DataExportacao and DataFinalPeriodoParaMT are
' class state: the two-argument GetMatriculasBasico sets them and then calls the parameterless
' overload.
Imports System.Data.SqlClient
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarDal.GestaoTurma
Imports InovarDal.DataStructRegular
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarServices

Partial Public Class Service2425

    ''' <summary>
    ''' Returns one TurmasEscola per distinct Pk_Turma in the query result. Schools and teachers are
    ''' loaded in batches first, so the per-class loop only searches in-memory lists. The exception
    ''' is the class director, who is loaded one at a time.
    ''' </summary>
    Private Function GenerateListagemTurmas() As List(Of MomentoXInfo2122.TurmasEscola)

        Dim serviceMISI As New GLOBAL_.ExportacaoMISIService
        Dim lista As New List(Of MomentoXInfo2122.TurmasEscola)

        ' The SELECT column order matters: the rows added for linked classes further down are
        ' built positionally in this same order.
        Dim query As String = DALENSINOBASICO.DB.Select(
            "DISTINCT " & Turma.Columns.Pk_Turma,
             Turma.Columns.Fk_Ano,
             Turma.Columns.Fk_Escola,
             Turma.Columns.Designacao,
             OfertaProfessor.Fk_ProfessorColumn.QualifiedName,
             DisciplinaTurmaMISI.Columns.CodigoMISI,
             Turma.Columns.Fk_ProfessorDirectorTurma,
             ProfessorCargaHorarium.Columns.CargaHoraria,
             OfertaTurno.Columns.Pk_OfertaTurno
            ).From(Turma.Schema).InnerJoin(OfertaCurricular.Fk_TurmaColumn, Turma.Pk_TurmaColumn) _
            .InnerJoin(OfertaTurno.Fk_OfertaCurricularColumn, OfertaCurricular.Pk_OfertaCurricularColumn) _
            .LeftOuterJoin(OfertaProfessor.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn) _
            .InnerJoin(LinhaMatricula.Fk_OfertaTurnoColumn, OfertaTurno.Pk_OfertaTurnoColumn) _
            .InnerJoin(Matricula.Pk_MatriculaColumn, LinhaMatricula.Fk_MatriculaColumn).BuildSqlStatement

        ' Joins on both the curricular matrix and the class, so a subject is listed only where
        ' that class has a DisciplinaTurmaMISI entry. LinhaCompCurricular is left-joined so the
        ' WHERE clause below can test it for a missing match.
        query &=
            " Join " & DALENSINOBASICO.Tables.DisciplinaTurmaMISI &
            " ON " & OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName &
            " = " & DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName &
            " and " & Turma.Columns.Pk_Turma &
            " = " & DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName &
            " LEFT OUTER JOIN " & DALENSINOBASICO.Tables.LinhaCompCurricular &
            " ON " & LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName &
            " = " & LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName

        ' Workload is matched per shift and per teacher, so CargaHoraria is NULL when that teacher
        ' has no workload row for the shift. Requiring Pk_LinhaCompCurricular to be null keeps
        ' only enrolment lines that have no LinhaCompCurricular row. Both export flags must be
        ' non-zero.
        query &=
            " LEFT OUTER JOIN " & DALENSINOBASICO.Tables.ProfessorCargaHorarium &
            " ON " & ProfessorCargaHorarium.Fk_OfertaTurnoColumn.QualifiedName &
            " = " & OfertaTurno.Pk_OfertaTurnoColumn.QualifiedName &
            " AND " & ProfessorCargaHorarium.Fk_ProfessorColumn.QualifiedName &
            " = " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName &
            " Where " & Turma.Columns.AnoLectivo & " = @AnoExportar " &
            " And " & DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 " &
            " And " & Matricula.Columns.ExportaAlunoMISI & " <> 0 " &
            " And " & LinhaMatricula.Fk_SituacaoMatriculaColumn.QualifiedName & " not in (8) " &
            " And " & LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null " &
            " GROUP BY " & Turma.Columns.Pk_Turma & ", " & Turma.Columns.Fk_Ano & ", " & Turma.Columns.Fk_Escola & ", " & Turma.Columns.Designacao & ", " & OfertaProfessor.Fk_ProfessorColumn.QualifiedName & ", " & DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & Turma.Columns.Fk_ProfessorDirectorTurma & ", " & ProfessorCargaHorarium.Columns.CargaHoraria & ", " & OfertaTurno.Columns.Pk_OfertaTurno

        ' lista2 is a DataTable; everything below reads from it, and the linked-class branch may
        ' append rows to it.
        Dim lista2 = SQL.Q(BdItem.Outsourcing, query, SQL.Parameter("AnoExportar", AnoExportar))

        If nifBrirelin Then
            ' Finds pairs of different classes in the same FK_Ano where a student enrolled in
            ' class TP attends a shift whose curricular offer belongs to class TS.
            Dim qExtra = SQL.Q(BdItem.Outsourcing,
                               "select distinct tp.PK_Turma TurmaP, ts.PK_Turma TurmaS, PK_OfertaTurno from M_Matricula join M_Turma TP on FK_Turma = TP.PK_Turma join M_LinhaMatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular OC on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma TS on OC.FK_Turma = TS.PK_Turma where tp.FK_Ano in (14, 15, 16) and tp.FK_Ano = ts.FK_Ano and tp.PK_Turma <> ts.PK_Turma and tp.anolectivo = @AnoExportar ",
                               SQL.Parameter("AnoExportar", AnoExportar))

            For Each rPai As DataRow In qExtra.Rows 'apenas para não alterar a nomenclatura abaixo
                Dim pkTurma = rPai.Try("TurmaP", 0)
                Dim pkTurmaS = rPai.Try("TurmaS", 0)
                Dim offT = rPai.Try("PK_OfertaTurno", 0)

                ' rTurmaP supplies the primary class's identity; rTurmasSLigadas are the secondary
                ' class's query rows for that exact shift.
                Dim rTurmaP = lista2.Select("Pk_Turma = " & pkTurma).FirstOrDefault
                Dim rTurmasSLigadas = lista2.Select("PK_OfertaTurno = " & offT & " And Pk_Turma = " & pkTurmaS)

                ' Each new row combines the primary class's id, name and director with the
                ' secondary row's year, school, teacher, subject code, workload and shift. As a
                ' result, the grouping below lists that subject under the primary class.
                For Each rFilho In rTurmasSLigadas
                    Dim novaLinha As New List(Of Object)
                    novaLinha.Add(rTurmaP.Try(Turma.Columns.Pk_Turma, 0))
                    novaLinha.Add(rFilho.Try(Turma.Columns.Fk_Ano, 0))
                    novaLinha.Add(rFilho.Try(Turma.Columns.Fk_Escola, 0))
                    novaLinha.Add(rTurmaP.Try(Turma.Columns.Designacao))
                    novaLinha.Add(rFilho.Try(OfertaProfessor.Columns.Fk_Professor, 0))
                    novaLinha.Add(rFilho.Try(DisciplinaTurmaMISI.Columns.CodigoMISI, 0))
                    novaLinha.Add(rTurmaP.Try(Turma.Columns.Fk_ProfessorDirectorTurma, 0))
                    novaLinha.Add(rFilho.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0))
                    novaLinha.Add(rFilho.Try(OfertaTurno.Columns.Pk_OfertaTurno, 0))
                    lista2.Rows.Add(novaLinha.ToArray)
                Next
            Next
        End If

        ' Only schools and teachers actually referenced by lista2 are loaded, each in a single IN
        ' query.
        Dim listaEscolasDistintas = lista2.Distinct(Turma.Columns.Fk_Escola)
        Dim listaSelectAgrupamento = (New EscolasAgrupamentoCollection).Where(EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, SubSonic.Comparison.In, listaEscolasDistintas).Load.GetList

        ' Subject teachers and class directors are loaded into one list.
        Dim idsProfessores = lista2.Distinct(OfertaProfessor.Columns.Fk_Professor).ToList
        idsProfessores.AddRange(lista2.Distinct(Turma.Columns.Fk_ProfessorDirectorTurma))
        Dim listaSelectProfessoresTurma = (New ProfessorCollection).Where(Professor.Columns.Pk_Professor, SubSonic.Comparison.In, idsProfessores).Load.GetList

        Dim listaTurmas As List(Of Integer) = lista2.Distinct(Turma.Columns.Pk_Turma)

        Dim serviceTurmaExtra As New DadosExtraTurmaService

        For Each pkTurma In listaTurmas
            Dim rTurmas As DataRow() = lista2.Select(Turma.Columns.Pk_Turma & " = " & pkTurma)
            Dim ano As Integer = rTurmas.FirstOrDefault.Try(Turma.Columns.Fk_Ano, 0)
            Dim escola As Integer = rTurmas.FirstOrDefault.Try(Turma.Columns.Fk_Escola, 0)
            Dim designacao As String = rTurmas.FirstOrDefault.Try(Of String)(Turma.Columns.Designacao, "")
            Dim directorTurma As Integer = rTurmas.FirstOrDefault.Try(Turma.Columns.Fk_ProfessorDirectorTurma, 0)

            ' Lesson length defaults to 45 minutes unless the class has a ConfigTurmaSumario
            ' record, which overrides it for every teacher in the class.
            Dim minutosTempoLectivo As Integer = 45
            If serviceTurmaExtra.Exists(pkTurma, IDadosExtraTurmaService.Key.ConfigTurmaSumario) Then
                minutosTempoLectivo = serviceTurmaExtra.Get(Of ConfigTurmaSumario)(pkTurma).MinutosTempoLectivo
            End If

            Dim listaByDisciplina As List(Of Integer) = rTurmas.Distinct(DisciplinaTurmaMISI.Columns.CodigoMISI)
            Dim disciplinas As New List(Of MomentoXInfo2122.TurmasEscola.Disciplina)
            For Each codigoMISI In listaByDisciplina
                ' Collects every row for this class with the same subject code, one per teacher
                ' and shift combination.
                Dim rByDisciplina As IEnumerable(Of DataRow) = rTurmas.Where(Function(p) p.Try(Of Integer)(DisciplinaTurmaMISI.Columns.CodigoMISI, 0) = codigoMISI)
                Dim professores As New List(Of MomentoXInfo2122.TurmasEscola.Disciplina.Professor)
                For Each r In rByDisciplina
                    Dim pkProfessor As Integer = r.Try(OfertaProfessor.Columns.Fk_Professor, 0)

                    ' A NULL teacher from the left join reads as 0 and matches no loaded
                    ' Professor, so that row is skipped.
                    Dim dbProfessor As Professor = listaSelectProfessoresTurma.Find(Function(p) p.Pk_Professor = pkProfessor)
                    If dbProfessor Is Nothing Then Continue For

                    ' Teachers are merged by their numeric NumeroContribuinte, so a teacher's
                    ' workloads across shifts add up: rows with 2 and 3 give nTempos 5. A
                    ' non-numeric NumeroContribuinte becomes 0, so such teachers share one entry.
                    Dim dbProfessorAdd As MomentoXInfo2122.TurmasEscola.Disciplina.Professor = professores.Find(Function(p) p.idProfessor = If(IsNumeric(dbProfessor.NumeroContribuinte), CInt(dbProfessor.NumeroContribuinte), 0))
                    If dbProfessorAdd Is Nothing Then
                        dbProfessorAdd = New MomentoXInfo2122.TurmasEscola.Disciplina.Professor()
                        dbProfessorAdd.idProfessor = If(IsNumeric(dbProfessor.NumeroContribuinte), CInt(dbProfessor.NumeroContribuinte), 0)
                        dbProfessorAdd.externo = dbProfessor.ProfessorExternoEscola
                        dbProfessorAdd.nTempos = r.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                        dbProfessorAdd.duracaoTempo = minutosTempoLectivo
                        professores.Add(dbProfessorAdd)
                    Else
                        dbProfessorAdd.nTempos += r.Try(ProfessorCargaHorarium.Columns.CargaHoraria, 0)
                    End If
                Next

                ' A subject whose rows yielded no known teacher is left out of the class.
                If professores.Count = 0 Then Continue For

                Dim disciplina As New MomentoXInfo2122.TurmasEscola.Disciplina()
                disciplina.disciplina = codigoMISI
                disciplina.professores = professores
                disciplinas.Add(disciplina)
            Next

            ' A school code missing from EscolasAgrupamento stops the whole listing with an
            ' exception instead of skipping the class.
            Dim agrupamento As EscolasAgrupamento = listaSelectAgrupamento.Find(Function(p) p.Pk_EscolaAgrupamento = escola)
            If agrupamento Is Nothing Then
                Throw New Exception("Turma sem escola associada.")
            End If

            Dim nifDirectorTurma As Integer = 0
            ' Any non-zero director id counts as True here. A director whose NumeroContribuinte is
            ' not numeric leaves dt at 0.
            If directorTurma Then
                Dim db As New Professor(directorTurma)
                If IsNumeric(db.NumeroContribuinte) Then
                    nifDirectorTurma = CInt(db.NumeroContribuinte)
                End If
            End If

            Dim db_ano = GetAno(ano)
            Dim turmaInfo As New MomentoXInfo2122.TurmasEscola
            turmaInfo.disciplinas = disciplinas
            turmaInfo.dt = nifDirectorTurma
            turmaInfo.escola = CInt(agrupamento.CodigoEscolaMISI)
            ' The class code sent in id is built from AnoExportar and pkTurma; pkTurma is also
            ' kept separately.
            turmaInfo.id = serviceMISI.ConstroiCodigoTurmaParaMISI(AnoExportar, pkTurma, False, False, False)
            turmaInfo.pkTurma = pkTurma
            lista.Add(turmaInfo)
        Next

        Return lista
    End Function
    ''' <summary>
    ''' Uses whatever year and dates are currently stored in the class fields.
    ''' </summary>
    Private Function GetMatriculas() As DataTable
        Return GetMatriculasBasico()
    End Function
    ''' <summary>
    ''' Sets the export year and the two reference dates for moment nMomento from the AnoLectivo
    ''' record for ano, then delegates to the parameterless overload.
    ''' </summary>
    Function GetMatriculasBasico(ano As Integer, nMomento As Integer) As DataTable

        Dim db As New InovarDal.DALIDENT.AnoLectivo(InovarDal.DALIDENT.AnoLectivo.Columns.Ano, ano)
        AnoExportar = ano

        ' Moment 0 uses 31 August of ano for both dates. Moments 2 and 3 set DataExportacao to the
        ' day before the next period starts: a P2DataInicio of 6 January gives 5 January. Any
        ' other value leaves both dates as they were.
        Select Case nMomento
            Case 0
                DataExportacao = New Date(ano, 8, 31)
                DataFinalPeriodoParaMT = New Date(ano, 8, 31)
            Case 1
                DataFinalPeriodoParaMT = db.P1DataInicio
                DataExportacao = db.P1DataInicio
            Case 2
                DataFinalPeriodoParaMT = db.P1DataFim
                DataExportacao = db.P2DataInicio.AddDays(-1)
            Case 3
                DataFinalPeriodoParaMT = db.P2DataFim
                DataExportacao = db.P3DataInicio.AddDays(-1)
            Case 4
                DataFinalPeriodoParaMT = db.P3DataFim
                DataExportacao = db.P3DataFim
        End Select

        Return GetMatriculasBasico()
    End Function

End Class
