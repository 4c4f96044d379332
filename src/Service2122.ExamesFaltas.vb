Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data

Partial Public Class Service2122

    ''' <summary>
    ''' Saves a new export record for the moment and returns its students, with the classes. A
    ''' home-schooled student replaces the enrolled ones with the same document number. Moment 0 of
    ''' this year is Service1920's.
    ''' </summary>
    Public Function LoadDataMomento(versao As String, momento As Integer, responsavel As String, email As String, telefone As String, fax As String) As MomentoXInfo2122
        ' The saved record returned here, not the raw arguments, supplies the export date and the
        ' contact fields set on the result below.
        Dim exportacao = Service1920.GuardaExportacao(momento, versao, responsavel, email, telefone, fax)
        Dim alunos = GenerateInfoAlunos(momento)
        Dim domesticos = GenerateInfoDomestico(momento)
        ' Distinct keeps each document number once, so the lookup on the next line scans a shorter
        ' array. An empty or null number may still be in it.
        Dim bisDomesticos = domesticos.Select(Function(x) x.bi).Distinct.ToArray
        ' Enrolled students with no document number are always kept, even when a home-schooled
        ' student also has none. For example, an enrolled student with bi Nothing is never removed
        ' here.
        alunos.RemoveAll(Function(x) Not String.IsNullOrEmpty(x.bi) AndAlso bisDomesticos.Contains(x.bi))
        ' Home-schooled students are appended after the remaining enrolled ones, so the list holds
        ' enrolled students first.
        alunos.AddRange(domesticos)
        ' The school year string is built from the shared export year: AnoExportar 2021 gives
        ' "2021/2022". The class listing is generated last and reads the same shared year.
        Return New MomentoXInfo2122 With {.alunos = alunos, .codAgrupamento = Service1920.CodigoAgrupamento(), .anoLetivo = SharedVars.AnoExportar & "/" & (SharedVars.AnoExportar + 1),
            .dataExportacao = exportacao.DataEnvio, .responsavel = exportacao.NomeResponsavel, .responsavelEmail = exportacao.EmailResponsavel,
            .responsavelTele = exportacao.TelefoneResponsavel, .responsavelFax = exportacao.FaxResponsavel, .versao = versao, .turma = GenerateListagemTurmas()}
    End Function

#Region "Classificações e faltas"

    ''' <summary>
    ''' Exam mark and final grade of each enrolment line, keyed by line. Enrolments with stored
    ''' secondary marks take them from there; the others are graded from the year's exam records.
    ''' An empty string means the value is not exported.
    ''' </summary>
    Private Function GetNotasExame(lIdMatricula As List(Of Int32)) As Dictionary(Of Int32, ClassificacaoExameEFinal)
        ' Keyed by enrolment line. A key written twice keeps the last value, in both the
        ' stored-marks pass and the exam-record pass.
        Dim notas As New Dictionary(Of Int32, ClassificacaoExameEFinal)
        ' Used only to turn the stored NotaCF and Nota_Cfd values into Double.
        Dim util As New InovarServices.GLOBAL_.UtilService
        ' Every join is inner, so only enrolment lines that have a secondary-marks row and a
        ' matching correspondence row for their matrix are returned. DISTINCT collapses the
        ' repeats that several correspondence rows would cause.
        Dim sSql = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula, DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula,
                DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos,
                DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.NotaCF, DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_Cfd).
            From(DALENSINOBASICO.Matricula.Schema).
            InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn).
            InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn).
            InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn).
            InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn).
            InnerJoin(DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn).
            InnerJoin(DALENSINOBASICO.LinhaMatriculaNota.Fk_LinhaMatriculaColumn, DALENSINOBASICO.LinhaMatricula.Pk_LinhaMatriculaColumn).
            InnerJoin(DALENSINOBASICO.LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn, DALENSINOBASICO.LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn).
            InnerJoin(DALENSINOBASICO.CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn).
            BuildSqlStatement()
        ' DefaultIfEmpty(-1) keeps the IN list non-empty when no ids are passed, so the statement
        ' stays valid SQL.
        Dim dt = SQL.Q(BdItem.InovarDb, sSql & " Where " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.DefaultIfEmpty(-1).ToCsv & ")", SQL.EmptyParam)

        ' A line can come back in more than one row if its mark columns differ; the row read last
        ' decides its entry.
        For Each dr As DataRow In dt.Rows
            ' The exam is the higher phase in points. With an exam the final grade is Nota_Cfd;
            ' without one it is NotaCF or Nota_Cfd, the higher when both are set. 0 is no value.
            Dim exame = Math.Max(dr.Try(DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, 0), dr.Try(DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos, 0))
            Dim cf As Double = util.CDouble(dr.Try(DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.NotaCF))
            Dim cfd As Double = util.CDouble(dr.Try(DALENSINOBASICO.LinhaMatriculaNotasSecundario.Columns.Nota_Cfd))
            ' For example, exam 0 with cf 12 and cfd 0 gives 12. Exam 16 with cf 12 and cfd 0
            ' gives 0, which becomes an empty final grade.
            Dim final = If(exame <> 0 OrElse cf = 0, cfd, If(cfd = 0, cf, Math.Max(cf, cfd)))
            ' A row without a line key is stored under 0. CStr follows the current culture, so a
            ' decimal mark may be written with a comma.
            notas(dr.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)) = New ClassificacaoExameEFinal With {
                .NotaExame = If(exame <> 0, CStr(exame), ""), .NotaFinal = If(final <> 0, CStr(final), "")}
        Next

        ' Any enrolment with at least one stored-marks row is left out of the second pass. Its
        ' lines without stored marks therefore get no entry at all.
        Dim comNotas = dt.Distinct(DALENSINOBASICO.Matricula.Columns.Pk_Matricula)
        ' Distinct keeps repeated enrolment ids out of the IN list built on the next line.
        Dim restantes = lIdMatricula.Where(Function(x) Not comNotas.Contains(x)).Distinct
        ' The shared line query gets its WHERE appended as text. -1 again stands in when every
        ' enrolment already had stored marks.
        Dim dtExames = SQL.Q(BdItem.InovarDb, LinhasParaExame().BuildSqlStatement() & " Where " & DALENSINOBASICO.Matricula.Columns.Pk_Matricula & " In (" & restantes.DefaultIfEmpty(-1).ToCsv & ")", SQL.EmptyParam)
        ' With no lines left to grade, only the first pass's marks are returned.
        If dtExames.Rows.Count = 0 Then Return notas

        ' Exam records are read for the school year of the first row only.
        Dim anoLect As Int32 = dtExames.Rows(0).Try(DALENSINOBASICO.Turma.Columns.AnoLectivo, 0)
        ' All of the year's exam records are loaded once and searched in memory for each line,
        ' rather than queried per line.
        Dim registos = New DALENSINOBASICO.RegistoExameCollection().Where(DALENSINOBASICO.RegistoExame.Columns.AnoLectivo, anoLect).Load.GetList
        Dim exames As New InovarServices.EnsinoBasico.ExamesService
        For Each dr As DataRow In dtExames.Rows
            Dim idLm As Int32 = dr.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
            Dim idAluno As Int32 = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim idDisc As Int32 = dr.Try(DALENSINOBASICO.MatrizCurricular.Columns.Fk_Disciplina, 0)
            Dim idNivel As Int32 = dr.Try(DALENSINOBASICO.Curso.Columns.Fk_NivelEnsino, 0)
            ' Find returns the first record for the student and subject, so any further records
            ' for that pair are ignored.
            Dim reg = registos.Find(Function(x) x.Fk_Aluno = idAluno AndAlso x.Fk_Disciplina = idDisc)

            ' Without an exam record the final grade is computed with empty phases.
            If reg Is Nothing Then
                notas(idLm) = New ClassificacaoExameEFinal With {.NotaExame = "", .NotaFinal = exames.GetFinalScoreByLinhaMatricula("", "", False, idNivel, False, idLm)}
                Continue For
            End If

            ' The higher phase is turned into a string here. The next line compares that string
            ' numerically. For example, phases 12 and 15 give "15".
            Dim notaExame As String = If(reg.NotaExame1Fase > reg.NotaExame2Fase, reg.NotaExame1Fase, reg.NotaExame2Fase)
            ' A zero or negative best phase gives an empty exam mark. GetNotasExameDomestico
            ' clears only negatives.
            If notaExame <= 0 Then notaExame = ""
            ' From 2016 a stored phase is passed even when negative; before, negative is no mark.
            Dim fase1 As String = If(anoLect >= 2016, If(reg.NotaExame1FaseHasValue, reg.NotaExame1Fase, ""), If(reg.NotaExame1Fase < 0, "", reg.NotaExame1Fase))
            Dim fase2 As String = If(anoLect >= 2016, If(reg.NotaExame2FaseHasValue, reg.NotaExame2Fase, ""), If(reg.NotaExame2Fase < 0, "", reg.NotaExame2Fase))
            ' Unlike the no-record case, the external flag from the record is passed on.
            Dim final As String = exames.GetFinalScoreByLinhaMatricula(fase1, fase2, False, idNivel, reg.AlunoExterno, idLm)
            ' Only a numeric negative result is cleared; a non-numeric result is kept as returned.
            If IsNumeric(final) AndAlso final < 0 Then final = ""
            ' External students export neither value.
            notas(idLm) = If(reg.AlunoExterno, New ClassificacaoExameEFinal With {.NotaExame = "", .NotaFinal = ""}, New ClassificacaoExameEFinal With {.NotaExame = notaExame, .NotaFinal = final})
        Next
        Return notas
    End Function

    ''' <summary>
    ''' Exam mark and final grade of the export year's enrolment lines of the given students, from
    ''' the exam records; a line without a record gets both empty. A zero exam mark is kept.
    ''' </summary>
    Private Function GetNotasExameDomestico(lIdAluno As List(Of Int32)) As Dictionary(Of Int32, ClassificacaoExameEFinal)
        Dim notas As New Dictionary(Of Int32, ClassificacaoExameEFinal)
        ' Unlike GetNotasExame, the lines are filtered here to the export year. Each row, and so
        ' the first row read next, is of that year.
        Dim dt = LinhasParaExame().Where(DALENSINOBASICO.Matricula.Columns.Fk_Aluno).In(lIdAluno).And(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).ExecuteDataSet.Tables(0)
        If dt.Rows.Count = 0 Then Return notas

        ' Exam records are loaded for the export year, because every row carries it.
        Dim registos = New DALENSINOBASICO.RegistoExameCollection().Where(DALENSINOBASICO.RegistoExame.Columns.AnoLectivo, dt.Rows(0).Try(DALENSINOBASICO.Turma.Columns.AnoLectivo, 0)).Load.GetList
        Dim exames As New InovarServices.EnsinoBasico.ExamesService
        For Each dr As DataRow In dt.Rows
            Dim idLm As Int32 = dr.Try(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
            Dim idAluno As Int32 = dr.Try(DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
            Dim idDisc As Int32 = dr.Try(DALENSINOBASICO.MatrizCurricular.Columns.Fk_Disciplina, 0)
            Dim reg = registos.Find(Function(x) x.Fk_Aluno = idAluno AndAlso x.Fk_Disciplina = idDisc)
            ' With no exam record, both values are empty. The final grade is not computed, unlike
            ' in GetNotasExame.
            If reg Is Nothing Then
                notas(idLm) = New ClassificacaoExameEFinal With {.NotaExame = "", .NotaFinal = ""}
                Continue For
            End If
            ' The higher phase becomes a string. For example, phases 0 and -1 give "0", which the
            ' next line keeps.
            Dim notaExame As String = If(reg.NotaExame1Fase > reg.NotaExame2Fase, reg.NotaExame1Fase, reg.NotaExame2Fase)
            If notaExame < 0 Then notaExame = ""
            ' Negative phases are passed as empty strings whatever the year; there is no 2016
            ' split here.
            notas(idLm) = New ClassificacaoExameEFinal With {.NotaExame = notaExame,
                .NotaFinal = exames.GetFinalScoreByLinhaMatricula(If(reg.NotaExame1Fase < 0, "", reg.NotaExame1Fase), If(reg.NotaExame2Fase < 0, "", reg.NotaExame2Fase), False,
                                                                 dr.Try(DALENSINOBASICO.Curso.Columns.Fk_NivelEnsino, 0), reg.AlunoExterno, idLm)}
        Next
        Return notas
    End Function

    ''' <summary>
    ''' Enrolment lines with student, subject, school year and level, which exam records are
    ''' matched against.
    ''' </summary>
    Private Function LinhasParaExame() As SubSonic.SqlQuery
        ' The query is returned unbuilt, so each caller adds its own filter. GetNotasExame appends
        ' a text WHERE, and GetNotasExameDomestico chains Where calls. The inner join to Curso
        ' drops lines whose matrix has no course.
        Return DALENSINOBASICO.DB.Select(DALENSINOBASICO.LinhaMatricula.Columns.Pk_LinhaMatricula, DALENSINOBASICO.Matricula.Columns.Fk_Aluno, DALENSINOBASICO.MatrizCurricular.Columns.Fk_Disciplina,
                DALENSINOBASICO.Turma.Columns.AnoLectivo, DALENSINOBASICO.Curso.Columns.Fk_NivelEnsino).
            From(DALENSINOBASICO.Matricula.Schema).
            InnerJoin(DALENSINOBASICO.Turma.Pk_TurmaColumn, DALENSINOBASICO.Matricula.Fk_TurmaColumn).
            InnerJoin(DALENSINOBASICO.LinhaMatricula.Fk_MatriculaColumn, DALENSINOBASICO.Matricula.Pk_MatriculaColumn).
            InnerJoin(DALENSINOBASICO.OfertaTurno.Pk_OfertaTurnoColumn, DALENSINOBASICO.LinhaMatricula.Fk_OfertaTurnoColumn).
            InnerJoin(DALENSINOBASICO.OfertaCurricular.Pk_OfertaCurricularColumn, DALENSINOBASICO.OfertaTurno.Fk_OfertaCurricularColumn).
            InnerJoin(DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn).
            InnerJoin(DALENSINOBASICO.Curso.Pk_CursoColumn, DALENSINOBASICO.MatrizCurricular.Fk_CursoColumn)
    End Function

    ''' <summary>
    ''' One row per distinct student, level, enrolment and school year, over every year, for
    ''' enrolments dated up to the export date; the caller counts a student's enrolments per level.
    ''' </summary>
    Private Function GetNumeroDeMatriculasAlunos(lIdAlunos As List(Of Int32)) As DataTable
        ' Matricula is joined to Turma only to bring in the school year. DISTINCT gives one row
        ' per student, level, enrolment and year.
        Dim sSql = DALENSINOBASICO.DB.Select("DISTINCT " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno, DALENSINOBASICO.Matricula.Columns.Fk_Nivel, DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                                             DALENSINOBASICO.Turma.Columns.AnoLectivo).From(DALENSINOBASICO.Turma.Schema).InnerJoin(DALENSINOBASICO.Matricula.Fk_TurmaColumn, DALENSINOBASICO.Turma.Pk_TurmaColumn).BuildSqlStatement()
        ' The -1 default keeps the IN list valid for an empty student list. The date comparison
        ' uses the parameter added on the next line.
        sSql &= " where " & DALENSINOBASICO.Matricula.Columns.Fk_Aluno & " in (" & lIdAlunos.DefaultIfEmpty(-1).ToCsv & ") and " &
            New InovarServices.GLOBAL_.UtilService().SQLDateLessOrEqual(DALENSINOBASICO.Matricula.DataMatriculaColumn.QualifiedName, "@DataExportacao")
        ' .Date drops the time part, so enrolments dated on the export day itself pass the
        ' less-or-equal test.
        Return SQL.Q(BdItem.InovarDb, sSql, SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))
    End Function

    ' Absences per enrolment line of types 1 (unjustified) and 4 (justified): over all dates
    ' (Totais) or in the export window; the Modulos ones per "aluno#módulo" in the window.
    Private Function GetFaltasInjustificadasTotais(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return Service1920.ContaFaltas(Of Int32)(lIdMatriculas, 1, False, False)
    End Function

    Private Function GetFaltasJustificadasTotais(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return Service1920.ContaFaltas(Of Int32)(lIdMatriculas, 4, False, False)
    End Function

    Private Function GetFaltasInjustificadas(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return Service1920.ContaFaltas(Of Int32)(lIdMatriculas, 1, True, False)
    End Function

    Private Function GetFaltasJustificadas(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of Int32, Int32)
        Return Service1920.ContaFaltas(Of Int32)(lIdMatriculas, 4, True, False)
    End Function

    Private Function GetFaltasInjustificadasModulos(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of String, Int32)
        Return Service1920.ContaFaltas(Of String)(lIdMatriculas, 1, True, True)
    End Function

    Private Function GetFaltasJustificadasModulos(lIdMatriculas As IEnumerable(Of Int32)) As Dictionary(Of String, Int32)
        Return Service1920.ContaFaltas(Of String)(lIdMatriculas, 4, True, True)
    End Function

#End Region

#Region "Como em Service1920"

    ''' <summary>
    ''' Each wrapper in this region builds a new service instance per call. No instance is reused
    ''' between calls, so a wrapper called inside a loop constructs one instance each time.
    ''' </summary>
    Private Function GetIdentificacoes(lId As IEnumerable(Of Int32)) As DataTable
        Return New Service1920().GetIdentificacoes(lId)
    End Function

    Private Function GetEEs(lIdEE As IEnumerable(Of Int32)) As DataTable
        Return New Service1920().GetEEs(lIdEE)
    End Function

    Private Function GetEquivalenciasMISIVocacional() As DataTable
        Return New Service1920().GetEquivalenciasMISIVocacional()
    End Function

    Private Function GetAno(id As Int32) As String
        Return New Service1920().GetAno(id)
    End Function

    Private Function GetIDEscalao(anoLetivo As Int32, escalao As String) As Int32
        Return New Service1920().GetIDEscalao(anoLetivo, escalao)
    End Function

    Private Function GetSituacaoAluno(idSit As Int32, nascimento As Date, dataSituacao As Date, cei As Boolean) As Int32
        Return New Service1920().GetSituacaoAluno(idSit, nascimento, dataSituacao, cei)
    End Function

    Private Function GetSituacaoMomento4(idSit As Int32, transitaExtenso As String, idAverb As Int32, idAno As Int32, cei As Boolean, nascimento As Date, dataSituacao As Date) As Int32
        Return New Service1920().GetSituacaoMomento4(idSit, transitaExtenso, idAverb, idAno, cei, nascimento, dataSituacao)
    End Function

    Private Function GetParentesco(id As Int32, parentescos As List(Of DALMISI.Parentesco_Misi)) As Int32
        Return New Service1920().GetParentesco(id, parentescos)
    End Function

    Private Function GetSituacaoEmprego(id As Int32, sitEmprego As List(Of DALMISI.SituacaoEmprego_Misi)) As Int32
        Return New Service1920().GetSituacaoEmprego(id, sitEmprego)
    End Function

    Private Function GetProfissao(id As Int32, profissoes As List(Of DALMISI.Profissao_Misi)) As String
        Return New Service1920().GetProfissao(id, profissoes)
    End Function

    Private Function GetFormacaoAcademica(id As Int32, fAcademica As List(Of DALMISI.FormacaoAcademica_Misi)) As Int32
        Return New Service1920().GetFormacaoAcademica(id, fAcademica)
    End Function

    Private Function GetNacionalidade(id As Int32, nacionalidades As List(Of DALMISI.Nacionalidade_Misi)) As String
        Return New Service1920().GetNacionalidade(id, nacionalidades)
    End Function

    ''' <summary>
    ''' Address lookups delegate to Service2324, not Service1920, despite the region name.
    ''' </summary>
    Public Function GetDistritoConcelhoFreguesia(idFreguesia As Int32, freguesias As List(Of DALMISI.Freguesias_Misi)) As Tuple(Of String, String, String)
        Return New Service2324().GetDistritoConcelhoFreguesia(idFreguesia, freguesias)
    End Function

    Public Function GetFullCP(idCP As Int32, lCPs As List(Of DALMISI.T_Codigos_Postai)) As String
        Return New Service2324().GetFullCP(idCP, lCPs)
    End Function

    ''' <summary>
    ''' The document-number check helpers delegate to Service, not to a year-specific service.
    ''' </summary>
    Public Function DaDigitoBI(bi As String) As Int32
        Return New Service().DaDigitoBI(bi)
    End Function

    Public Function DaControloCC(nDoc As String) As List(Of String)
        Return New Service().DaControloCC(nDoc)
    End Function

#End Region

End Class
