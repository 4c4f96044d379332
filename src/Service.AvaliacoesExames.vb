' Reads enrolment, grade and exam data from the Tratado database and shapes it into tables and
' dictionaries for export. Two evaluation queries share one column list and join chain but select
' by enrolment or by student and apply different filters. A separate lookup turns each student's
' transition text into a numeric code. Exam and final grades are built in two passes: stored
' secondary grades first, then, for enrolments those rows did not cover, exam registrations
' evaluated through ExamesService. The per-student methods depend on SharedVars.AnoExportar being
' set for the year being exported.
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports InovarServices.FINANCEIRO
Imports Inovar.InovarServicesBaseDados
Imports InovarDal

Partial Public Class Service

    ''' <summary>
    ''' Returns one row per distinct combination of enrolment, class, MISI discipline and enrolment
    ''' line, with the three period grades. The grades come through a left outer join, so lines
    ''' without a LinhaMatriculaNota row are still returned with empty grade columns.
    ''' </summary>
    Private Function GetAvaliacoes(lIdMatricula As IEnumerable(Of Integer)) As DataTable

        Dim SQLCMD As String = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Fk_TurmaColumn.QualifiedName + " AS TurmaPrincipal", DisciplinaTurmaMISI.Columns.CodigoMISI, DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, Turma.Columns.Pk_Turma,
                               Turma.Columns.Designacao, Turma.Columns.Fk_Ano, LinhaMatricula.Columns.Pk_LinhaMatricula, LinhaMatriculaNota.Columns.Nota1P, LinhaMatriculaNota.Columns.Nota2P, LinhaMatriculaNota.Columns.Nota3P,
                               DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina).From(Matricula.Schema).InnerJoin(LinhaMatricula.Fk_MatriculaColumn,
                                                       Matricula.Pk_MatriculaColumn).LeftOuterJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn,
                                                       LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(
                                                Turma.Pk_TurmaColumn, OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement

        ' This left join pairs with the "is null" test at the end of the WHERE clause, so only
        ' enrolment lines with no LinhaCompCurricular row are kept.
        SQLCMD += " left outer join " + Tables.LinhaCompCurricular + " on " + LinhaMatricula.Pk_LinhaMatriculaColumn.QualifiedName + " = " + LinhaCompCurricular.Fk_LinhaMatriculaColumn.QualifiedName
        ' Inner join on both the curricular matrix and the class. Lines whose matrix and class
        ' have no DisciplinaTurmaMISI row are dropped entirely.
        SQLCMD += " Join " & Tables.DisciplinaTurmaMISI & " ON " & OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & Turma.Columns.Pk_Turma & " = " & DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName
        ' Left join on the discipline and the enrolment, so ParametroDisciplina is empty when the
        ' student has no row of their own for that discipline.
        SQLCMD += " left join " & Tables.DisciplinaTurmaMISIAluno & " ON " & DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName
        ' The ids are written into the statement as a comma-separated list. Only disciplines and
        ' enrolments with their export flags non-zero are selected.
        SQLCMD += " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ") And " & DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 "
        SQLCMD += " And " & Matricula.Columns.ExportaAlunoMISI & " <> 0 "
        ' isnull makes a null MelhoriaSecundario count as 0, so lines with no value are kept and
        ' only non-zero ones are excluded.
        SQLCMD += " and isnull(" & LinhaMatricula.Columns.MelhoriaSecundario & ", 0) = 0 "
        ' Lines with situation 5 or 8 are excluded.
        SQLCMD += " And " & LinhaMatricula.Columns.Fk_SituacaoMatricula & " not in (5, 8) "
        SQLCMD += " and " & LinhaCompCurricular.Columns.Pk_LinhaCompCurricular & " is null"

        Dim dtAvaliacoes = SQL.Q(BaseDados.Tratado, SQLCMD)

        dtAvaliacoes.UnNullify()

        Return dtAvaliacoes

    End Function

    ''' <summary>
    ''' Uses the same columns and base joins as GetAvaliacoes, but selects by student id and limits
    ''' the classes to the export year. Unlike GetAvaliacoes, it has no LinhaCompCurricular
    ''' anti-join and no MelhoriaSecundario filter, and it excludes only situation 5.
    ''' </summary>
    Private Function GetAvaliacoesDomestico(lIdAluno As IEnumerable(Of Integer)) As DataTable

        Dim SQLCMD As String = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, Matricula.Columns.Fk_Aluno, Matricula.Fk_TurmaColumn.QualifiedName + " AS TurmaPrincipal", DisciplinaTurmaMISI.Columns.CodigoMISI, DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI, Turma.Columns.Pk_Turma,
                               Turma.Columns.Designacao, Turma.Columns.Fk_Ano, LinhaMatricula.Columns.Pk_LinhaMatricula, LinhaMatriculaNota.Columns.Nota1P, LinhaMatriculaNota.Columns.Nota2P, LinhaMatriculaNota.Columns.Nota3P,
                               DisciplinaTurmaMISIAluno.Columns.ParametroDisciplina).From(Matricula.Schema).InnerJoin(LinhaMatricula.Fk_MatriculaColumn,
                                                       Matricula.Pk_MatriculaColumn).LeftOuterJoin(LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn,
                                                       LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(
                                                Turma.Pk_TurmaColumn, OfertaCurricular.Fk_TurmaColumn).BuildSqlStatement

        SQLCMD += " Join " & Tables.DisciplinaTurmaMISI & " ON " & OfertaCurricular.Fk_MatrizCurricularColumn.QualifiedName & " = " & DisciplinaTurmaMISI.Fk_MatrizCurricularColumn.QualifiedName & " and " & Turma.Columns.Pk_Turma & " = " & DisciplinaTurmaMISI.Fk_TurmaColumn.QualifiedName
        SQLCMD += " left join " & Tables.DisciplinaTurmaMISIAluno & " ON " & DisciplinaTurmaMISI.Pk_DisciplinaTurmaMISIColumn.QualifiedName & " = " & DisciplinaTurmaMISIAluno.Fk_DisciplinaTurmaMISIColumn.QualifiedName & " and " & Matricula.Pk_MatriculaColumn.QualifiedName & " = " & DisciplinaTurmaMISIAluno.Fk_MatriculaColumn.QualifiedName
        ' The year is passed as the @AnoExportar parameter, while the student ids are concatenated
        ' into the text.
        SQLCMD += " Where " & Matricula.Columns.Fk_Aluno & " In (" & lIdAluno.ToCsv() & ") And " & Turma.Columns.AnoLectivo & " = @AnoExportar  And " & DisciplinaTurmaMISI.Columns.ExportarParaMISI & " <> 0 "
        SQLCMD += " And " & Matricula.Columns.ExportaAlunoMISI & " <> 0 "
        SQLCMD += " And " & LinhaMatricula.Columns.Fk_SituacaoMatricula & " <> 5 "

        Dim dtAvaliacoes = SQL.Q(BaseDados.Tratado, SQLCMD, SQL.Parameter("AnoExportar", SharedVars.AnoExportar))

        dtAvaliacoes.UnNullify()

        Return dtAvaliacoes

    End Function

    ''' <summary>
    ''' Builds a map from student id to a numeric code derived from TransitaExtenso, for enrolments
    ''' in classes of the export year whose Fk_SituacaoDaMatricula is not 7.
    ''' </summary>
    Private Function GetAverbamentoDomestico(lIdAluno As List(Of Integer)) As Dictionary(Of Integer, Integer)
        Dim dt = DB.Select("DISTINCT " & Matricula.Columns.Fk_Aluno, Matricula.Columns.TransitaExtenso).From(Matricula.Schema).InnerJoin(
                                        Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).Where(Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).And(
                                        Matricula.Columns.Fk_Aluno).In(lIdAluno).And(Matricula.Columns.Fk_SituacaoDaMatricula).IsNotEqualTo(7).ExecuteDataSet.Tables(0)
        Dim dic As New Dictionary(Of Integer, Integer)
        For Each dr As DataRow In dt.Rows
            Dim iFkAluno As Integer = dr.Try(Of Integer)(Matricula.Columns.Fk_Aluno, 0)
            Dim sTransita As String = dr.Try(Of String)(Matricula.Columns.TransitaExtenso)
            ' Starts at 5, so any text not matched below gets the same code as "Não Aprovado".
            Dim iCode As Integer = 5
            ' Both sides are upper-cased, so the match ignores case: "transita" becomes "TRANSITA"
            ' and gives 2.
            Select Case sTransita.ToUpper
                Case "Transita".ToUpper
                    iCode = 2
                Case "Não Transita".ToUpper
                    iCode = 3
                Case "Aprovado".ToUpper
                    iCode = 4
                Case "Não Aprovado".ToUpper
                    iCode = 5
                Case "CERTIFICADO ESCOLAR".ToUpper
                    iCode = 12
                Case "EM PROC. AVALIAÇÃO".ToUpper
                    iCode = 10
            End Select
            ' Assigning through the indexer means a student with several rows keeps the code from
            ' the last row read, and no duplicate-key error is raised.
            dic(iFkAluno) = iCode
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Returns exam and final grades keyed by enrolment line id, for the given enrolment ids.
    ''' Enrolments covered by the stored-grade query are filled from it. All remaining ids are then
    ''' filled from exam registrations.
    ''' </summary>
    Private Function GetNotasExame(lIdMatricula As List(Of Integer)) As Dictionary(Of Integer, ClassificacaoExameEFinal)

        Dim dic As New Dictionary(Of Integer, ClassificacaoExameEFinal)
        Dim UtilService As New InovarServices.GLOBAL_.UtilService


        ' The inner joins to the note tables and to CorrespondenciaTipoDisciplinasSecundario mean
        ' only lines with stored secondary grades, whose matrix has a correspondence row, come
        ' back. DISTINCT collapses repeats caused by several correspondence rows.
        Dim SQLCMD As String = DB.Select("DISTINCT " & Matricula.Columns.Pk_Matricula, LinhaMatricula.Columns.Pk_LinhaMatricula,
                                         LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos,
                                         LinhaMatriculaNotasSecundario.Columns.NotaCF, LinhaMatriculaNotasSecundario.Columns.Nota_Cfd).From(Matricula.Schema).InnerJoin(
                                                Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).InnerJoin(
                                                LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn,
                                                       LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(
                                                MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).InnerJoin(
                                                LinhaMatriculaNota.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).InnerJoin(
                                                LinhaMatriculaNotasSecundario.Fk_LinhaMatriculaNotasColumn, LinhaMatriculaNota.Pk_LinhaMatriculaNotaColumn).InnerJoin(
                                                CorrespondenciaTipoDisciplinasSecundario.Fk_MatrizCurricularColumn, MatrizCurricular.Pk_MatrizCurricularColumn).BuildSqlStatement

        ' An empty id list becomes "In (-1)" so the statement stays well formed.
        If lIdMatricula.Count > 0 Then
            SQLCMD += " Where " & Matricula.Columns.Pk_Matricula & " In (" & lIdMatricula.ToCsv() & ")"
        Else
            SQLCMD += " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dtAtribuirExam = SQL.Q(BaseDados.Tratado, SQLCMD)
        For Each dr As DataRow In dtAtribuirExam.Rows
            Dim iPkLinhaMatricula = dr.Try(Of Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
            Dim iExameP1 = dr.Try(Of Integer)(LinhaMatriculaNotasSecundario.Columns.Nota_CE1_Pontos, 0)
            Dim iExameP2 = dr.Try(Of Integer)(LinhaMatriculaNotasSecundario.Columns.Nota_CE2_Pontos, 0)
            Dim dNotaCF = UtilService.CDouble(dr.Try(Of Object)(LinhaMatriculaNotasSecundario.Columns.NotaCF))
            Dim dNotaCfd = UtilService.CDouble(dr.Try(Of Object)(LinhaMatriculaNotasSecundario.Columns.Nota_Cfd))
            ' The exam grade is the higher of the two phase scores, for example CE1 120 and CE2
            ' 145 give 145.
            Dim iNotaExame = If(iExameP1 > iExameP2, iExameP1, iExameP2)

            Dim sNotaExame As String = ""
            ' When an exam score exists, the final grade is taken from Cfd outright. For example,
            ' exam 145, CF 14 and Cfd 15 give the final "15".
            If iNotaExame <> 0 Then
                sNotaExame = iNotaExame
                dNotaCF = dNotaCfd
            Else

                ' Without an exam, a missing CF falls back to Cfd, for example CF 0 and Cfd 13
                ' give 13. When both are present, the higher wins, for example 12 and 14 give 14.
                ' CF 12 with Cfd 0 stays 12.
                If dNotaCF = 0 And dNotaCfd <> 0 Then
                    dNotaCF = dNotaCfd
                End If
                If dNotaCF <> 0 And dNotaCfd <> 0 Then
                    dNotaCF = If(dNotaCF > dNotaCfd, dNotaCF, dNotaCfd)
                End If
            End If

            Dim sNotaFinal = ""
            ' A zero final grade is left as an empty string rather than "0".
            If dNotaCF <> 0 Then
                sNotaFinal = dNotaCF
            End If

            dic(iPkLinhaMatricula) = New ClassificacaoExameEFinal() With {.NotaExame = sNotaExame, .NotaFinal = sNotaFinal}
        Next

        'Calculo da nota do exame para nível secundário
        Dim dtAlunos = dtAtribuirExam.Distinct(Matricula.Columns.Pk_Matricula)

        ' Lists the requested enrolment ids that produced no row in the first query, without
        ' duplicates. This is a deferred query, evaluated again at each Count and ToCsv.
        Dim lMatriculasSemExame = lIdMatricula.Where(Function(pk) dtAlunos.Where(Function(dr) dr = pk).Count = 0).Distinct()

        ' This query has no grade joins, so it returns every enrolment line of the remaining
        ' enrolments.
        SQLCMD = DB.Select(LinhaMatricula.Columns.Pk_LinhaMatricula,
                               Matricula.Columns.Fk_Aluno,
                               MatrizCurricular.Columns.Fk_Disciplina,
                               Turma.Columns.AnoLectivo,
                               Curso.Columns.Fk_NivelEnsino).From(Matricula.Schema).InnerJoin(
                                        Turma.Pk_TurmaColumn, Matricula.Fk_TurmaColumn).InnerJoin(
                                        LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).InnerJoin(
                                        OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).InnerJoin(
                                        OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).InnerJoin(
                                        MatrizCurricular.Pk_MatrizCurricularColumn, OfertaCurricular.Fk_MatrizCurricularColumn).InnerJoin(
                                        Curso.Pk_CursoColumn, MatrizCurricular.Fk_CursoColumn
                                        ).BuildSqlStatement

        If lMatriculasSemExame.Count > 0 Then
            SQLCMD += " Where " & Matricula.Columns.Pk_Matricula & " In (" & lMatriculasSemExame.ToCsv() & ")"
        Else
            SQLCMD += " Where " & Matricula.Columns.Pk_Matricula & " In (-1)"
        End If

        Dim dt = SQL.Q(BaseDados.Tratado, SQLCMD)
        If dt.Rows.Count > 0 Then
            ' The school year is read from the first row only. Exam registrations are loaded for
            ' that single year and searched in memory for every row.
            Dim ano = dt.Rows(0).Try(Of Integer)(Turma.Columns.AnoLectivo, 0)
            Dim exames = New RegistoExameCollection().Where(RegistoExame.Columns.AnoLectivo, ano).Load().GetList()
            Dim exameService = New InovarServices.EnsinoBasico.ExamesService()
            For Each dr As DataRow In dt.Rows
                Dim iPkLinhaMatricula = dr.Try(Of Integer)(LinhaMatricula.Columns.Pk_LinhaMatricula, 0)
                Dim iFkAluno = dr.Try(Of Integer)(Matricula.Columns.Fk_Aluno, 0)
                Dim iFkDisciplina = dr.Try(Of Integer)(MatrizCurricular.Columns.Fk_Disciplina, 0)
                Dim iNivelEnsino = dr.Try(Of Integer)(Curso.Columns.Fk_NivelEnsino, 0)
                ' A registration matches on student and discipline; Find returns the first match.
                Dim registoExame = exames.Find(Function(ex) ex.Fk_Aluno = iFkAluno AndAlso ex.Fk_Disciplina = iFkDisciplina)
                If registoExame Is Nothing Then

                    ' With no registration, the final grade is asked of the service with empty
                    ' phase grades and the student not marked external.
                    Dim notaFinal = exameService.
                        GetFinalScoreByLinhaMatricula("", "", False, iNivelEnsino, False, iPkLinhaMatricula)

                    dic(iPkLinhaMatricula) = New ClassificacaoExameEFinal() With {.NotaExame = "", .NotaFinal = notaFinal}
                Else
                    Dim isExternal As Boolean = False
                    Dim notaExame1 As String = ""
                    Dim notaExame2 As String = ""
                    ' Takes the higher phase grade. A result of zero or below is turned into an
                    ' empty string.
                    Dim notaExame As String = If(registoExame.NotaExame1Fase > registoExame.NotaExame2Fase, registoExame.NotaExame1Fase, registoExame.NotaExame2Fase)
                    If notaExame <= 0 Then
                        notaExame = ""
                    End If
                    If registoExame IsNot Nothing Then
                        ' From 2016 on, a phase grade is passed only when its HasValue flag is
                        ' set. For earlier years, a negative grade is passed as empty, for example
                        ' -1 becomes "".
                        If ano >= 2016 Then
                            If registoExame.NotaExame1FaseHasValue Then
                                notaExame1 = registoExame.NotaExame1Fase
                            End If
                            If registoExame.NotaExame2FaseHasValue Then
                                notaExame2 = registoExame.NotaExame2Fase
                            End If
                        Else
                            notaExame1 = If(registoExame.NotaExame1Fase < 0, "", registoExame.NotaExame1Fase)
                            notaExame2 = If(registoExame.NotaExame2Fase < 0, "", registoExame.NotaExame2Fase)
                        End If
                        isExternal = registoExame.AlunoExterno
                    End If

                    Dim notaFinal = exameService.
                        GetFinalScoreByLinhaMatricula(notaExame1, notaExame2, False, iNivelEnsino, isExternal, iPkLinhaMatricula)
                    ' A negative numeric final grade from the service is blanked.
                    If IsNumeric(notaFinal) AndAlso notaFinal < 0 Then
                        notaFinal = ""
                    End If
                    ' For external students, both grades are blanked in the result, even though
                    ' the service was called with isExternal set.
                    If isExternal Then
                        notaFinal = ""
                        notaExame = ""
                    End If
                    ' This overwrites any entry the first pass made for the same enrolment line.
                    dic(iPkLinhaMatricula) = New ClassificacaoExameEFinal() With {.NotaExame = notaExame, .NotaFinal = notaFinal}
                End If
            Next

        End If
        Return dic
    End Function

End Class
