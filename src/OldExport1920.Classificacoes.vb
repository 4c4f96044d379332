' Turns one enrolment's subject grades and absence counts into XML fragments for an evaluation
' export. InscricaoTurmaDecLei357 wraps subjects from the enrolment service in a Turma element.
' The three Classificacoes methods read pre-grouped dictionaries keyed by enrolment id and return
' either an empty list or a single AvaliacaoDesc block: period grades, final grades (FN) or exam
' grades (EX). All three use the same subject filter and the same Disciplina element. In each, a
' grade of "0" or a negative grade is written as empty text, and absence totals are capped at 300.
Imports InovarServices.EnsinoBasico
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports InovarDal.DALIDENT
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALAVALIACAO
Partial Public Class OldExport1920


    ''' <summary>
    ''' Always returns a list holding exactly one Turma element. Its Avaliacao child gets no
    ''' AvaliacaoDesc when the service yields no subjects, so callers still receive a class entry
    ''' for an enrolment without subjects.
    ''' </summary>
    Public Function InscricaoTurmaDecLei357(IDMatricula As Integer, DataMaxima As Date, TipoAval As String, CodigoTurmaMisi As String) As List(Of XElement)
        Dim _ServMatriculas As New MatriculasNovoLayoutService
        Dim xAval As New List(Of XElement)
        Dim xListaEX As New List(Of XElement)
        Dim xListaFNs As New List(Of XElement)
        Dim ListaDS As New List(Of Integer)
        Dim TemDisciplinasInscricao As Boolean = False

        ' Each subject adds one entry to both lists. xListaFNs carries the grade and xListaEX
        ' carries an empty grade, so the two lists stay the same length and in the same subject
        ' order.
        For Each disc In _ServMatriculas.DaListaDisciplinasMatriculaDecLei357(IDMatricula)
            TemDisciplinasInscricao = True

            Dim ElementoCodigoDisc As XElement = Nothing

            ' VB Trim treats Nothing as an empty string, so a null parameter also produces the
            ' attribute-less Disciplina element.
            If Trim(disc.Parametro_MISI) <> "" Then
                ElementoCodigoDisc = <Disciplina Parametro=<%= disc.Parametro_MISI %>><%= disc.Codigo_MISI %></Disciplina>
            Else
                ElementoCodigoDisc = <Disciplina><%= disc.Codigo_MISI %></Disciplina>
            End If
            ' A grade of "0" becomes empty text and longer grades are cut to 32 characters.
            ' Absence counts are always written as 0 on this path.
            xListaFNs.Add(<Classificacoes>
                              <%= ElementoCodigoDisc %>
                              <Classificacao><%= Mid(If(disc.Nota_Avaliacao = "0", "", disc.Nota_Avaliacao), 1, 32) %></Classificacao>
                              <FaltasJustificadas>0</FaltasJustificadas>
                              <FaltasInjustificadas>0</FaltasInjustificadas>
                          </Classificacoes>)
            ' Exam placeholder entry: same subject element, but the Classificacao element is
            ' always empty.
            xListaEX.Add(<Classificacoes>
                             <%= ElementoCodigoDisc %>
                             <Classificacao></Classificacao>
                             <FaltasJustificadas>0</FaltasJustificadas>
                             <FaltasInjustificadas>0</FaltasInjustificadas>
                         </Classificacoes>)
        Next

        Dim xAvalDesc As List(Of XElement) = New List(Of XElement)

        Dim ElAvalFN As XElement = Nothing
        Dim ElAvalEX As XElement = Nothing

        ' TipoAval is copied into the output unchecked. With "P2", for example, only the single
        ' block tagged P2 is produced.
        If TemDisciplinasInscricao Then


            Dim ElAval As XElement = <AvaliacaoDesc>
                                         <TipoAval><%= TipoAval %></TipoAval>
                                         <%= xListaFNs %>
                                     </AvaliacaoDesc>
            ElAvalFN = ElAval
            xAvalDesc.Add(ElAvalFN)
            ' The third period expands to three blocks in this order: P3 with grades, EX with
            ' empty grades, then FN repeating the same grades as P3.
            If TipoAval = "P3" Then
                Dim ElAvalNovoEX = <AvaliacaoDesc>
                                       <TipoAval>EX</TipoAval>
                                       <%= xListaEX %>
                                   </AvaliacaoDesc>
                ElAvalEX = ElAvalNovoEX
                xAvalDesc.Add(ElAvalEX)
                Dim ElAvalNovoFN = <AvaliacaoDesc>
                                       <TipoAval>FN</TipoAval>
                                       <%= xListaFNs %>
                                   </AvaliacaoDesc>
                xAvalDesc.Add(ElAvalNovoFN)
            End If
        End If

        'Xml da turma
        Dim xTurma = <Turma Principal="true">
                         <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                         <Avaliacao>
                             <%= xAvalDesc %>
                         </Avaliacao>
                     </Turma>
        xAval.Add(xTurma)

        Return xAval
    End Function

    ''' <summary>
    ''' Builds the AvaliacaoDesc for one term. Absences come only from records whose Periodo_Lectivo
    ''' matches the term derived from TipoAval.
    ''' </summary>
    Public Function Classificacoes(AlunosPrimeiroCiclo As Boolean, TipoAval As String, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim XDiscipinals As New List(Of XElement)
        Dim Avaliacao As New List(Of XElement)
        Dim PeriodoLectivo As Integer = 0


        ' Any TipoAval other than P1–P3 leaves PeriodoLectivo at 0. In that case only absence
        ' records stored with period 0 are counted.
        Select Case TipoAval
            Case "P1"
                PeriodoLectivo = 1
            Case "P2"
                PeriodoLectivo = 2
            Case "P3"
                PeriodoLectivo = 3
        End Select

        ' An enrolment missing from the dictionary, or a blank TipoAval, returns an empty list
        ' rather than an empty AvaliacaoDesc.
        If ListaClassificacoes.ContainsKey(IDMatricula) And Trim(TipoAval) <> "" Then
            Dim XAvalDesc As XElement = Nothing
            Dim TemDisciplinas As Boolean = False
            For Each ClassificacaoMISI In ListaClassificacoes(IDMatricula)
                ' Subjects with a blank code or the code "0" are skipped entirely and do not count
                ' toward TemDisciplinas.
                If Not (Trim(ClassificacaoMISI.CodMISI_Disc) = "" Or ClassificacaoMISI.CodMISI_Disc = "0") Then
                    ' In first-cycle mode only rows whose FK_Disciplina is 4, 5 or 168 are
                    ' exported. Otherwise every subject with a code passes.
                    If AlunosPrimeiroCiclo = False OrElse {4, 5, 168}.Contains(ClassificacaoMISI.FK_Disciplina) Then
                        TemDisciplinas = True

                        Dim ElementoCodigoDisc As XElement = Nothing
                        Dim ElementoAverbamento As XElement = Nothing
                        If Trim(ClassificacaoMISI.Parametro_Disciplina) <> "" Then
                            ElementoCodigoDisc = <Disciplina Parametro=<%= ClassificacaoMISI.Parametro_Disciplina %>><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        Else
                            ElementoCodigoDisc = <Disciplina><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        End If
                        ' The Averbamento element is added only when an alinea key is set, with
                        ' its text cut to 255 characters. When it stays Nothing, the embedded
                        ' expression adds no element.
                        If ClassificacaoMISI.FK_Alinea <> 0 Then
                            ElementoAverbamento = <Averbamento><%= Mid(ClassificacaoMISI.Alinea_Disciplina, 1, 255) %></Averbamento>
                        End If

                        Dim Justificadas As Integer = 0
                        Dim Injustificadas As Integer = 0
                        ' First-cycle students always get zero absences, because the absence
                        ' dictionary is not consulted for them.
                        If AlunosPrimeiroCiclo = False Then

                            If ListaFaltas.ContainsKey(IDMatricula) Then
                                For Each Falta In ListaFaltas(IDMatricula)
                                    ' Several records for the same curricular matrix and period
                                    ' are summed. For example, justified counts of 2 and 3 in
                                    ' period 2 give 5.
                                    If Falta.FK_MatrizCurricular = ClassificacaoMISI.FK_MatrizCurricular AndAlso Falta.Periodo_Lectivo = PeriodoLectivo Then
                                        Justificadas = Justificadas + Falta.Faltas_Justificadas
                                        Injustificadas = Injustificadas + Falta.Faltas_Injustificadas
                                    End If
                                Next
                            End If
                        End If

                        ' This assignment writes back into the DTO held in the caller's
                        ' dictionary. Any later reader of that entry sees "" instead of the
                        ' negative value.
                        If ClassificacaoMISI.Nota_Disciplina IsNot Nothing AndAlso ClassificacaoMISI.Nota_Disciplina.StartsWith("-") Then ClassificacaoMISI.Nota_Disciplina = ""

                        ' IIf caps each absence total at 300, so 412 unjustified absences are
                        ' exported as 300.
                        Dim ElDisc = <Classificacoes>
                                         <%= ElementoCodigoDisc %>
                                         <Classificacao><%= Mid(If(ClassificacaoMISI.Nota_Disciplina = "0", "", ClassificacaoMISI.Nota_Disciplina), 1, 32) %></Classificacao>
                                         <%= ElementoAverbamento %>
                                         <FaltasJustificadas><%= IIf(Justificadas > 300, 300, Justificadas) %></FaltasJustificadas>
                                         <FaltasInjustificadas><%= IIf(Injustificadas > 300, 300, Injustificadas) %></FaltasInjustificadas>
                                     </Classificacoes>
                        XDiscipinals.Add(ElDisc)
                    End If
                End If
            Next
            ' The block is emitted only when at least one subject passed both filters. Otherwise
            ' the caller gets an empty list.
            If TemDisciplinas AndAlso Trim(TipoAval) <> "" Then
                Dim El = <AvaliacaoDesc>
                             <TipoAval><%= TipoAval %></TipoAval>
                             <%= XDiscipinals %>
                         </AvaliacaoDesc>

                XAvalDesc = El
                Avaliacao.Add(XAvalDesc)
            End If
        End If
        Return Avaliacao
    End Function

    ''' <summary>
    ''' Builds the final (FN) block. Absences are summed over periods 1–3, and the grade source
    ''' depends on whether the course is professional and on IdAno.
    ''' </summary>
    Public Function Classificacoes_FN(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)
        Dim XDiscipinals As New List(Of XElement)
        Dim Avaliacao As New List(Of XElement)
        Dim TipoAvalFN As String = "FN"
        ' The year, enrolment and class records are loaded by id before the dictionary check. They
        ' feed the exam-score lookup below.
        Dim Ano As New InovarDal.DALIDENT.NomeAnoEscolar(IdAno)
        Dim Matricula As New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
        Dim Turma As New InovarDal.DALENSINOBASICO.Turma(Matricula.Fk_Turma)
        Dim ExamesService As New ExamesService

        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim ElAvaliação As XElement = Nothing

            Dim TemDisciplinas As Boolean = False
            For Each ClassificacaoMISI In ListaClassificacoes(IDMatricula)
                If Not (Trim(ClassificacaoMISI.CodMISI_Disc) = "" Or ClassificacaoMISI.CodMISI_Disc = "0") Then
                    If AlunosPrimeiroCiclo = False OrElse {4, 5, 168}.Contains(ClassificacaoMISI.FK_Disciplina) Then
                        TemDisciplinas = True

                        Dim ElementoCodigoDisc As XElement = Nothing
                        Dim ElementoAverbamento As XElement = Nothing
                        If Trim(ClassificacaoMISI.Parametro_Disciplina) <> "" Then
                            ElementoCodigoDisc = <Disciplina Parametro=<%= ClassificacaoMISI.Parametro_Disciplina %>><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        Else
                            ElementoCodigoDisc = <Disciplina><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        End If

                        ' Default final grade is Nota_Disciplina, with Nothing read as "". It
                        ' stays in place whenever no case below replaces it.
                        Dim PautaFinal As String = If(ClassificacaoMISI.Nota_Disciplina Is Nothing, "", ClassificacaoMISI.Nota_Disciplina)

                        ' Select Case True takes the first true case, so Profissional wins over
                        ' any IdAno value. A professional student in year 8 gets Nota_Exame, not
                        ' the computed score.
                        Select Case True
                            Case Profissional
                                PautaFinal = If(ClassificacaoMISI.Nota_Exame Is Nothing, "", ClassificacaoMISI.Nota_Exame)
                            Case IdAno = 13
                                ' For IdAno 13 only rows with FK_Disciplina 4, 5 or 168 get the
                                ' ExamesService score. Other subjects keep Nota_Disciplina.
                                If {4, 5, 168}.Contains(ClassificacaoMISI.FK_Disciplina) Then
                                    PautaFinal = New UtilService().TryGetValue(Of String)(ExamesService.GetFinalScoreByMatricula(ClassificacaoMISI.Nota_Exame, ClassificacaoMISI.NotaExameFaseDois, acores, Ano.Fk_NivelEnsino, ClassificacaoMISI.Externo, Turma.AnoLectivo, Matricula.Pk_Matricula, ClassificacaoMISI.FK_Disciplina, ClassificacaoMISI.PK_GrupoOpcaoDisciplinar), "")
                                End If
                            Case IdAno = 8
                                ' For IdAno 8 every subject's grade comes from
                                ' ExamesService.GetFinalScoreByMatricula, passed through
                                ' UtilService.TryGetValue with "" as its second argument.
                                PautaFinal = New UtilService().TryGetValue(Of String)(ExamesService.GetFinalScoreByMatricula(ClassificacaoMISI.Nota_Exame, ClassificacaoMISI.NotaExameFaseDois, acores, Ano.Fk_NivelEnsino, ClassificacaoMISI.Externo, Turma.AnoLectivo, Matricula.Pk_Matricula, ClassificacaoMISI.FK_Disciplina, ClassificacaoMISI.PK_GrupoOpcaoDisciplinar), "")
                            Case Else 'Ignorar
                        End Select

                        Dim Justificadas As Integer = 0
                        Dim Injustificadas As Integer = 0
                        If AlunosPrimeiroCiclo = False Then

                            If ListaFaltas.ContainsKey(IDMatricula) Then
                                For Each Falta In ListaFaltas(IDMatricula)
                                    ' All periods up to 3 are added together for the matrix. For
                                    ' example, unjustified counts of 1, 0 and 4 in periods 1–3
                                    ' give 5.
                                    If Falta.FK_MatrizCurricular = ClassificacaoMISI.FK_MatrizCurricular And Falta.Periodo_Lectivo <= 3 Then
                                        Justificadas = Justificadas + Falta.Faltas_Justificadas
                                        Injustificadas = Injustificadas + Falta.Faltas_Injustificadas
                                    End If
                                Next
                            End If
                        End If

                        ' A negative result is blanked here, and "0" is blanked when the element
                        ' is built below.
                        If PautaFinal.StartsWith("-") Then PautaFinal = ""

                        ' ElementoAverbamento is never assigned in this method, so FN entries
                        ' carry no Averbamento element.
                        Dim ElDisc = <Classificacoes>
                                         <%= ElementoCodigoDisc %>
                                         <Classificacao><%= Mid(If(PautaFinal = "0", "", PautaFinal), 1, 32) %></Classificacao>
                                         <%= ElementoAverbamento %>
                                         <FaltasJustificadas><%= IIf(Justificadas > 300, 300, Justificadas) %></FaltasJustificadas>
                                         <FaltasInjustificadas><%= IIf(Injustificadas > 300, 300, Injustificadas) %></FaltasInjustificadas>
                                     </Classificacoes>

                        XDiscipinals.Add(ElDisc)
                    End If
                End If
            Next
            If TemDisciplinas Then
                Dim El = <AvaliacaoDesc>
                             <TipoAval><%= TipoAvalFN %></TipoAval>
                             <%= XDiscipinals %>
                         </AvaliacaoDesc>
                ElAvaliação = El
                Avaliacao.Add(ElAvaliação)
            End If
        End If
        Return Avaliacao
    End Function

    ''' <summary>
    ''' Builds the exam (EX) block. Absence counts are always zero, and the grade prefers the
    ''' second-phase exam result over Nota_Exame.
    ''' </summary>
    Public Function Classificacoes_EX(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)
        Dim NotaExameFaseDois As Boolean = True
        Dim XDiscipinals As New List(Of XElement)
        Dim Avaliacao As New List(Of XElement)
        Dim TipoAvalEX As String = "EX"
        Dim Ano As New InovarDal.DALIDENT.NomeAnoEscolar(IdAno)

        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim ElAvaliação As XElement = Nothing

            Dim TemDisciplinas As Boolean = False
            For Each ClassificacaoMISI In ListaClassificacoes(IDMatricula)
                If Not (Trim(ClassificacaoMISI.CodMISI_Disc) = "" Or ClassificacaoMISI.CodMISI_Disc = "0") Then
                    If AlunosPrimeiroCiclo = False OrElse {4, 5, 168}.Contains(ClassificacaoMISI.FK_Disciplina) Then
                        TemDisciplinas = True

                        Dim ElementoCodigoDisc As XElement = Nothing
                        Dim ElementoAverbamento As XElement = Nothing
                        If Trim(ClassificacaoMISI.Parametro_Disciplina) <> "" Then
                            ElementoCodigoDisc = <Disciplina Parametro=<%= ClassificacaoMISI.Parametro_Disciplina %>><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        Else
                            ElementoCodigoDisc = <Disciplina><%= ClassificacaoMISI.CodMISI_Disc %></Disciplina>
                        End If
                        Dim NotaExame As String = ""

                        ' NotaExameFaseDois is always True, so this test is equivalent to
                        ' Profissional = True. Professional students therefore always get an empty
                        ' exam grade.
                        If NotaExameFaseDois = Profissional Then
                            NotaExame = ""
                        Else
                            ' The values "-2", "-1" and "" count as no second-phase result. For
                            ' example, a second phase of "-1" with Nota_Exame "14" exports 14,
                            ' while a second phase of "12" exports 12 regardless of Nota_Exame.
                            If Not {"-2", "-1", ""}.Contains(ClassificacaoMISI.NotaExameFaseDois) Then
                                NotaExame = Mid(ClassificacaoMISI.NotaExameFaseDois, 1, 32)
                            End If
                            If NotaExame = "" Then
                                If Not {"-2", "-1", ""}.Contains(ClassificacaoMISI.Nota_Exame) Then
                                    NotaExame = Mid(ClassificacaoMISI.Nota_Exame, 1, 32)
                                End If
                            End If
                        End If

                        ' Negative values outside the listed ones, such as "-3", are still blanked
                        ' at this point.
                        If NotaExame.StartsWith("-") Then NotaExame = ""

                        Dim ElDisc = <Classificacoes>
                                         <%= ElementoCodigoDisc %>
                                         <Classificacao><%= Mid(If(NotaExame = "0", "", NotaExame), 1, 32) %></Classificacao>
                                         <%= ElementoAverbamento %>
                                         <FaltasJustificadas>0</FaltasJustificadas>
                                         <FaltasInjustificadas>0</FaltasInjustificadas>
                                     </Classificacoes>

                        XDiscipinals.Add(ElDisc)
                    End If
                End If
            Next
            ' As in the other two methods, an enrolment whose subjects were all filtered out
            ' yields an empty list.
            If TemDisciplinas Then
                Dim El = <AvaliacaoDesc>
                             <TipoAval><%= TipoAvalEX %></TipoAval>
                             <%= XDiscipinals %>
                         </AvaliacaoDesc>

                ElAvaliação = El
                Avaliacao.Add(ElAvaliação)
            End If
        End If
        Return Avaliacao
    End Function

End Class
