' Builds LINQ to XML fragments with per-subject grades and absence counts for one enrollment,
' grouped under AvaliacaoDesc elements tagged with an evaluation type. InscricaoTurmaDecLei357
' reads its subject records from MatriculasNovoLayoutService and wraps them in a single Turma
' element. Classificacoes, Classificacoes_FN and Classificacoes_EX read caller-supplied
' dictionaries keyed by enrollment id and emit a period block, a final-grade block (FN) and an
' exam block (EX). These three share the same subject filter, so with AlunosPrimeiroCiclo set only
' subject keys 4, 5 and 168 pass. Each returns an empty list when the enrollment is absent or no
' record passes. The methods keep no shared state and can be called in any order.
Imports InovarDal
Imports InovarDal.DALSEGE
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALIDENT
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoBasico
Imports InovarServices.GLOBAL_
Imports System.Xml.Schema
Imports SubSonic
Imports InovarMais.Core
Imports InovarMais.Core.Constants

Partial Public Class OldExport

    ''' <summary>
    ''' Returns a list holding exactly one Turma element, even when the service yields no subject
    ''' records; in that case the Avaliacao element is left empty. Turma_ID is cut to its first 32
    ''' characters.
    ''' </summary>
    Public Function InscricaoTurmaDecLei357(IDMatricula As Integer, DataMaxima As DateTime, TipoAval As String, CodigoTurmaMisi As String) As List(Of XElement)
        Dim MLS As New MatriculasNovoLayoutService()
        Dim RetornoXML As New List(Of XElement)
        Dim TodasDisciplinasEx As New List(Of XElement)
        Dim TodasDisciplinas As New List(Of XElement)
        Dim IdDisciplinas As New List(Of Integer)
        Dim TemRegistos As Boolean = False

        ' Each record yields two parallel Classificacoes entries built from the same Disciplina
        ' element. One carries the grade; the other has an empty Classificacao for the EX block.
        ' Both have absences fixed at zero.
        For Each DRec As DTOMatriculaDecLei357Disciplina In MLS.DaListaDisciplinasMatriculaDecLei357(IDMatricula)
            TemRegistos = True
            Dim Disciplina As XElement = Nothing


            ' Trim of Nothing gives an empty string in VB, so a null parameter takes the Else
            ' branch and the Parametro attribute is left out.
            If Trim(DRec.Parametro_MISI) <> "" Then
                Disciplina = <Disciplina Parametro=<%= DRec.Parametro_MISI %>><%= DRec.Codigo_MISI %></Disciplina>
            Else
                Disciplina = <Disciplina><%= DRec.Codigo_MISI %></Disciplina>
            End If

            TodasDisciplinas.Add(<Classificacoes>
                                     <%=
                                         Disciplina
                                     %>
                                     <Classificacao><%= Mid(If(DRec.Nota_Avaliacao = "0", "", DRec.Nota_Avaliacao), 1, 32) %></Classificacao>
                                     <FaltasJustificadas>0</FaltasJustificadas>
                                     <FaltasInjustificadas>0</FaltasInjustificadas>
                                 </Classificacoes>)
            TodasDisciplinasEx.Add(<Classificacoes>
                                       <%=
                                           Disciplina
                                       %>
                                       <Classificacao></Classificacao>
                                       <FaltasJustificadas>0</FaltasJustificadas>
                                       <FaltasInjustificadas>0</FaltasInjustificadas>
                                   </Classificacoes>)

        Next

        Dim AvaliacaoCompleta As New List(Of XElement)

        Dim Avaliacao As XElement = Nothing
        Dim AvaliacaoFN As XElement = Nothing
        Dim AvaliacaoEx As XElement = Nothing

        ' With no records, no AvaliacaoDesc block is produced, only the empty Turma wrapper.
        If TemRegistos = True Then
            Dim TipoAval1 As XElement = <TipoAval><%= TipoAval %></TipoAval>
            Avaliacao = <AvaliacaoDesc>
                            <%= TipoAval1 %>
                            <%= TodasDisciplinas %>
                        </AvaliacaoDesc>
            AvaliacaoCompleta.Add(Avaliacao)

            ' For P3 the output order is P3, then EX with blank grades, then FN repeating the same
            ' grades as the P3 block. Any other type yields only its own block.
            If TipoAval = "P3" Then
                Dim TipAval As XElement = <TipoAval>EX</TipoAval>
                AvaliacaoEx = <AvaliacaoDesc>
                                  <%= TipAval %>
                                  <%= TodasDisciplinasEx %>
                              </AvaliacaoDesc>
                AvaliacaoCompleta.Add(AvaliacaoEx)

                Dim TipoAval2 As XElement = <TipoAval>FN</TipoAval>
                AvaliacaoFN = <AvaliacaoDesc>
                                  <%= TipoAval2 %>
                                  <%= TodasDisciplinas %>
                              </AvaliacaoDesc>
                AvaliacaoCompleta.Add(AvaliacaoFN)

            End If

        End If

        ' The Principal attribute is always "true" here.
        Dim TurmaCompleta As XElement = <Turma Principal="true">
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao><%= AvaliacaoCompleta %></Avaliacao>
                                        </Turma>
        RetornoXML.Add(TurmaCompleta)
        Return RetornoXML

    End Function

    ''' <summary>
    ''' Builds at most one AvaliacaoDesc block for the period named by TipoAval, with absences
    ''' summed for that period only.
    ''' </summary>
    Public Function Classificacoes(AlunosPrimeiroCiclo As Boolean, TipoAval As String, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim TodasDisciplinas As New List(Of XElement)
        Dim RetornoXml As New List(Of XElement)

        ' P1 to P3 map to periods 1 to 3. Any other non-blank type leaves PerL at 0, so only
        ' absence records whose Periodo_Lectivo is 0 are counted.
        Dim PerL As Integer = 0
        Select Case TipoAval
            Case "P1"
                PerL = 1
            Case "P2"
                PerL = 2
            Case "P3"
                PerL = 3
        End Select


        ' A missing enrollment key or a blank TipoAval returns an empty list. The
        ' non-short-circuit And evaluates both sides, which is harmless here.
        If ListaClassificacoes.ContainsKey(IDMatricula) And Trim(TipoAval) <> "" Then
            Dim Aval1 As XElement = Nothing
            Dim PodeExportar As Boolean = False
            For Each DRec As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                ' Records whose subject code is blank or "0" are skipped entirely and do not count
                ' towards PodeExportar.
                If Trim(DRec.CodMISI_Disc) <> "" And DRec.CodMISI_Disc <> "0" Then
                    'Se só exporta alunos de Ciclos , só segue se for disciplina obrigatória
                    If AlunosPrimeiroCiclo = False OrElse (DRec.FK_Disciplina = 4 OrElse DRec.FK_Disciplina = 5 OrElse DRec.FK_Disciplina = 168) Then
                        ' PodeExportar becomes True once any record passes both filters. Only then
                        ' is the block emitted.
                        PodeExportar = True
                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing
                        If Trim(DRec.Parametro_Disciplina) <> "" Then
                            Disciplina = <Disciplina Parametro=<%= DRec.Parametro_Disciplina %>><%= DRec.CodMISI_Disc %></Disciplina>
                        Else
                            Disciplina = <Disciplina><%= DRec.CodMISI_Disc %></Disciplina>
                        End If

                        'Completar elemento Averbamento 
                        If (DRec.FK_Alinea <> 0) Then

                            Averbamento = <Averbamento><%= Mid(DRec.Alinea_Disciplina, 1, 255) %></Averbamento>
                        End If

                        Dim FaltasJ As Integer = 0
                        Dim FaltasI As Integer = 0
                        Dim EscreverFaltas As XElement

                        ' First-cycle students keep both counters at zero, so their entries always
                        ' report 0 absences.
                        If AlunosPrimeiroCiclo = False Then     '' Se não for aluno do 1 ciclo exporta faltas 

                            If ListaFaltas.ContainsKey(IDMatricula) Then


                                For Each Fa As DTOFaltasMISI In ListaFaltas(IDMatricula)
                                    ' All absence records for the same curricular matrix and the
                                    ' chosen period are summed. For example, justified counts 2
                                    ' and 3 give FaltasJ = 5.
                                    If Fa.FK_MatrizCurricular = DRec.FK_MatrizCurricular AndAlso Fa.Periodo_Lectivo = PerL Then
                                        FaltasJ += Fa.Faltas_Justificadas
                                        FaltasI += Fa.Faltas_Injustificadas
                                    End If
                                Next


                            End If

                        End If
                        ' A grade starting with "-" is cleared, so "-1" is written as an empty
                        ' Classificacao. The Nothing check comes first because StartsWith would
                        ' fail on a null grade.
                        If DRec.Nota_Disciplina IsNot Nothing AndAlso DRec.Nota_Disciplina.StartsWith("-") Then
                            DRec.Nota_Disciplina = ""
                        End If

                        EscreverFaltas = <Classificacoes>
                                             <%= Disciplina %>
                                             <Classificacao><%= Mid(If(DRec.Nota_Disciplina = "0", "", DRec.Nota_Disciplina), 1, 32) %></Classificacao>
                                             <%= Averbamento %>
                                             <FaltasJustificadas><%= IIf(FaltasJ > 300, 300, FaltasJ) %></FaltasJustificadas>
                                             <FaltasInjustificadas><%= IIf(FaltasI > 300, 300, FaltasI) %></FaltasInjustificadas>
                                         </Classificacoes>


                        TodasDisciplinas.Add(EscreverFaltas)
                    End If
                End If


            Next

            ' TipoAval was already checked at the top, so in practice PodeExportar alone decides
            ' whether the block is added.
            If PodeExportar AndAlso Trim(TipoAval) <> "" Then
                Dim TipoAval1 As XElement = <TipoAval><%= TipoAval %></TipoAval>

                Aval1 = <AvaliacaoDesc>
                            <%= TipoAval1 %>
                            <%= TodasDisciplinas %>
                        </AvaliacaoDesc>
                RetornoXml.Add(Aval1)
            End If

        End If

        Return RetornoXml

    End Function

    ''' <summary>
    ''' Builds the FN block: the grade for each subject is chosen by course type and teaching level.
    ''' Absences are summed over every period up to 3.
    ''' </summary>
    Public Function Classificacoes_FN(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal acores As Boolean) As List(Of XElement)

        Dim RetornoXml As New List(Of XElement)
        Dim ClassificacoesFN As New List(Of XElement)

        Dim TipoAvaliacao As String = "FN"
        ' Year, enrollment and class objects are created from their ids before the dictionary is
        ' checked. They are used only for the level and school-year tests and for the exams
        ' service call.
        Dim Ano As New NomeAnoEscolar(IdAno)
        Dim Matricula As New Matricula(IDMatricula)
        Dim TurmaAluno As New DALENSINOBASICO.Turma(Matricula.Fk_Turma)
        Dim ServicoExames As New ExamesService

        If ListaClassificacoes.ContainsKey(IDMatricula) Then


            Dim PodeExportar As Boolean = False
            For Each DRec As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                'Se só exporta alunos de Ciclos , só segue se for disciplina obrigatória
                If Trim(DRec.CodMISI_Disc) <> "" And DRec.CodMISI_Disc <> "0" Then
                    If AlunosPrimeiroCiclo = False OrElse (DRec.FK_Disciplina = 4 OrElse DRec.FK_Disciplina = 5 OrElse DRec.FK_Disciplina = 168) Then
                        PodeExportar = True
                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing
                        If Trim(DRec.Parametro_Disciplina) <> "" Then
                            Disciplina = <Disciplina Parametro=<%= DRec.Parametro_Disciplina %>><%= DRec.CodMISI_Disc %></Disciplina>
                        Else
                            Disciplina = <Disciplina><%= DRec.CodMISI_Disc %></Disciplina>
                        End If


                        ' A null grade starts as an empty string. Select Case True runs only the
                        ' first case whose condition holds, so the professional case takes
                        ' priority over both level cases.
                        Dim NotaFinal As String = If(DRec.Nota_Disciplina Is Nothing, "", DRec.Nota_Disciplina)
                        Select Case True
                            Case Profissional = True
                                'Se for profissional a nota final será o exame
                                NotaFinal = If(DRec.Nota_Exame Is Nothing, "", DRec.Nota_Exame)

                            ' At level 4, once the school year reaches the implementation
                            ' constant, only subject keys 4, 5 and 168 are recomputed through the
                            ' exams service. Other subjects keep Nota_Disciplina.
                            Case Profissional = False AndAlso (Ano.Fk_NivelEnsino = 4 AndAlso TurmaAluno.AnoLectivo >= NivelEnsinoConstants.EBProgramaAnoImplementacao)

                                If {4, 5, 168}.Contains(DRec.FK_Disciplina) Then
                                    'Acrescentado nota de exame de 2 fase à consignação na nota final MISI.
                                    NotaFinal = New UtilService().TryGetValue(ServicoExames.GetFinalScoreByMatricula(DRec.Nota_Exame, DRec.NotaExameFaseDois, acores, Ano.Fk_NivelEnsino, DRec.Externo, TurmaAluno.AnoLectivo, Matricula.Pk_Matricula, DRec.FK_Disciplina, DRec.PK_GrupoOpcaoDisciplinar), "")
                                End If
                            ' At level 2 every subject is recomputed with the same exams service
                            ' call, whatever its key, and this case does not depend on the school
                            ' year.
                            Case Profissional = False AndAlso Ano.Fk_NivelEnsino = 2
                                'Para o ensino secundário o calculo de nota média à disciplina é lançado dentro do serviço de exames.

                                NotaFinal = New UtilService().TryGetValue(ServicoExames.GetFinalScoreByMatricula(DRec.Nota_Exame, DRec.NotaExameFaseDois, acores, Ano.Fk_NivelEnsino, DRec.Externo, TurmaAluno.AnoLectivo, Matricula.Pk_Matricula, DRec.FK_Disciplina, DRec.PK_GrupoOpcaoDisciplinar), "")

                            Case Else
                                'Para todos os restantes casos de ano lectivo inferior a 2012/2013 - a nota final é lançada directamente como estava taxativamente no serviço de exames.
                        End Select


                        Dim FaltasJ As Integer = 0
                        Dim FaltasI As Integer = 0
                        Dim EscreverFaltas As XElement

                        ' Summing covers every absence record of the matrix with Periodo_Lectivo
                        ' up to 3, so periods 1, 2 and 3 add together. For example, 1 + 4 + 2
                        ' gives 7.
                        If AlunosPrimeiroCiclo = False AndAlso ListaFaltas.ContainsKey(IDMatricula) Then

                            For Each Fa As DTOFaltasMISI In ListaFaltas(IDMatricula)
                                If Fa.FK_MatrizCurricular = DRec.FK_MatrizCurricular And Fa.Periodo_Lectivo <= 3 Then
                                    FaltasJ += Fa.Faltas_Justificadas
                                    FaltasI += Fa.Faltas_Injustificadas
                                End If
                            Next


                        End If
                        ' Negative results are cleared, as in the period export.
                        If NotaFinal.StartsWith("-") Then
                            NotaFinal = ""
                        End If
                        ' Averbamento is never assigned in this method, so FN entries carry no
                        ' Averbamento element.
                        EscreverFaltas = <Classificacoes>
                                             <%= Disciplina %>
                                             <Classificacao><%= Mid(If(NotaFinal = "0", "", NotaFinal), 1, 32) %></Classificacao>
                                             <%= Averbamento %>
                                             <FaltasJustificadas><%= IIf(FaltasJ > 300, 300, FaltasJ) %></FaltasJustificadas>
                                             <FaltasInjustificadas><%= IIf(FaltasI > 300, 300, FaltasI) %></FaltasInjustificadas>
                                         </Classificacoes>


                        ClassificacoesFN.Add(EscreverFaltas)

                    End If
                End If
            Next

            If PodeExportar Then

                Dim Avaliacao As XElement = <AvaliacaoDesc><TipoAval><%= TipoAvaliacao %></TipoAval><%= ClassificacoesFN %></AvaliacaoDesc>
                RetornoXml.Add(Avaliacao)

            End If

        End If

        Return RetornoXml


    End Function

    ''' <summary>
    ''' Builds the EX block with one exam grade per subject. ListaFaltas is not read, and both
    ''' absence counts are written as 0.
    ''' </summary>
    Public Function Classificacoes_EX(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal acores As Boolean) As List(Of XElement)

        ' Because this flag is fixed at True, the test below simply checks whether Profissional is
        ' True; professional courses always get an empty exam grade.
        Dim BOL_NovoModelo As Boolean = True


        Dim RetornoXml As New List(Of XElement)
        Dim ClassificacoesFN As New List(Of XElement)
        Dim NotaExame As String

        Dim TipoAvaliacao As String = "EX"
        Dim Ano As New NomeAnoEscolar(IdAno)

        If ListaClassificacoes.ContainsKey(IDMatricula) Then

            Dim PodeExportar As Boolean = False
            For Each DRec As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                'Se só exporta alunos de Ciclos , só segue se for disciplina obrigatória
                If Trim(DRec.CodMISI_Disc) <> "" And DRec.CodMISI_Disc <> "0" Then
                    If AlunosPrimeiroCiclo = False OrElse (DRec.FK_Disciplina = 4 OrElse DRec.FK_Disciplina = 5 OrElse DRec.FK_Disciplina = 168) Then
                        PodeExportar = True
                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing
                        If Trim(DRec.Parametro_Disciplina) <> "" Then
                            Disciplina = <Disciplina Parametro=<%= DRec.Parametro_Disciplina %>><%= DRec.CodMISI_Disc %></Disciplina>
                        Else
                            Disciplina = <Disciplina><%= DRec.CodMISI_Disc %></Disciplina>
                        End If

                        NotaExame = ""


                        If BOL_NovoModelo = Profissional Then
                            'Se for profissional não é exportada nota de exame
                            NotaExame = ""
                        Else

                            ' The second-phase grade is preferred when it is not "-2", "-1" or
                            ' empty; otherwise the first-phase grade is used. For example, phase
                            ' two "-1" with phase one "12" gives "12", while "15" and "12" give
                            ' "15".
                            If (Not {"-2", "-1", ""}.Contains(DRec.NotaExameFaseDois)) Then
                                NotaExame = Mid(DRec.NotaExameFaseDois, 1, 32)

                            End If

                            If (NotaExame = "" AndAlso Not {"-2", "-1", ""}.Contains(DRec.Nota_Exame)) Then
                                NotaExame = Mid(DRec.Nota_Exame, 1, 32)

                            End If
                        End If
                        ' Other negative values that passed the list check, such as "-3", are
                        ' cleared as well.
                        If NotaExame.StartsWith("-") Then
                            NotaExame = ""
                        End If

                        ' As in the FN block, Averbamento stays Nothing, so no Averbamento element
                        ' is written. The ClassificacoesFN list name is reused here for the exam
                        ' entries.
                        Dim EscreverFaltas As XElement = <Classificacoes>
                                                             <%= Disciplina %>
                                                             <Classificacao><%= Mid(If(NotaExame = "0", "", NotaExame), 1, 32) %></Classificacao>
                                                             <%= Averbamento %>
                                                             <FaltasJustificadas>0</FaltasJustificadas>
                                                             <FaltasInjustificadas>0</FaltasInjustificadas>
                                                         </Classificacoes>

                        ClassificacoesFN.Add(EscreverFaltas)

                    End If
                End If

            Next

            ' The block is added only when at least one subject passed the filters. Otherwise the
            ' returned list is empty.
            If PodeExportar Then

                Dim Avaliacao As XElement = <AvaliacaoDesc><TipoAval><%= TipoAvaliacao %></TipoAval><%= ClassificacoesFN %></AvaliacaoDesc>
                RetornoXml.Add(Avaliacao)

            End If

        End If

        Return RetornoXml
    End Function


End Class
