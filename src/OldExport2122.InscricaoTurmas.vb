' Builds the Turma elements of a student's MISI export: one method covers the regular, vocational
' and recurrent programmes and the other covers adult education (EFA). Each returns a list of
' Turma elements, each with a Principal attribute, a Turma_ID cut to 32 characters and an
' Avaliacao element. Grade content comes from Classificacoes, Classificacoes_FN and
' Classificacoes_EX, fed with dictionaries the caller preloaded. Class codes come from
' ExportacaoMISIService.ConstroiCodigoTurmaParaMISI. Where a class is a key of the grouped-class
' dictionary, the first entry of its list replaces it when the code is built.
Imports System.Data.OleDb
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarRecorrenteDAL
Imports InovarRecorrenteDAL.DAL
Imports InovarProfissionalDAL
Imports InovarServices.DALDTOs
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.PGEI
Imports InovarServices.EnsinoBasico
Imports InovarServices.EnsinoSecundario
Imports InovarServices.CursosProfissionais
Imports InovarServices.EnsinoRecorrente
Imports InovarServices.EducacaoFormacaoAdultos
Imports InovarServices.EnsinoPartilhado
Imports InovarMais.Core.Extensions.Data

Partial Public Class OldExport2122

    ''' <summary>
    ''' The programme flags choose the branch: vocational wins over recurrent, and neither means the
    ''' regular path. The secondary-school classification and absence dictionaries are accepted but
    ''' no branch reads them.
    ''' </summary>
    Public Function InscricaoTurma(TipoAval As String, IDTurma As Integer, IDMatricula As Integer, IDAluno As Integer, CodigoTurmaMisi As String, IDAno As Integer, DataMaxima As DateTime, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean) As List(Of XElement)

        Dim destino As New List(Of XElement)
        Dim ExportacaoService As New GLOBAL_.ExportacaoMISIService
        Dim MISIService As New EnsinoSecundario.MISIService
        Dim turmaprincipal As String
        Select Case TipoAval
            Case "P1", "P2"
            Case "P3"
        End Select

        Dim MatriculaService As New EnsinoBasico.MatriculaService


        ' Holds "true" only when the student's main class for this enrolment, as of DataMaxima, is
        ' the class being exported. Only the regular branches use this value; vocational and
        ' recurrent mark their classes themselves.
        turmaprincipal = If(MatriculaService.ListarPKTurmaPrincipalAlunoNEE(IDMatricula, DataMaxima) = IDTurma, "true", "false")

        ' An empty TipoAval on the regular path means a registration-only export: Turma elements
        ' with an empty Avaliacao and no grades. Vocational and recurrent enrolments skip this
        ' block and are still graded.
        If TipoAval = "" Then
            Dim turma As XElement = Nothing
            If Not ProgramaProfissional And Not ProgramaRecorrente Then
                Select Case IDAno
                    Case 14, 15, 16 'se for Propina obter todas as matriculas parciais e criar as respetivas linhas
                        ' Every class linked to the enrolment becomes its own Turma element, so
                        ' one student can appear in several classes.
                        For Each rowTurmaMatricula As DALDTOs.DTOTurmasDaMatriculaMISI In MISIService.DaListaTurmasDaMatricula(IDMatricula)

                            Dim principal As String = "true"
                            Dim TurmaEBasico As InovarDal.DALENSINOBASICO.Turma = Nothing

                            ' A grouped class is exported under the first class of its group, so
                            ' students split across grouped classes share one MISI code.
                            If Not ListaTurmaAgrupadasMISI Is Nothing Then
                                If ListaTurmaAgrupadasMISI.ContainsKey(rowTurmaMatricula.FK_Turma) Then

                                    TurmaEBasico = New InovarDal.DALENSINOBASICO.Turma(CInt(ListaTurmaAgrupadasMISI(rowTurmaMatricula.FK_Turma)(0)))
                                Else
                                    TurmaEBasico = New InovarDal.DALENSINOBASICO.Turma(rowTurmaMatricula.FK_Turma)
                                End If

                            Else
                                TurmaEBasico = New InovarDal.DALENSINOBASICO.Turma(rowTurmaMatricula.FK_Turma)
                            End If


                            ' The three False flags build a regular-school code; the vocational
                            ' call below passes True third, and the recurrent calls pass True
                            ' fifth.
                            Dim Turmacod As String = ExportacaoService.ConstroiCodigoTurmaParaMISI(TurmaEBasico.AnoLectivo, TurmaEBasico.Pk_Turma, False, False, False)


                            ' Principal comes from each linked class's own flag, not from the
                            ' turmaprincipal value computed above.
                            If rowTurmaMatricula.Turma_Principal = False Then
                                principal = "false"
                            End If

                            turma = New XElement("Turma", New XAttribute("Principal", principal))
                            turma.Add(New XElement("Turma_ID", Mid(Turmacod, 1, 32)))
                            turma.Add(New XElement("Avaliacao", ""))
                            destino.Add(turma)
                        Next
                    Case Else
                        turma = New XElement("Turma", New XAttribute("Principal", turmaprincipal))
                        turma.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))
                        turma.Add(New XElement("Avaliacao", ""))
                        destino.Add(turma)
                End Select
                ' Returns before the grading branches, so regular registration-only exports never
                ' reach Classificacoes.
                Return destino
            End If

        End If
        If ProgramaProfissional Then
            ' The passed CodigoTurmaMisi is kept unless the class is grouped, in which case the
            ' code of the group's first class replaces it.
            If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                Dim TurmaProfissional As New InovarProfissionalDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                Dim CodigoTurmaCMisi As String = ExportacaoService.ConstroiCodigoTurmaParaMISI(TurmaProfissional.AnoLectivo, TurmaProfissional.Pk_Turma, True, False, False)

                CodigoTurmaMisi = CodigoTurmaCMisi
            End If

            Dim ListaAvaliacoes As New List(Of XElement)
            ' Vocational grades are paired with the vocational absence dictionary.
            ListaAvaliacoes = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasProfissional)
            Dim ListaAvaliacoesFN As List(Of XElement) = Nothing
            Dim ListaAvaliacoesEX As List(Of XElement) = Nothing

            ' Only P3 (final term) adds the exam (EX) and final (FN) grade blocks; for other
            ' periods both stay Nothing.
            If TipoAval = "P3" Then
                ListaAvaliacoesFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                ListaAvaliacoesEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
            End If

            ' Vocational enrolments always export a single class marked as principal.
            Dim turma As New XElement("Turma", New List(Of XAttribute))
            turma.Add(New XAttribute("Principal", "true"))
            turma.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))
            ' XElement skips Nothing content, so outside P3 Avaliacao holds only the period
            ' grades; in P3 the order is period, EX, then FN.
            turma.Add(New XElement("Avaliacao", ListaAvaliacoes, ListaAvaliacoesEX, ListaAvaliacoesFN))


            destino.Add(turma)

        ElseIf ProgramaRecorrente Then

            ' When nifIxrenix is set, every enrolment and class the student has in AnoExportar
            ' becomes a separate Turma with its own grades. Otherwise a single Turma is built from
            ' IDMatricula.
            If nifIxrenix Then
                ' Collects the distinct (enrolment, year, class) triples of the student in
                ' AnoExportar, following Turma → OfertaCurricular → OfertaTurno → LinhaMatricula →
                ' Matricula. Enrolments whose ExportarAlunoMISI is 0 are excluded.
                Dim tableMapModulares As DataTable = InovarRecorrenteDAL.DAL.DB.Select("DISTINCT " & InovarRecorrenteDAL.DAL.Matricula.Columns.Pk_Matricula, InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano, InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma).From(InovarRecorrenteDAL.DAL.Turma.Schema).InnerJoin(InovarRecorrenteDAL.DAL.OfertaCurricular.Fk_TurmaColumn, InovarRecorrenteDAL.DAL.Turma.Pk_TurmaColumn).InnerJoin(InovarRecorrenteDAL.DAL.OfertaTurno.Fk_OfertaCurricularColumn, InovarRecorrenteDAL.DAL.OfertaCurricular.Pk_OfertaCurricularColumn).InnerJoin(InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_OfertaTurnoColumn, InovarRecorrenteDAL.DAL.OfertaTurno.Pk_OfertaTurnoColumn).InnerJoin(InovarRecorrenteDAL.DAL.Matricula.Pk_MatriculaColumn, InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_MatriculaColumn).Where(InovarRecorrenteDAL.DAL.Matricula.Columns.Fk_Aluno).IsEqualTo(IDAluno).And(InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo).IsEqualTo(AnoExportar).And(InovarRecorrenteDAL.DAL.Matricula.Columns.ExportarAlunoMISI).IsNotEqualTo(0).ExecuteDataSet().Tables(0)
                Dim anos As List(Of Integer) = tableMapModulares.Distinct(Of Integer)(InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano)
                ' Max throws if the query returned no rows, since the list of years is then empty.
                Dim AnoMax As Integer = anos.Select(Function(x) x).Max
                ' The principal class is the one in the highest year. Example: rows (year 10,
                ' class 5) and (year 11, class 8) give AnoMax 11, so class 8 is principal. If
                ' several rows share that year, the first returned wins.
                Dim anoTurmaPrincipal As Integer = tableMapModulares.Select(InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano & " = " & AnoMax).First().Try(InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma, 0)

                For Each rowAno As DataRow In tableMapModulares.Rows

                    Dim idMatricula_ As Integer = rowAno.Try(InovarRecorrenteDAL.DAL.Matricula.Columns.Pk_Matricula, 0)
                    Dim idTurma_ As Integer = rowAno.Try(InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma, 0)

                    ' Grades come from the row's own enrolment, not from IDMatricula.
                    Dim ListaAvaliacoes_ As List(Of XElement) = Classificacoes(False, TipoAval, idMatricula_, ListaClassificacoes, ListaFaltasRecorrente)

                    Dim ListaAvaliacoesFN_ As List(Of XElement) = Nothing
                    Dim ListaAvaliacoesEX_ As List(Of XElement) = Nothing
                    ' CodigoTurmaMisi is overwritten on every pass, so each element gets the code
                    ' of its own row's class.
                    If ListaTurmaAgrupadasMISI.ContainsKey(idTurma_) Then
                        Dim TurmaRec As New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(idTurma_)(0)))
                        CodigoTurmaMisi = ExportacaoService.ConstroiCodigoTurmaParaMISI(TurmaRec.AnoLectivo, TurmaRec.Pk_Turma, False, False, True)
                    Else
                        ' A class with no group is coded with the export year rather than the
                        ' class's own AnoLectivo.
                        CodigoTurmaMisi = ExportacaoService.ConstroiCodigoTurmaParaMISI(AnoExportar, idTurma_, False, False, True)
                    End If


                    If TipoAval = "P3" Then
                        ListaAvaliacoesFN_ = Classificacoes_FN(False, True, 0, idMatricula_, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        ListaAvaliacoesEX_ = Classificacoes_EX(False, True, 0, idMatricula_, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    End If

                    ' Compares class keys, so every row of the principal class is marked "true",
                    ' even across several enrolments.
                    Dim turmaPrincipalAnoAtual As String = If(idTurma_ = anoTurmaPrincipal, "true", "false")
                    Dim turma_ As New XElement("Turma", New List(Of XAttribute))
                    turma_.Add(New XAttribute("Principal", turmaPrincipalAnoAtual))
                    turma_.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))
                    turma_.Add(New XElement("Avaliacao", ListaAvaliacoes_, ListaAvaliacoesEX_, ListaAvaliacoesFN_))
                    destino.Add(turma_)
                Next
            Else
                ' Single-enrolment recurrent path: it mirrors the vocational branch but uses
                ' recurrent absences and the recurrent code flag.
                Dim ListaAvaliacoes As New List(Of XElement)
                ListaAvaliacoes = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente)


                Dim ListaAvaliacoesFN As List(Of XElement) = Nothing
                Dim ListaAvaliacoesEX As List(Of XElement) = Nothing
                If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                    Dim TurmaRecorrente As New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                    Dim CodigoTurmaCMisi As String = ExportacaoService.ConstroiCodigoTurmaParaMISI(TurmaRecorrente.AnoLectivo, TurmaRecorrente.Pk_Turma, False, False, True)

                    CodigoTurmaMisi = CodigoTurmaCMisi
                End If
                If TipoAval = "P3" Then
                    ListaAvaliacoesFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    ListaAvaliacoesEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                End If

                Dim turma As New XElement("Turma", New List(Of XAttribute))
                ' As in the vocational branch, this single class is always principal.
                turma.Add(New XAttribute("Principal", "true"))
                turma.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))
                turma.Add(New XElement("Avaliacao", ListaAvaliacoes, ListaAvaliacoesEX, ListaAvaliacoesFN))
                destino.Add(turma)
            End If


        Else
            ' Regular programmes pass an empty absence dictionary, so no absence data reaches the
            ' grade builders here.
            Dim ListaAvaliacoes As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI))())
            Dim ListaAvaliacoesFN As List(Of XElement) = Nothing
            Dim ListaAvaliacoesEX As List(Of XElement) = Nothing

            If TipoAval = "P3" Then
                ' Unlike the other branches, which pass True and year 0, the regular path passes
                ' False and the real IDAno.
                ListaAvaliacoesFN = Classificacoes_FN(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI))(), acores)
                ListaAvaliacoesEX = Classificacoes_EX(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI))(), acores)
            End If

            Dim turma As New XElement("Turma", New List(Of XAttribute))
            ' Only this branch uses the NEE-based principal flag.
            turma.Add(New XAttribute("Principal", turmaprincipal))
            turma.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))
            turma.Add(New XElement("Avaliacao", ListaAvaliacoes, ListaAvaliacoesEX, ListaAvaliacoesFN))
            destino.Add(turma)
        End If


        Return destino
    End Function

    ''' <summary>
    ''' Builds the single Turma of an EFA enrolment. Each distinct MISI discipline code gets one
    ''' Classificacoes entry in an FN list and one in an EX list. Absences are always "0", and the
    ''' EX grade is always empty.
    ''' </summary>
    Public Function InscricaoTurmaEFA(IDTurma As Integer, IDMatricula As Integer, DataMaxima As Date, TipoAval As String, CodigoTurmaMisi As String, ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        Dim EFAService As New InovarServices.EducacaoFormacaoAdultos.EFAService
        Dim destino As New List(Of XElement)

        Dim ListaClassificacoesFN As New List(Of XElement)
        Dim ListaClassificacoesEX As New List(Of XElement)

        ' Several teacher/discipline rows can share a MISI code; only the first occurrence of each
        ' code is exported.
        Dim ListaCodigosDisciplinaPreenchidos As New List(Of Integer)

        For Each item As DTODisciplinaProfessorTurmaMISI In ListaDisciplinas
            If Not ListaCodigosDisciplinaPreenchidos.Contains(item.CodigoDisciplina_MISI) Then
                ListaCodigosDisciplinaPreenchidos.Add(item.CodigoDisciplina_MISI)

                Dim ClassificaF1 As String = ""
                ' A grade is taken only when the service returns exactly two items and the second,
                ' the grade, is not blank.
                Dim ClassificaFreq As List(Of String) = EFAService.DaAvaliacaoAlunosDisciplinaMIS(CStr(item.CodigoDisciplina_MISI), IDMatricula, IDTurma)
                If ClassificaFreq.Count = 2 AndAlso Trim(ClassificaFreq(1)) <> "" Then
                    ClassificaF1 = ClassificaFreq(1)
                    ' The first item is treated as the grade date. A grade dated after DataMaxima
                    ' is dropped, so later grades stay out of this export. A date that fails to
                    ' convert is ignored, and the grade is kept.
                    If IsDate(ClassificaFreq(0)) Then
                        Try
                            If UtilService.CDateMinha(ClassificaFreq(0)) > DataMaxima Then

                                ClassificaF1 = ""

                            End If
                        Catch ex As Exception

                        End Try

                    End If
                End If

                ' Line breaks are removed so that multi-line grade text becomes one value.
                ClassificaF1 = ClassificaF1.Replace(Environment.NewLine, "")

                Dim disciplina1 As New XElement("Classificacoes")
                disciplina1.Add(New XElement("Disciplina", item.CodigoDisciplina_MISI))
                ' A grade of "0" is exported as empty; other grades are cut to 32 characters.
                disciplina1.Add(New XElement("Classificacao", Mid(If(ClassificaF1 = "0", "", ClassificaF1), 1, 32)))
                disciplina1.Add(New XElement("FaltasJustificadas", "0"))
                disciplina1.Add(New XElement("FaltasInjustificadas", "0"))

                ListaClassificacoesFN.Add(disciplina1)


                ' Exam entries are placeholders: same discipline, empty grade, zero absences.
                Dim disciplina As New XElement("Classificacoes")
                disciplina.Add(New XElement("Disciplina", item.CodigoDisciplina_MISI))
                disciplina.Add(New XElement("Classificacao", ""))
                disciplina.Add(New XElement("FaltasJustificadas", "0"))
                disciplina.Add(New XElement("FaltasInjustificadas", "0"))

                ListaClassificacoesEX.Add(disciplina)
            End If


        Next

        Dim avaliacao As New List(Of XElement)

        Dim avalFN As XElement = Nothing
        Dim avalEX As XElement = Nothing

        ' With no disciplines or a blank TipoAval, Avaliacao is exported empty.
        If ListaDisciplinas.Count > 0 AndAlso TipoAval.Trim <> "" Then

            Dim avalDescFN = New XElement("AvaliacaoDesc", New List(Of XAttribute))
            avalDescFN.Add(New XElement("TipoAval", TipoAval))

            ' The FN list goes under the requested period first. LINQ to XML clones elements that
            ' already have a parent, so the reuse at P3 below does not move them.
            avalDescFN.Add(ListaClassificacoesFN)

            avalFN = avalDescFN

            avaliacao.Add(avalFN)

            ' In P3, Avaliacao ends with three blocks: P3 and FN carry the same grades, and EX
            ' sits between them.
            If TipoAval = "P3" Then

                Dim avalDescEX = New XElement("AvaliacaoDesc", New List(Of XAttribute))
                avalDescEX.Add(New XElement("TipoAval", "EX"))

                avalDescEX.Add(ListaClassificacoesEX)

                avalEX = avalDescEX


                avaliacao.Add(avalEX)

                Dim avalDescFN3 = New XElement("AvaliacaoDesc", New List(Of XAttribute))
                avalDescFN3.Add(New XElement("TipoAval", "FN"))

                avalDescFN3.Add(ListaClassificacoesFN)
                avalFN = avalDescFN3

                avaliacao.Add(avalFN)

            End If
        End If

        Dim turma As New XElement("Turma", New List(Of XAttribute))
        ' EFA enrolments always export one principal class.
        turma.Add(New XAttribute("Principal", "true"))
        turma.Add(New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)))


        turma.Add(New XElement("Avaliacao", avaliacao))
        destino.Add(turma)


        Return destino


    End Function


End Class
